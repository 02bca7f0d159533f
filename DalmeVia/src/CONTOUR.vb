''' <summary>
''' All input, working and result data live in shared module variables that each run overwrites.
''' Arrays are read and filled from index 1, and slot 0 stays unused. Grid values at or below -99
''' count as null, and levels at or below -99 are skipped.
''' </summary>
Module CONTOUR

    '---Declaration of common/shared variables---

    'Segments: X1, Y1, Z1 data is where the segment starts
    '...................X2, Y2, Z2 data is where the segment ends
    '...................IsoColor data determines what color the segment should be
    'Module level variables for storing the generated Iso Segments
    Public gdbIsoSegX1() As Double, gdbIsoSegY1() As Double, gdbIsoSegZ1() As Double
    Public gdbIsoSegX2() As Double, gdbIsoSegY2() As Double, gdbIsoSegZ2() As Double
    Public glgIsoSegColor() As Integer
    ''' <summary>
    ''' Number of filled segment slots. The segment arrays hold glgSegCount + 1 entries, with slot 0
    ''' unused.
    ''' </summary>
    Public glgSegCount As Integer

    'Labels: X, Y, Z are the coordinates, will be centered
    '.......LAbelColor and Label are for LabelValue and the color it should be
    'Module level variables for storing the generated Iso Labels
    Public gdbIsoLabelX() As Double, gdbIsoLabelY() As Double, gdbIsoLabelZ() As Double
    Public glgIsoLabelColor() As Integer, gstIsoLabel() As String
    ''' <summary>
    ''' Number of filled label slots. Slot 0 of each label array is unused.
    ''' </summary>
    Public glgLabelCount As Integer

    ''' <summary>
    ''' Minimum distance in X and Y between two labels; height is ignored in this test.
    ''' </summary>
    Public gsnLabelProximityCheck As Single

    ''' <summary>
    ''' Indexed (row, column) from 1. Rows run top-bottom and columns left-right, and values at or
    ''' below -99 are null points.
    ''' </summary>
    Public gsnGridValues(,) As Single              'Grid data
    Public gdbGridXoffset As Double                'Grid x-offset
    Public gdbGridYoffset As Double                'Grid y-offset
    Public gdbGridZoffset As Double                'Grid z-offset
    ''' <summary>
    ''' Workspace distance between neighbouring grid points along each axis.
    ''' </summary>
    Public gsnGridSpcLr As Single, gsnGridSpcTb As Single       'Grid left-right and top-bottom spacing

    ''' <summary>
    ''' Levels and their colours share an index starting at 1.
    ''' </summary>
    Public gsnIsoValues() As Single
    Public glgIsoColors() As Integer

    Public gblLabels As Boolean
    ''' <summary>
    ''' Path length that must build up along a level before the next label is tried.
    ''' </summary>
    Public gsnLabelIncr As Single

    ' * * * * * * * * declared constansts * * * * * * *
    Public Const agiRadians As Double = 0.0174532925

    ' * * * * * * * * declared variables * * * * * * *
    Public gdbCosPhi23 As Double                    'For Tilt angle
    Public gdbCosTheta12 As Double, gdbSinTheta12 As Double     'For Orientation angle
    Public gdbCosTheta23 As Double, gdbSinTheta23 As Double     'For Orientation angle+90
    ''' <summary>
    ''' Works out to the sine of the tilt; it multiplies the row distance to give height.
    ''' </summary>
    Public gdbZfactor As Double                     'Vertical exaggeration factor


    ' * * * * * * * * declared variables for contouring algorithm * * * * * * *
    Public gblStartIsoLine As Boolean
    ''' <summary>
    ''' Indexed (try, direction). Tries 1 to 3 pair with the three directions tried after the
    ''' current one, and the entry is the direction to carry on with.
    ''' </summary>
    Public ginDirMode(,) As Short                   'array holds the direction rules
    ''' <summary>
    ''' Indexed by direction 1 to 4. With the top-bottom offsets, direction 1 moves row +1, 2 column
    ''' +1, 3 row -1 and 4 column -1.
    ''' </summary>
    Public ginDirLROffset() As Short                'array holds left-right index offset
    Public ginDirTBOffset() As Short                'array holds top-bottom index offset
    Public gsnCurIsoValue As Single                 'holds current isoValue
    Public glgCurIsoColor As Integer                'holds current iso color
    ''' <summary>
    ''' Bit flags per grid point for the edges starting there: 1 marks the edge to the next column,
    ''' 2 the edge to the next row. An edge is recorded at its lower-indexed end, so each edge has
    ''' one flag.
    ''' </summary>
    Public ginGridCheck(,) As Short                 'array tracks grid cells with isolines contained in them
    Public ginNoPtsLr As Short                      'holds number of grid points in lr direction
    Public ginNoPtsTb As Short                      'holds number of grid points in tb direction
    ''' <summary>
    ''' Two points farther apart than this are never joined into one segment.
    ''' </summary>
    Public gsnMaxSegLength As Single                'holds maximum allowable segment length
    ''' <summary>
    ''' Path length drawn since the last label try; reset to 0 for each level.
    ''' </summary>
    Public gsnTotalDistance As Single


    Public Function gfnCalcDistance(ByVal ldbX1 As Double, ByVal ldbY1 As Double, ByVal ldbZ1 As Double, ByVal ldbX2 As Double, ByVal ldbY2 As Double, ByVal ldbZ2 As Double) As Double
        'This function calculates the distance between 2 points
        Dim ldbDX As Double, ldbDY As Double, ldbDZ As Double

        ldbDX = ldbX2 - ldbX1
        ldbDY = ldbY2 - ldbY1
        ' Sign is reversed against the other two, which makes no difference once squared.
        ldbDZ = ldbZ1 - ldbZ2

        gfnCalcDistance = Math.Sqrt(ldbDX * ldbDX + ldbDY * ldbDY + ldbDZ * ldbDZ)

    End Function


    ''' <summary>
    ''' Finds where the current level crosses the edge between two grid points and turns it into
    ''' workspace coordinates. It then joins that point to the one from the previous call. The
    ''' second index pair is the base the weight is measured from.
    ''' </summary>
    Public Sub gsbCalcSegment(ByRef IndexLrNew As Short, ByRef IndexTbNew As Short, ByRef IndexLrOld As Short, ByRef IndexTbOld As Short)

        'prepare to calculate iso value location between grid points
        Dim lsnWeight As Single
        Dim ldbXRot As Double, ldbYRot As Double, ldbZRot As Double
        Dim ldbX1 As Double, ldbY1 As Double, ldbZ1 As Double
        ' Kept between calls, so each new segment runs from the point found by the previous call
        ' to this one. These also carry over between levels and runs.
        Static ldbX0 As Double, ldbY0 As Double, ldbZ0 As Double
        ' Counts null-touching points, stopping at 2.
        Static lgiNullCounter As Short

        ' Interpolation fraction from the second index pair toward the first. Example: value 10 at
        ' row 3, value 20 at row 4 and level 12 give 0.2 and row 3.2. Equal values leave the
        ' fraction at 0, placing the point on the second pair and avoiding division by zero.
        lsnWeight = gsnGridValues(IndexTbNew, IndexLrNew) - gsnGridValues(IndexTbOld, IndexLrOld)
        If lsnWeight Then lsnWeight = (gsnCurIsoValue - gsnGridValues(IndexTbOld, IndexLrOld)) / lsnWeight

        'determine estimated position of where the isovalue would be using linear interpolation
        ldbY1 = lsnWeight * (IndexLrNew - IndexLrOld) + IndexLrOld
        ldbZ1 = lsnWeight * (IndexTbNew - IndexTbOld) + IndexTbOld

        ' Index 1 maps to distance 0. Example: row 3.2 with spacing 5 gives 11.
        ldbY1 = gsnGridSpcLr * (ldbY1 - 1)   'convert the estimated position to workspace distances relative to the gridcell[1,1]
        ldbZ1 = gsnGridSpcTb * (ldbZ1 - 1)

        'apply orientation and tilt
        ldbXRot = ldbY1 * gdbCosTheta12 + ldbZ1 * gdbCosPhi23 * gdbCosTheta23
        ' Column distance runs along the orientation angle. Row distance runs 90 degrees from it,
        ' shortened by the cosine of the tilt.
        ldbYRot = ldbY1 * gdbSinTheta12 + ldbZ1 * gdbCosPhi23 * gdbSinTheta23
        ' Height comes from the row position only, not from the grid value.
        ldbZRot = ldbZ1 * gdbZfactor

        'adjust estimated position to workspace coordinates
        ldbX1 = ldbXRot + gdbGridXoffset
        ldbY1 = ldbYRot + gdbGridYoffset
        ' A point landing exactly at X = 0 and Y = 0 is dropped below. It does not become the
        ' previous point, and any start flag stays set.
        ldbZ1 = ldbZRot + gdbGridZoffset

        'determine if start or end points of segment are null value
        If gsnGridValues(IndexTbOld, IndexLrOld) <= -99 Or gsnGridValues(IndexTbNew, IndexLrNew) <= -99 Then
            'if the segment has already ended skip this segment
            'if the segment ends now then set segment ended to true
            If lgiNullCounter <= 1 Then lgiNullCounter += 1
            ' A null end forces this point to start a new line instead of joining the previous
            ' one.
            gblStartIsoLine = True
        End If

        'abort if segment length is 0 (this would occur if a labelproximity check forced it like that)
        If ldbX1 = 0 And ldbY1 = 0 Then Exit Sub

        'determine if segments should be connected end-to-end
        If Not gblStartIsoLine Then 'if start is not set...
            ' Once two null-touching points have been counted, the next point that is not a line
            ' start draws nothing and clears the counter.
            If lgiNullCounter > 1 Then
                'if this is a null segment, do not write it.
                lgiNullCounter = 0
            Else
                ' A longer gap means the two points are not neighbours on one line, so no segment
                ' is made.
                If Math.Sqrt((ldbX0 - ldbX1) * (ldbX0 - ldbX1) + (ldbY0 - ldbY1) * (ldbY0 - ldbY1) + (ldbZ0 - ldbZ1) * (ldbZ0 - ldbZ1)) < gsnMaxSegLength Then
                    'if this is less than max segment length, connect segments together
                    If Not (ldbX0 = ldbX1) Or Not (ldbY0 = ldbY1) Or Not (ldbZ0 = ldbZ1) Then
                        'only create segment if it has a length
                        glgSegCount += 1
                        ' All seven arrays grow by one slot per segment, keeping their indexes
                        ' aligned.
                        ReDim Preserve gdbIsoSegX1(glgSegCount)
                        ReDim Preserve gdbIsoSegY1(glgSegCount)
                        ReDim Preserve gdbIsoSegZ1(glgSegCount)
                        ReDim Preserve gdbIsoSegX2(glgSegCount)
                        ReDim Preserve gdbIsoSegY2(glgSegCount)
                        ReDim Preserve gdbIsoSegZ2(glgSegCount)
                        ReDim Preserve glgIsoSegColor(glgSegCount)
                        gdbIsoSegX1(glgSegCount) = ldbX0
                        gdbIsoSegY1(glgSegCount) = ldbY0
                        gdbIsoSegZ1(glgSegCount) = ldbZ0
                        gdbIsoSegX2(glgSegCount) = ldbX1
                        gdbIsoSegY2(glgSegCount) = ldbY1
                        gdbIsoSegZ2(glgSegCount) = ldbZ1
                        glgIsoSegColor(glgSegCount) = glgCurIsoColor
                        ' A label, if placed, goes at the segment's start point.
                        If gblLabels Then Call gsbLabelSegment(ldbX0, ldbY0, ldbZ0, ldbX1, ldbY1, ldbZ1)
                    End If
                End If
            End If
        End If

        ' Updated even when no segment was written, so the next call joins from here.
        ldbX0 = ldbX1
        ldbY0 = ldbY1
        ' The start flag covers one point only and is cleared after this.
        ldbZ0 = ldbZ1

        'if segment ended, mark segment NOT ended for next real segment
        If (gblStartIsoLine) Then gblStartIsoLine = False


    End Sub

    'internal routine that is used to contour the grid data
    Public Sub gsbContourNow()

        'declare working variables
        Dim lgCount As Integer, lgNoIso As Integer
        Dim lgColCount As Integer, lgRowCount As Integer, lgIndex As Integer
        Dim lgMaxLoops As Integer, lgLoopDepth As Integer


        'dtermine how many route rings to check
        If (ginNoPtsTb > ginNoPtsLr) Then
            ' Rings are walked from the outside in, up to half the smaller dimension. "/" gives a
            ' Double that rounds to even on assignment, so 5 points give 2 and 7 give 4.
            lgMaxLoops = ginNoPtsLr / 2
        Else
            lgMaxLoops = ginNoPtsTb / 2
        End If

        'cycle through number of isovalues
        lgNoIso = UBound(gsnIsoValues)

        ' Level 0 is never drawn.
        For lgCount = 1 To lgNoIso

            gsnCurIsoValue = gsnIsoValues(lgCount)
            glgCurIsoColor = glgIsoColors(lgCount)

            'counter for translating coordinates distance together
            gsnTotalDistance = 0

            'process only if not masked values
            If (gsnCurIsoValue > -99) Then
                ' Cleared for each level, so every edge can be traced once per level.
                ReDim ginGridCheck(ginNoPtsTb, ginNoPtsLr)
                For lgLoopDepth = 1 To lgMaxLoops
                    ' Each ring, and each trace in it, begins a new line.
                    gblStartIsoLine = True
                    lgColCount = ginNoPtsLr + 1 - lgLoopDepth
                    lgRowCount = ginNoPtsTb + 1 - lgLoopDepth

                    'cycle through each ring of grid cells, detecting if there
                    'is an isoline located in the grid cell
                    'and if so call subroutine gsbLookForPt() to trace the isoline from this gridcell
                    ' Each edge is tested in both directions, because gsbLookforPt only starts on
                    ' a step from above the level to at or below it. This side runs down the
                    ' ring's first column.
                    For lgIndex = lgLoopDepth To lgRowCount - 1
                        Call gsbLookforPt(lgLoopDepth, lgIndex, 1)
                        Call gsbLookforPt(lgLoopDepth, lgIndex, 2)
                        Call gsbLookforPt(lgLoopDepth + 1, lgIndex, 4)
                    Next lgIndex

                    For lgIndex = lgLoopDepth To lgColCount - 1
                        Call gsbLookforPt(lgIndex, lgRowCount, 2)
                        Call gsbLookforPt(lgIndex, lgRowCount, 3)
                        Call gsbLookforPt(lgIndex, lgRowCount - 1, 1)
                    Next lgIndex

                    For lgIndex = lgRowCount To lgLoopDepth + 1 Step -1
                        Call gsbLookforPt(lgColCount, lgIndex, 3)
                        Call gsbLookforPt(lgColCount, lgIndex, 4)
                        Call gsbLookforPt(lgColCount - 1, lgIndex, 2)
                    Next lgIndex

                    For lgIndex = lgColCount To lgLoopDepth + 1 Step -1
                        Call gsbLookforPt(lgIndex, lgLoopDepth, 4)
                        Call gsbLookforPt(lgIndex, lgLoopDepth, 1)
                        Call gsbLookforPt(lgIndex, lgLoopDepth + 1, 3)
                    Next lgIndex

                    'if the inside isoline is not over then check if a segment needs to be made
                    If (lgColCount - lgLoopDepth > 1) And (lgRowCount - lgLoopDepth > 1) Then
                        ' Covers the one edge the four sides above leave out when the ring still
                        ' has an inside.
                        Call gsbLookforPt(lgLoopDepth, lgLoopDepth + 1, 2)
                    End If


                Next lgLoopDepth

            End If                                  'not masked values

        Next lgCount                                'loop for num of isovalues
    End Sub

    ''' <summary>
    ''' Starts a trace at the edge leaving the given point in the given direction. It then follows
    ''' the line until it leaves the grid or reaches an edge already traced. Callers pass constants,
    ''' so changes to DirModeIndex stay inside this call.
    ''' </summary>
    Public Sub gsbLookforPt(ByRef IndexLr As Integer, ByRef IndexTb As Integer, ByRef DirModeIndex As Short)
        Dim lgGridPt As Short, lgDirMode2 As Short
        Dim lgIndexLr As Short, lgIndexTb As Short
        Dim lgIndexLrNew As Short, lgIndexTbNew As Short
        Dim lgIndexLrLowest As Short, lgIndexTbLowest As Short
        Dim lgEstDirMode As Short

        lgIndexLr = IndexLr
        lgIndexTb = IndexTb

        'gsnGridValues passed into Subprogram IN GRID FORMAT (Row, Column)
        'ginGridCheck passed into Subprogram IN GRID FORMAT (Row, Column)
        'ginDirLROffset passed into subractoin IN LR, RL FORMAT
        'ginDirTBOffset passed into subractoin IN TB, BT FORMAT
        'gsnCurIsoValue, theReal World Values, functinos as expected


        'DirModeIndex initialized as ARGUEMENT of this function

        lgIndexLrNew = lgIndexLr + ginDirLROffset(DirModeIndex)
        lgIndexTbNew = lgIndexTb + ginDirTBOffset(DirModeIndex)

        ' A start needs the first point above the level and the second at or below it, so every
        ' trace begins with the higher point first.
        If gsnGridValues(lgIndexTb, lgIndexLr) > gsnCurIsoValue And gsnGridValues(lgIndexTbNew, lgIndexLrNew) <= gsnCurIsoValue Then
            If lgIndexLr < lgIndexLrNew Then lgIndexLrLowest = lgIndexLr Else lgIndexLrLowest = lgIndexLrNew
            If lgIndexTb < lgIndexTbNew Then lgIndexTbLowest = lgIndexTb Else lgIndexTbLowest = lgIndexTbNew

            lgGridPt = 1
            If lgIndexLr = lgIndexLrNew Then lgGridPt = 2


            ' The starting edge is only checked here, not flagged.
            If (ginGridCheck(lgIndexTbLowest, lgIndexLrLowest) And lgGridPt) = 0 Then
                'this gridcell has not been traced yet, begin isoline tracing from here


                'Convert to workspace coordinates and write out the segment line
                gblStartIsoLine = True
                Call gsbCalcSegment(lgIndexLr, lgIndexTb, lgIndexLrNew, lgIndexTbNew)

                lgIndexLr = lgIndexLrNew
                lgIndexTb = lgIndexTbNew

                Do

                    'follow the line making it a closed figure
                    For lgDirMode2 = 2 To 4
                        ' Tries the three directions after the current one in cyclic order, never
                        ' the current one. Example: current direction 3 gives 4, then 1, then 2.
                        lgEstDirMode = (2 + lgDirMode2 + DirModeIndex) Mod 4 + 1
                        lgIndexLrNew = lgIndexLr + ginDirLROffset(lgEstDirMode)
                        lgIndexTbNew = lgIndexTb + ginDirTBOffset(lgEstDirMode)

                        'exit if index is too big or too small
                        If (lgIndexLrNew < 1 Or lgIndexLrNew > ginNoPtsLr) Then Exit Sub
                        ' Leaving the grid ends an open line at the border.
                        If (lgIndexTbNew < 1 Or lgIndexTbNew > ginNoPtsTb) Then Exit Sub

                        'check if this gridcell could also hold an isoline
                        'if so, break away so that the final else part of the loop is NOT executed.
                        If (Math.Sign(gsnGridValues(lgIndexTb, lgIndexLr) - gsnCurIsoValue) <> Math.Sign(gsnGridValues(lgIndexTbNew, lgIndexLrNew) - gsnCurIsoValue)) Then Exit For
                        ' With no crossing, the walk moves on to that point and tries the next
                        ' direction.
                        lgIndexLr = lgIndexLrNew
                        lgIndexTb = lgIndexTbNew
                    Next lgDirMode2

                    'at this point, a gridcell that may also contain an isoline has been found. see if it has been traced before

                    If lgIndexLr < lgIndexLrNew Then lgIndexLrLowest = lgIndexLr Else lgIndexLrLowest = lgIndexLrNew
                    ' As at the start, the edge is identified by its lower-indexed end and its
                    ' flag.
                    If lgIndexTb < lgIndexTbNew Then lgIndexTbLowest = lgIndexTb Else lgIndexTbLowest = lgIndexTbNew
                    lgGridPt = 1
                    If lgIndexLr = lgIndexLrNew Then lgGridPt = 2
                    ' Reaching a flagged edge ends the line.
                    If (ginGridCheck(lgIndexTbLowest, lgIndexLrLowest) And lgGridPt) Then Exit Do 'grid cell already traced exit the procedure

                    'grid cell has not been traced yet, mark it as being done and continue following isoline
                    ginGridCheck(lgIndexTbLowest, lgIndexLrLowest) = ginGridCheck(lgIndexTbLowest, lgIndexLrLowest) Or lgGridPt

                    'Convert to workspace coordinates and write out the segment line
                    Call gsbCalcSegment(lgIndexLr, lgIndexTb, lgIndexLrNew, lgIndexTbNew)

                    'set up the direction mode for the next iteration
                    DirModeIndex = ginDirMode(lgDirMode2 - 1, DirModeIndex)

                Loop

            End If                                  'not this cell already traced
        End If
    End Sub


    ''' <summary>
    ''' Copies the inputs into module state, builds the direction tables and runs the contouring. It
    ''' then copies the results into the caller's arrays, which are replaced.
    ''' </summary>
    Public Sub gsbInitialize(ByRef GridValues(,) As Single, ByRef GridOrient As Single, ByRef GridTilt As Single, ByRef GridXoffset As Double, ByRef GridYoffset As Double, ByRef GridZoffset As Double, ByRef GridSpcLr As Single, ByRef GridSpcTb As Single, ByRef IsoValues() As Single, ByRef IsoColors() As Integer, ByRef Labels As Boolean, ByRef LabelIncr As Single, ByRef IsoSegX1() As Double, ByRef IsoSegY1() As Double, ByRef IsoSegZ1() As Double, ByRef IsoSegX2() As Double, ByRef IsoSegY2() As Double, ByRef IsoSegZ2() As Double, ByRef IsoSegColor() As Integer, ByRef IsoLabelX() As Double, ByRef IsoLabelY() As Double, ByRef IsoLabelZ() As Double, ByRef IsoLabelColor() As Integer, ByRef IsoLabel() As String, ByRef LabelProximityCheck As Single)

        'This subroutine receives the data to be contoured and initializes the algorithm

        'reset the segment and label storage
        glgSegCount = 0
        ' The previous point and null counter kept inside gsbCalcSegment are not reset here.
        ReDim gdbIsoSegX1(0), gdbIsoSegY1(0), gdbIsoSegZ1(0)
        ReDim gdbIsoSegX2(0), gdbIsoSegY2(0), gdbIsoSegZ2(0)
        glgLabelCount = 0
        ReDim gdbIsoLabelX(0), gdbIsoLabelY(0), gdbIsoLabelZ(0), glgIsoLabelColor(0)
        ReDim gstIsoLabel(0)

        'set global varilates
        gdbCosPhi23 = Math.Cos(GridTilt * agiRadians)
        ' Orientation and tilt arrive in degrees.
        gdbCosTheta12 = Math.Cos(GridOrient * agiRadians)
        gdbSinTheta12 = Math.Sin(GridOrient * agiRadians)
        gdbCosTheta23 = Math.Cos((GridOrient + 90) * agiRadians)
        gdbSinTheta23 = Math.Sin((GridOrient + 90) * agiRadians)
        ' cos times tan equals the sine of the tilt. At exactly 90, tan has no finite value, so
        ' its limit 1 is set directly.
        If GridTilt = 90 Then gdbZfactor = 1 Else gdbZfactor = gdbCosPhi23 * Math.Tan(GridTilt * agiRadians)

        gsnGridSpcLr = GridSpcLr
        gsnGridSpcTb = GridSpcTb
        gdbGridXoffset = GridXoffset
        gdbGridYoffset = GridYoffset
        gdbGridZoffset = GridZoffset


        gblLabels = Labels
        gsnLabelIncr = LabelIncr
        gsnLabelProximityCheck = LabelProximityCheck


        ' Dimension 1 is rows and dimension 2 is columns. The stored counts are Short, so a
        ' dimension above 32767 overflows.
        ginNoPtsTb = UBound(GridValues, 1)
        ginNoPtsLr = UBound(GridValues, 2)

        ReDim gsnGridValues(ginNoPtsTb, ginNoPtsLr)
        Dim lgRow As Short, lgCol As Short, lgCount As Short, lgNoIso As Short
        For lgRow = 1 To ginNoPtsTb
            For lgCol = 1 To ginNoPtsLr
                gsnGridValues(lgRow, lgCol) = GridValues(lgRow, lgCol)
            Next lgCol
        Next lgRow

        ' 1.25 times a cell diagonal. Example: spacings 3 and 4 give 5 × 1.25 = 6.25.
        gsnMaxSegLength = Math.Sqrt(gsnGridSpcLr * gsnGridSpcLr + gsnGridSpcTb * gsnGridSpcTb) * 1.25 'multiplier for max segment length

        ' IsoColors needs at least as many entries as IsoValues.
        lgNoIso = UBound(IsoValues)
        ReDim gsnIsoValues(lgNoIso), glgIsoColors(lgNoIso)
        For lgCount = 1 To lgNoIso
            gsnIsoValues(lgCount) = IsoValues(lgCount)
            glgIsoColors(lgCount) = IsoColors(lgCount)
        Next lgCount

        'resolve module level variables

        'Enter segment direction rules (legal entry and exit directions for line)
        '          in Mode 1  in Mode 2  in Mode 3
        '          enter exit enter exit enter exit
        'going left          4    1    2
        'going up       1    2    3
        'going right    2    3    4
        'going down     3    4    1

        'Enter changes in grid locations as moves direction 1 through 4
        'moving direction 1 requires change in line index but not grid index
        'moving direction 2 requires change in grid index but not line index
        'moving direction 3 requires BOTH gird and line index to change
        'moving direction 4 requires NEITHER gride or line index to chage

        ReDim ginDirMode(3, 4), ginDirLROffset(4), ginDirTBOffset(4)

        'how to determine next segment orientation based on how we came in and the
        'desired orientation. Will return the desired direction.

        ginDirMode(1, 1) = 4                        'going left
        ginDirMode(2, 1) = 1
        ginDirMode(3, 1) = 2
        ginDirMode(1, 2) = 1
        ginDirMode(2, 2) = 2
        ginDirMode(3, 2) = 3
        ginDirMode(1, 3) = 2                        'going right
        ginDirMode(2, 3) = 3
        ginDirMode(3, 3) = 4
        ginDirMode(1, 4) = 3
        ginDirMode(2, 4) = 4
        ginDirMode(3, 4) = 1




        'how to change the line indexes if direction is say 1.
        ginDirLROffset(1) = 0
        ginDirLROffset(2) = 1
        ginDirLROffset(3) = 0
        ginDirLROffset(4) = -1
        ginDirTBOffset(1) = 1
        ginDirTBOffset(2) = 0
        ginDirTBOffset(3) = -1
        ginDirTBOffset(4) = 0

        'new contouring network

        Call gsbContourNow()

        '***********Write results to the output arrays

        'Isosegments
        ReDim IsoSegX1(glgSegCount), IsoSegY1(glgSegCount), IsoSegZ1(glgSegCount)
        ' Slot 0 stays at its default; results fill 1 to the count.
        ReDim IsoSegX2(glgSegCount), IsoSegY2(glgSegCount), IsoSegZ2(glgSegCount)
        ReDim IsoSegColor(glgSegCount)
        Dim lgIndex As Integer
        For lgIndex = 1 To glgSegCount
            IsoSegX1(lgIndex) = gdbIsoSegX1(lgIndex)
            IsoSegY1(lgIndex) = gdbIsoSegY1(lgIndex)
            IsoSegZ1(lgIndex) = gdbIsoSegZ1(lgIndex)
            IsoSegX2(lgIndex) = gdbIsoSegX2(lgIndex)
            IsoSegY2(lgIndex) = gdbIsoSegY2(lgIndex)
            IsoSegZ2(lgIndex) = gdbIsoSegZ2(lgIndex)
            IsoSegColor(lgIndex) = glgIsoSegColor(lgIndex)
        Next lgIndex

        'Massage (ensure) the labels data type
        ReDim IsoLabelX(glgLabelCount), IsoLabelY(glgLabelCount), IsoLabelZ(glgLabelCount)
        ReDim IsoLabelColor(glgLabelCount), IsoLabel(glgLabelCount)
        For lgIndex = 1 To glgLabelCount
            IsoLabelX(lgIndex) = gdbIsoLabelX(lgIndex)
            IsoLabelY(lgIndex) = gdbIsoLabelY(lgIndex)
            IsoLabelZ(lgIndex) = gdbIsoLabelZ(lgIndex)
            IsoLabelColor(lgIndex) = glgIsoLabelColor(lgIndex)
            IsoLabel(lgIndex) = gstIsoLabel(lgIndex)
        Next lgIndex

    End Sub

    Public Sub gsbLabelSegment(ByRef X1 As Double, ByRef Y1 As Double, ByRef Z1 As Double, ByRef X2 As Double, ByRef Y2 As Double, ByRef Z2 As Double)
        'Test whether point X1 Y1 Z1 can have a label put on it
        'may not, due to proximity to other labels

        Dim lgLabel As Integer
        Dim ldbDX As Double, ldbDY As Double, ldbDZ As Double


        ' A try happens at the start of a level, after a rejected try, or once the path since the
        ' last label reaches LabelIncr. Example: LabelIncr 50 with segments of 10 gives a try
        ' every fifth segment after a placement.
        If gsnTotalDistance = 0 Or gsnTotalDistance >= gsnLabelIncr Then


            'Test current point (X1, Y1, Z1) against all labels, see if it is too close

            For lgLabel = 1 To glgLabelCount
                ' Spacing is measured in X and Y only. A rejected try leaves the distance at 0, so
                ' every later point is tried until one is far enough away.
                If gfnCalcDistance(X1, Y1, 0, gdbIsoLabelX(lgLabel), gdbIsoLabelY(lgLabel), 0) < gsnLabelProximityCheck Then
                    gsnTotalDistance = 0
                    Exit Sub
                End If
            Next lgLabel

            'increment label count, open new slots
            glgLabelCount = glgLabelCount + 1

            ReDim Preserve gdbIsoLabelX(glgLabelCount), gdbIsoLabelY(glgLabelCount), gdbIsoLabelZ(glgLabelCount), glgIsoLabelColor(glgLabelCount)
            ReDim Preserve gstIsoLabel(glgLabelCount)
            gdbIsoLabelX(glgLabelCount) = X1
            gdbIsoLabelY(glgLabelCount) = Y1
            gdbIsoLabelZ(glgLabelCount) = Z1
            glgIsoLabelColor(glgLabelCount) = glgCurIsoColor
            ' Str puts a leading space before non-negative numbers and uses a period as the
            ' decimal mark; Trim removes the space.
            gstIsoLabel(glgLabelCount) = Trim(Str(gsnCurIsoValue))
            gsnTotalDistance = 0
        End If

        'increment total distance. Since point could not be used to place a label it will increment (or reset) and continue
        ldbDX = X1 - X2
        ' After a placement, the count restarts from this segment's length.
        ldbDY = Y1 - Y2
        ldbDZ = Z1 - Z2
        gsnTotalDistance = gsnTotalDistance + Math.Sqrt(ldbDX * ldbDX + ldbDY * ldbDY + ldbDZ * ldbDZ)

    End Sub

End Module
