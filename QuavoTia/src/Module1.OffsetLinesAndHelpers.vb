Option Strict Off
Option Explicit On

Partial Module Module1
    '
    '   This module contains the reusable routines
    '
    ' Optical properties

    '===========================================================
    Public Function gfnCalcOffsetLine(ByRef LineX() As Double, ByRef LineY() As Double, ByRef LineZ() As Double, ByRef LineX2() As Double, ByRef LineY2() As Double, ByRef LineZ2() As Double, ByRef NoOffset As Short, ByRef Offset As Single, ByRef OffsetDirection As Short, ByRef RtnLineX(,) As Double, ByRef RtnLineY(,) As Double, ByRef RtnLineZ(,) As Double, ByRef RtnLineX2(,) As Double, ByRef RtnLineY2(,) As Double, ByRef RtnLineZ2(,) As Double) As Boolean
        '=======================================================
        ' Purpose: This function takes a base line (x,y,x,x2,y2,z2) and offsets
        '          all or none of the lines that make up a base line.  Returns function True if OK.
        ' Inputs: LineX(), ... - Base line in x1, y1, z1, x2, y2, z2 format
        '         NoOffset - Number of lines to offset
        '         Offset - Distance to offset each line
        '         OffsetDirection - Direction of offset 0=left 1=right 2=Z direction
        '             at each of the base line components
        ' Outputs: RtnLineX(,) ... - Returned lines in x1, y1, z1, x2, y2, z2 format
        '=========================================================

        Dim NoLines As Integer
        Dim BeginX, EndX As Double
        Dim BeginY, EndY As Double
        Dim BeginZ, EndZ As Double
        Dim I, J As Integer
        Dim OffSignX, OffSignY As Double

        Dim BegLineSegX(), BegLineSegY(), BegLineSegZ() As Double
        Dim EndLineSegX(), EndLineSegY(), EndLineSegZ() As Double
        Dim CountLineSegs As Integer
        Dim BegSegX, BegSegY, BegSegZ As Double
        Dim EndSegX, EndSegY, EndSegZ As Double
        Dim OffsetDist As Single
        Dim SegAzimuth1, ArcLengthaxab, ArcLengthaxae, ArcLengthbxbe, ArcLengthbxbb As Single
        Dim SegAzimuth2, SegAngle1, SegAngle2, HalfSegAngle As Single
        Dim SegAzimuth As Single
        Dim Sin90MinusSegAngle As Single
        Dim RadiusSeg, DistFromVertex As Single


        'Clean any zero length lines from the input
        NoLines = UBound(LineX)
        ' Segments whose ends match to 0.001 in every coordinate are dropped before any
        ' offsetting.
        CountLineSegs = 0
        For I = 1 To NoLines
            'Put out only lines that are not zero length
            If gfnNoLine(LineX(I), LineY(I), LineZ(I), LineX2(I), LineY2(I), LineZ2(I)) = False Then
                CountLineSegs = CountLineSegs + 1
                ReDim Preserve BegLineSegX(CountLineSegs)
                ReDim Preserve BegLineSegY(CountLineSegs)
                ReDim Preserve BegLineSegZ(CountLineSegs)
                ReDim Preserve EndLineSegX(CountLineSegs)
                ReDim Preserve EndLineSegY(CountLineSegs)
                ReDim Preserve EndLineSegZ(CountLineSegs)
                BegLineSegX(CountLineSegs) = LineX(I)
                BegLineSegY(CountLineSegs) = LineY(I)
                BegLineSegZ(CountLineSegs) = LineZ(I)
                EndLineSegX(CountLineSegs) = LineX2(I)
                EndLineSegY(CountLineSegs) = LineY2(I)
                EndLineSegZ(CountLineSegs) = LineZ2(I)
            End If
        Next

        ' Only when segments were dropped are the caller's ByRef arrays replaced by the compacted
        ' copies. ReDim without Preserve also clears index 0. If every segment was dropped, the
        ' arrays end with upper bound 0.
        If NoLines <> CountLineSegs Then
            NoLines = CountLineSegs
            ReDim LineX(CountLineSegs)
            ReDim LineY(CountLineSegs)
            ReDim LineZ(CountLineSegs)
            ReDim LineX2(CountLineSegs)
            ReDim LineY2(CountLineSegs)
            ReDim LineZ2(CountLineSegs)
            For I = 1 To CountLineSegs
                LineX(I) = BegLineSegX(I)
                LineY(I) = BegLineSegY(I)
                LineZ(I) = BegLineSegZ(I)
                LineX2(I) = EndLineSegX(I)
                LineY2(I) = EndLineSegY(I)
                LineZ2(I) = EndLineSegZ(I)
            Next

        End If

        ' The Rtn arrays are (offset number, segment number), both used from 1. Row 0 is never
        ' filled, and column 0 only holds the closed-loop by-product.
        NoLines = UBound(LineX)
        'Calculate the return array size
        ReDim RtnLineX(NoOffset, NoLines)
        ReDim RtnLineY(NoOffset, NoLines)
        ReDim RtnLineZ(NoOffset, NoLines)
        ReDim RtnLineX2(NoOffset, NoLines)
        ReDim RtnLineY2(NoOffset, NoLines)
        ReDim RtnLineZ2(NoOffset, NoLines)
        'Branch on whether Z direction, single line or multi-line case
        If OffsetDirection = 2 Then

            'Offset all lines in the Z direction
            For I = 1 To NoOffset 'All Lines
                ' Offsets are even multiples: Offset 2.5 with NoOffset 3 gives 2.5, 5 and 7.5. A
                ' negative Offset moves the other way.
                OffsetDist = Offset * I
                For J = 1 To NoLines
                    RtnLineX(I, J) = LineX(J)
                    RtnLineY(I, J) = LineY(J)
                    RtnLineZ(I, J) = LineZ(J) + OffsetDist
                    RtnLineX2(I, J) = LineX2(J)
                    RtnLineY2(I, J) = LineY2(J)
                    RtnLineZ2(I, J) = LineZ2(J) + OffsetDist
                Next J
            Next I
        Else

            ' With every segment dropped there is no line to offset sideways.
            If NoLines = 0 Then
                gfnCalcOffsetLine = False
                Exit Function
            ElseIf NoLines = 1 Then
                BeginX = LineX(1)
                BeginY = LineY(1)
                BeginZ = LineZ(1)
                EndX = LineX2(1)
                EndY = LineY2(1)
                EndZ = LineZ2(1)
                gsbCalcOrientTilt(BeginX, BeginY, BeginZ, EndX, EndY, EndZ, SegAzimuth1, SegAngle1, ArcLengthaxae, ArcLengthaxab, False)


                If OffsetDirection = 0 Then
                    ' Direction 0 turns the perpendicular -90 from the segment azimuth. Direction
                    ' 1, and any other value except 2, turns it +90.
                    SegAzimuth = SegAzimuth1 - 90
                Else
                    SegAzimuth = SegAzimuth1 + 90
                End If
                For I = 1 To NoOffset
                    OffsetDist = Offset * I
                    gsbCalcOffsetXY(0, 0, SegAzimuth, OffsetDist, OffSignX, OffSignY)
                    RtnLineX(I, 1) = BeginX + OffSignX
                    RtnLineY(I, 1) = BeginY + OffSignY
                    ' Plan offsets keep each point's own Z.
                    RtnLineZ(I, 1) = BeginZ
                    RtnLineX2(I, 1) = EndX + OffSignX
                    RtnLineY2(I, 1) = EndY + OffSignY
                    RtnLineZ2(I, 1) = EndZ
                Next I
            Else
                'Check the first last (closure test) if so, it is a closed multisegment case
                'Need to determine the inside offset lines that intersect due
                '  to small segment lengths
                If gfnRoundSysResOverloadD(LineX(1)) = gfnRoundSysResOverloadD(LineX2(NoLines)) And
                      gfnRoundSysResOverloadD(LineY(1)) = gfnRoundSysResOverloadD(LineY2(NoLines)) And
                      gfnRoundSysResOverloadD(LineZ(1)) = gfnRoundSysResOverloadD(LineZ2(NoLines)) Then
                    ' Slot 0, unused until now, gets a copy of the last segment so that the J = 0
                    ' pass handles the closing corner (last segment into first) like any other
                    ' vertex. This writes into the caller's ByRef arrays.
                    LineX(0) = LineX(NoLines)
                    LineY(0) = LineY(NoLines)
                    LineZ(0) = LineZ(NoLines)
                    LineX2(0) = LineX2(NoLines)
                    LineY2(0) = LineY2(NoLines)
                    LineZ2(0) = LineZ2(NoLines)
                    ' Each pass offsets the vertex shared by segment J and the next segment. J = 0
                    ' supplies the offset start of segment 1, and J = NoLines the offset end of
                    ' the last segment, so the closing corner is computed twice. Column 0 of the
                    ' Rtn arrays only receives a by-product end point.
                    For J = 0 To NoLines
                        'Get the first point in the base line
                        BeginX = LineX(J)
                        BeginY = LineY(J)
                        BeginZ = LineZ(J)
                        EndX = LineX2(J)
                        EndY = LineY2(J)
                        EndZ = LineZ2(J)
                        '2nd line, wrapping to the first line at the end
                        If J + 1 > NoLines Then
                            BegSegX = LineX(1)
                            BegSegY = LineY(1)
                            BegSegZ = LineZ(1)
                            EndSegX = LineX2(1)
                            EndSegY = LineY2(1)
                            EndSegZ = LineZ2(1)
                        Else
                            BegSegX = LineX(J + 1)
                            BegSegY = LineY(J + 1)
                            BegSegZ = LineZ(J + 1)
                            EndSegX = LineX2(J + 1)
                            EndSegY = LineY2(J + 1)
                            EndSegZ = LineZ2(J + 1)
                        End If
                        'See if there is any line origin
                        If gfnNoLine(BeginX, BeginY, 0, EndX, EndY, 0) = True Then
                            gsbCalcOrientTilt(BegSegX, BegSegY, BegSegZ, EndSegX, EndSegY, EndSegZ, SegAzimuth1, SegAngle1, ArcLengthaxae, ArcLengthaxab, False)
                            If OffsetDirection = 0 Then
                                SegAzimuth = SegAzimuth1 - 90
                            Else
                                SegAzimuth = SegAzimuth1 + 90
                            End If
                            DistFromVertex = Offset
                        Else
                            gsbCalcOrientTilt(EndX, EndY, EndZ, BeginX, BeginY, BeginZ, SegAzimuth1, SegAngle1, ArcLengthaxae, ArcLengthaxab, False)
                            gsbCalcOrientTilt(BegSegX, BegSegY, BegSegZ, EndSegX, EndSegY, EndSegZ, SegAzimuth2, SegAngle2, ArcLengthbxbe, ArcLengthbxbb, False)
                            ' SegAzimuth1 points back along this segment from the shared vertex,
                            ' and SegAzimuth2 points forward along the next one. Half the angle
                            ' between them, taken in one turning sense, gives the bisector. For a
                            ' straight run, 0 - 180 becomes 180, the half angle is 90, the
                            ' bisector is square to the line, and the vertex moves exactly Offset.
                            ' For a 90 degree corner the half angle is 45 or 135, and the vertex
                            ' moves Offset / 0.7071, about 1.414 * Offset.
                            HalfSegAngle = SegAzimuth2 - SegAzimuth1
                            ' A zero difference (a segment folding back on itself) becomes 360
                            ' rather than 0, which keeps the half angle in (0, 180].
                            If HalfSegAngle <= 0 Then HalfSegAngle = 360 + HalfSegAngle
                            HalfSegAngle /= 2
                            SegAzimuth = SegAzimuth1 + HalfSegAngle
                            ' Offset / cos(90 - half) equals Offset / sin(half). That is the
                            ' distance along the bisector that leaves the point Offset away from
                            ' both segments. If the cosine is exactly zero, DistFromVertex keeps
                            ' its value from the previous pass.
                            Sin90MinusSegAngle = Math.Cos((90 - HalfSegAngle) * agiRadians)
                            If Sin90MinusSegAngle <> 0 Then DistFromVertex = Offset / Sin90MinusSegAngle
                            ' Direction 1 turns the bisector to the opposite side. Direction 0
                            ' keeps the side given by the turning sense above.
                            If OffsetDirection = 1 Then SegAzimuth += 180
                            Sin90MinusSegAngle = Math.Sin((90 - HalfSegAngle) * agiRadians)
                            ' RadiusSeg scales the lengths from gsbCalcOrientTilt in the crossing
                            ' test below. It keeps its previous value when the sine is exactly
                            ' zero.
                            If Sin90MinusSegAngle <> 0 Then RadiusSeg = Math.Abs(1 / Sin90MinusSegAngle)
                        End If
                        For I = 1 To NoOffset
                            OffsetDist = DistFromVertex * I
                            ' When the bisector lies within 90 degrees of the backward azimuth and
                            ' the offset exceeds either scaled neighbouring length, the offset
                            ' lines would cross. The function then returns False at once. Rtn
                            ' entries already written for earlier offsets and vertices stay in
                            ' place.
                            If Math.Abs(Math.IEEERemainder(SegAzimuth - SegAzimuth1, 360)) < 90 And (OffsetDist > RadiusSeg * ArcLengthaxab Or OffsetDist > RadiusSeg * ArcLengthbxbb) Then
                                gfnCalcOffsetLine = False
                                Exit Function
                            End If
                            gsbCalcOffsetXY(0, 0, SegAzimuth, OffsetDist, OffSignX, OffSignY)
                            RtnLineX2(I, J) = EndX + OffSignX
                            RtnLineY2(I, J) = EndY + OffSignY
                            RtnLineZ2(I, J) = EndZ
                            If J + 1 <= NoLines Then
                                RtnLineX(I, J + 1) = BegSegX + OffSignX
                                RtnLineY(I, J + 1) = BegSegY + OffSignY
                                RtnLineZ(I, J + 1) = BegSegZ
                            End If
                        Next I
                    Next J
                Else

                    'Get first segment for offset direction; on ending point, and beginning point
                    'For an open area, segment does seg angle determination
                    BeginX = LineX(1)
                    BeginY = LineY(1)
                    BeginZ = LineZ(1)
                    EndX = LineX2(1)
                    EndY = LineY2(1)
                    EndZ = LineZ2(1)
                    gsbCalcOrientTilt(BeginX, BeginY, BeginZ, EndX, EndY, EndZ, SegAzimuth1, SegAngle1, ArcLengthaxae, ArcLengthaxab, False)


                    'Determine the direction, the beginning point and the endpoint of the lines
                    'Calculate the lines start and end for all lines
                    If OffsetDirection = 0 Then
                        SegAzimuth = SegAzimuth1 - 90
                    Else
                        SegAzimuth = SegAzimuth1 + 90
                    End If
                    ' For polylines with two or more segments, the J = 1 pass below overwrites the
                    ' end points written here. Only the perpendicular start of segment 1 survives.
                    For I = 1 To NoOffset
                        OffsetDist = Offset * I
                        gsbCalcOffsetXY(0, 0, SegAzimuth, OffsetDist, OffSignX, OffSignY)
                        RtnLineX(I, 1) = BeginX + OffSignX
                        RtnLineY(I, 1) = BeginY + OffSignY
                        RtnLineZ(I, 1) = BeginZ
                        RtnLineX2(I, 1) = EndX + OffSignX
                        RtnLineY2(I, 1) = EndY + OffSignY
                        RtnLineZ2(I, 1) = EndZ
                    Next I

                    'Now check that azimuth is either parallel or a sub 90 angle between 
                    ' neighboring two lines.
                    'Known final segment - outside line and known first segment
                    '  Find bisector azimuth and determine if the offset
                    '  crosses the neighboring segments; if so the
                    '  offset cannot be made
                    For J = 1 To NoLines - 1

                        BeginX = LineX(J)
                        BeginY = LineY(J)
                        BeginZ = LineZ(J)
                        EndX = LineX2(J)
                        EndY = LineY2(J)
                        EndZ = LineZ2(J)
                        BegSegX = LineX(J + 1)
                        BegSegY = LineY(J + 1)
                        BegSegZ = LineZ(J + 1)
                        EndSegX = LineX2(J + 1)
                        EndSegY = LineY2(J + 1)
                        EndSegZ = LineZ2(J + 1)

                        'Begin is first pt of this line, End(x2...) is its end point
                        'BegSeg is first pt of the next line, EndSeg is its end point
                        'When this line is only a point in plan, the next
                        '  segment alone gives the offset azimuth
                        If gfnNoLine(BeginX, BeginY, 0, EndX, EndY, 0) = True Then
                            gsbCalcOrientTilt(BegSegX, BegSegY, BegSegZ, EndSegX, EndSegY, EndSegZ, SegAzimuth1, SegAngle1, ArcLengthaxae, ArcLengthaxab, False)
                            ' The last segment's end below is offset square to SegAzimuth2.
                            SegAzimuth2 = SegAzimuth1
                            If OffsetDirection = 0 Then
                                SegAzimuth = SegAzimuth1 - 90
                            Else
                                SegAzimuth = SegAzimuth1 + 90
                            End If
                            DistFromVertex = Offset
                        Else
                            'Bisector as average of the sum of the angles
                            gsbCalcOrientTilt(EndX, EndY, EndZ, BeginX, BeginY, BeginZ, SegAzimuth1, SegAngle1, ArcLengthaxae, ArcLengthaxab, False)
                            gsbCalcOrientTilt(BegSegX, BegSegY, BegSegZ, EndSegX, EndSegY, EndSegZ, SegAzimuth2, SegAngle2, ArcLengthbxbe, ArcLengthbxbb, False)
                            HalfSegAngle = SegAzimuth2 - SegAzimuth1
                            If HalfSegAngle <= 0 Then HalfSegAngle = 360 + HalfSegAngle
                            HalfSegAngle /= 2
                            SegAzimuth = SegAzimuth1 + HalfSegAngle
                            'Calculate the distance from the vertex along the bisector
                            Sin90MinusSegAngle = Math.Cos((90 - HalfSegAngle) * agiRadians)
                            ' The cosine is rounded to 0.001, so values under 0.0005 skip the
                            ' division and DistFromVertex keeps its previous value.
                            If gfnRoundSysResOverloadS(Sin90MinusSegAngle) <> 0 Then DistFromVertex = Offset / Sin90MinusSegAngle
                            If OffsetDirection = 1 Then SegAzimuth += 180
                            'If the segment spacing is less than the radius, will cross.  Limit
                            '  to the smallest arc length of the two intersecting segments
                            Sin90MinusSegAngle = Math.Sin((90 - HalfSegAngle) * agiRadians)
                            If Sin90MinusSegAngle <> 0 Then RadiusSeg = Math.Abs(1 / Sin90MinusSegAngle)
                        End If
                        For I = 1 To NoOffset
                            OffsetDist = DistFromVertex * I
                            ' Same crossing test as the closed case; returning False leaves the
                            ' offsets already written in the Rtn arrays.
                            If Math.Abs(Math.IEEERemainder(SegAzimuth - SegAzimuth1, 360)) < 90 And (OffsetDist > RadiusSeg * ArcLengthaxab Or OffsetDist > RadiusSeg * ArcLengthbxbb) Then
                                gfnCalcOffsetLine = False
                                Exit Function
                            End If
                            gsbCalcOffsetXY(0, 0, SegAzimuth, OffsetDist, OffSignX, OffSignY)
                            RtnLineX2(I, J) = EndX + OffSignX
                            RtnLineY2(I, J) = EndY + OffSignY
                            RtnLineZ2(I, J) = EndZ
                            ' The start of segment J+1 gets the same shift as the end of segment
                            ' J, so consecutive offset segments stay joined at each vertex.
                            RtnLineX(I, J + 1) = BegSegX + OffSignX
                            RtnLineY(I, J + 1) = BegSegY + OffSignY
                            RtnLineZ(I, J + 1) = BegSegZ
                        Next I
                    Next J

                    'Now for the last segments calculate the azimuths; 
                    '  known beginning segment seg azimuth and known
                    '  known end point of line
                    If OffsetDirection = 0 Then
                        SegAzimuth = SegAzimuth2 - 90
                    Else
                        SegAzimuth = SegAzimuth2 + 90
                    End If
                    For I = 1 To NoOffset
                        OffsetDist = Offset * I
                        gsbCalcOffsetXY(0, 0, SegAzimuth, OffsetDist, OffSignX, OffSignY)
                        RtnLineX2(I, NoLines) = EndSegX + OffSignX
                        RtnLineY2(I, NoLines) = EndSegY + OffSignY
                        RtnLineZ2(I, NoLines) = EndSegZ
                    Next I
                End If
            End If
        End If
        ' True is also returned when NoOffset is 0, leaving the Rtn arrays allocated but unfilled.
        gfnCalcOffsetLine = True
    End Function
    ''' <summary>
    ''' Equality is by grid cell, not by distance: 0.0004 and 0.0006 round to 0 and 0.001 and count
    ''' as different. Otherwise the function returns False, the Boolean default.
    ''' </summary>
    Public Function gfnNoLine(ByRef X1 As Double, ByRef Y1 As Double, ByRef Z1 As Double, ByRef X2 As Double, ByRef Y2 As Double, ByRef z2 As Double) As Boolean
        '==============================================================
        'Purpose: This function checks to see if the line is not a 
        '         line, that is, if its starting and end points are
        '         the same.  Returns function True if no line present
        'Inputs: X1, Y1, ... - Starting and end points
        'Outputs: Function true if start and end are equal
        '===============================================================

        If gfnRoundSysResOverloadD(X1) = gfnRoundSysResOverloadD(X2) And gfnRoundSysResOverloadD(Y1) = gfnRoundSysResOverloadD(Y2) And gfnRoundSysResOverloadD(Z1) = gfnRoundSysResOverloadD(z2) Then
            gfnNoLine = True
        End If

    End Function
    ''' <summary>
    ''' OpenMode.Output replaces any existing file of that name. The order written is a TILT line, a
    ''' header line, a ballast and watts line, the vertical angles, the horizontal angles, then one
    ''' candela block per horizontal angle.
    ''' </summary>
    Public Function gfnDumpFormattedPhotofile(ByRef PhotoFilename As String, ByRef RtnErrMsg As String) As Boolean
        '==========================================================
        ' Purpose: This function dumps a photofile formatted in blocks 
        '          of 10 each of vertical angles, horizontal angles, and rows 
        '          of candlepower horizontal angles one vertical angle columns,
        '          to a temporary file.  
        ' Inputs: PhotoFilename - Photofile Name
        ' Outputs: RtnErrMsg - Any error message generated if function False
        ' Returns: True if procedure completes successfully, false if not
        '          and an error message is set in RtnErrMsg      
        '==========================================================
        Dim PFF As Short 'Photof FIle
        Try
            Dim I, J As Integer


            ' FreeFile returns a file number not currently open.
            PFF = FreeFile()

            FileOpen(PFF, PhotoFilename, OpenMode.Output)
            PrintLine(PFF, "TILT=NONE")
            'Only 1 lamp used for calculations
            PrintLine(PFF, ginNumberLamps & " " & gsnLumensPerLamp & " " & 1 & " " & ginNumberofVertAngles & " " & ginNumberofHorAngles & " " & ginPhotoType & " " & ginLumUnitsType & " " & gfnRoundSysResOverloadS(gsnLumWidth) & " " & gfnRoundSysResOverloadS(gsnLumLength) & " " & gfnRoundSysResOverloadS(gsnLumHeight))
            'gsnBallastFactor,Future,gsnWatts
            PrintLine(PFF, gsnBallastFactor & " " & 1 & " " & gsnWatts)

            'OK dump vertical angles
            For I = 1 To ginNumberofVertAngles 'All Lines
                Print(PFF, gsnVertAngles(I))
                ' A break follows every tenth value except the last, which the PrintLine after the
                ' loop closes. 25 angles print as lines of 10, 10 and 5.
                If Not I = ginNumberofVertAngles And Int(I / 10) = I / 10 Then
                    PrintLine(PFF)
                End If
            Next I

            PrintLine(PFF)
            'Dump the Horizonal Angles
            For I = 1 To ginNumberofHorAngles 'All Lines
                Print(PFF, gsnHorAngles(I))
                If Not I = ginNumberofHorAngles And Int(I / 10) = I / 10 Then
                    PrintLine(PFF)
                End If
            Next I

            PrintLine(PFF)
            'Dump the candlepowers Horizontal angle group by row
            'This line includes the modification to round the numbers to three
            'decimal places before output of the file.
            For I = 1 To ginNumberofHorAngles 'All Lines
                ' Rows follow the horizontal angles and columns the vertical ones, so each
                ' horizontal angle starts a new line.
                For J = 1 To ginNumberofVertAngles
                    Print(PFF, gfnRoundOverloadD(gdbCandela(I, J), 3))
                    If Not J = ginNumberofVertAngles And Int(J / 10) = J / 10 Then
                        PrintLine(PFF)
                    End If
                Next J
                PrintLine(PFF)
            Next I

            'Close the output file
            FileClose(PFF)

            gfnDumpFormattedPhotofile = True
        Catch Excep As Exception
            'Come here with any error
            FileClose(PFF)
            gfnDumpFormattedPhotofile = False
            ' RtnErrMsg is set only on failure. On success it keeps the caller's value.
            RtnErrMsg = Err.Description
        End Try

    End Function

    ''' <summary>
    ''' Whole bands only. A band counts when its upper vertical angle lies in (ZoneLowerLimit,
    ''' ZoneUpperLimit], so a band straddling a limit is wholly in or out. With 10 degree steps,
    ''' limits 0 and 40 take the bands ending at 10, 20, 30 and 40. The result is 0 with fewer than
    ''' two vertical angles or no qualifying band.
    ''' </summary>
    Public Function gfnCalcZonalLumensCustom(ByRef ZoneLowerLimit As Single, ByRef ZoneUpperLimit As Single) As Single
        '==========================================================
        ' Purpose: This function calculates an analytically correct zone
        '          lumen value from a specified angle of vertical angles band, 
        '          summed by horizontal angles.   The horizontal band values
        '          are interpolated, the band reaches to the end of the vertical
        '          range, does not include the 180 to 360 portion of the
        '          95%, etc. zones
        ' Inputs: ZoneLowerLimit, ZoneUpperLimit are the extents of the zone
        '         gdbCandela(,) - Candela values vertical angles, horizontal angles
        '         gsnVertAngles() - All fo the vertical angles values
        '         gsnHorAngles() - All of the horizontal angles
        ' Returns: Function valule is the Zone lumens value
        '         
        '==========================================================

        Dim Area, CDAvg As Double
        Dim I, J, CurVertAngle, CurHorAngle As Integer
        Dim ArcOrientFactor, VertAreaBandLumens As Single

        'Determine if the band is from 0 to 180 degrees
        If ginNumberofHorAngles = 1 Then
            ' Every set starting at 0, and a single column, uses 1. Only a set whose first
            ' horizontal angle is above 0 divides by 0.6667, about 1.5 times the band lumens.
            ArcOrientFactor = 1
        ElseIf gsnHorAngles(1) = 0 Then
            If gsnHorAngles(ginNumberofHorAngles) = 90 Then
                ArcOrientFactor = 1
            ElseIf gsnHorAngles(ginNumberofHorAngles) = 180 Then
                ArcOrientFactor = 1
            Else
                ArcOrientFactor = 1.0#
            End If
        Else
            ArcOrientFactor = 0.6667 ' Half integration band 2/3 factor
        End If


        If ginNumberofHorAngles = 1 Then
            'Special case for no horizontal angles (for UGR calcs)
            '  Do integration over vertical columns only                        
            CurVertAngle = ginNumberofVertAngles - 1
            For J = 1 To CurVertAngle
                ' Solid angle of the full ring between two vertical angles, 2*pi*|cos a - cos b|.
                ' For 0 to 10 degrees that is 6.2832 * (1 - 0.98481) = 0.0954 sr.
                Area = Math.Abs(6.283185308 * (Math.Cos((gsnVertAngles(J + 1) * agiRadians)) - Math.Cos(gsnVertAngles(J) * agiRadians)))
                'Average out on that vert. value
                CDAvg = (gdbCandela(1, J) + gdbCandela(1, J + 1)) / 2#
                VertAreaBandLumens = Area * CDAvg / ArcOrientFactor
                'Confine vert zone integration only to selected bands
                If gsnVertAngles(J + 1) <= ZoneUpperLimit AndAlso gsnVertAngles(J + 1) > ZoneLowerLimit Then
                    gfnCalcZonalLumensCustom = gfnCalcZonalLumensCustom + VertAreaBandLumens
                End If
            Next J
        Else
            'Do basic integration over the sphere
            'for each verticle angle and horizontal angle bin section
            CurHorAngle = ginNumberofHorAngles - 1
            For I = 1 To CurHorAngle
                CurVertAngle = ginNumberofVertAngles - 1
                For J = 1 To CurVertAngle
                    ' The same ring is shared among horizontal bins by bin width over the top
                    ' horizontal angle: steps of 22.5 up to 90 give each bin a quarter. When the
                    ' first angle is 0 the shares add to one, so the measured span stands for the
                    ' whole ring.
                    Area = Math.Abs(6.283185308 * (Math.Cos((gsnVertAngles(J + 1) * agiRadians)) - Math.Cos(gsnVertAngles(J) * agiRadians)))
                    'Need to account for arc lengths 
                    'mostly additive across normal zones
                    Area /= (gsnHorAngles(ginNumberofHorAngles) / (gsnHorAngles(I + 1) - gsnHorAngles(I)))
                    'Average out on that vert. value
                    CDAvg = (gdbCandela(I, J) + gdbCandela(I, J + 1) + gdbCandela(I + 1, J) + gdbCandela(I + 1, J + 1)) / 4#
                    ' The bin candela is the mean of its four corner values.
                    VertAreaBandLumens = Area * CDAvg / ArcOrientFactor
                    'Confine vert zone integration only to selected bands
                    If gsnVertAngles(J + 1) <= ZoneUpperLimit AndAlso gsnVertAngles(J + 1) > ZoneLowerLimit Then
                        gfnCalcZonalLumensCustom = gfnCalcZonalLumensCustom + VertAreaBandLumens
                    End If
                Next J
            Next I
        End If
    End Function
    ''' <summary>
    ''' Straight-line interpolation through (Angle1, Value1) and (Angle2, Value2), which also
    ''' extrapolates outside them. With 10 at 0 and 20 at 10, the result is 15 at 5 and 25 at 15.
    ''' Equal angles return Value1. The incoming ActValue is ignored.
    ''' </summary>
    Public Sub gsbInterpolateOverloadSS(ByRef Value1 As Single, ByRef Angle1 As Single, ByRef Value2 As Single, ByRef Angle2 As Single, ByRef ActValue As Single, ByRef ActAngle As Single)
        '==============================================================
        ' Purpose: Interpolates the value at an intermediate angle between
        '          two input values
        ' Inputs:   Value1
        '           Angle1
        '           Value2
        '           Angle2
        '           ActValue
        '           ActAngle
        ' Outputs:  ActValue
        '==============================================================

        Dim Intp As Single

        If Angle1 - Angle2 = 0 Then
            Intp = 0
        Else
            Intp = (ActAngle - Angle1) / (Angle1 - Angle2)
        End If
        ActValue = Value1 + Intp * (Value1 - Value2)
    End Sub
    ''' <summary>
    ''' Same formula as gsbInterpolateOverloadSS. The ratio Intp is Single, so the Double angles are
    ''' divided at Single precision.
    ''' </summary>
    Public Sub gsbInterpolateOverloadSD(ByRef Value1 As Single, ByRef Angle1 As Double, ByRef Value2 As Single, ByRef Angle2 As Double, ByRef ActValue As Single, ByRef ActAngle As Double)
        '==============================================================
        ' Purpose: Interpolates the value at an intermediate angle between
        '          two input values
        ' Inputs:   Value1
        '           Angle1
        '           Value2
        '           Angle2
        '           ActValue
        '           ActAngle
        ' Outputs:  ActValue
        '==============================================================

        Dim Intp As Single

        If Angle1 - Angle2 = 0 Then
            Intp = 0
        Else
            Intp = (ActAngle - Angle1) / (Angle1 - Angle2)
        End If
        ActValue = Value1 + Intp * (Value1 - Value2)
    End Sub
    ''' <summary>
    ''' Same formula as gsbInterpolateOverloadSS. The Double values are scaled by a Single ratio.
    ''' </summary>
    Public Sub gsbInterpolateOverloadDS(ByRef Value1 As Double, ByRef Angle1 As Single, ByRef Value2 As Double, ByRef Angle2 As Single, ByRef ActValue As Double, ByRef ActAngle As Single)
        '==============================================================
        ' Purpose: Interpolates the value at an intermediate angle between
        '          two input values
        ' Inputs:   Value1
        '           Angle1
        '           Value2
        '           Angle2
        '           ActValue
        '           ActAngle
        ' Outputs:  ActValue
        '==============================================================

        Dim Intp As Single

        If Angle1 - Angle2 = 0 Then
            Intp = 0
        Else
            Intp = (ActAngle - Angle1) / (Angle1 - Angle2)
        End If
        ActValue = Value1 + Intp * (Value1 - Value2)
    End Sub
    ''' <summary>
    ''' Same rounding as gfnRoundOverloadD, with the result cast back to Single.
    ''' </summary>
    Public Function gfnRoundOverloadS(ByRef Value As Single, ByRef NumberDecimals As Short) As Single
        '========================================================
        ' Purpose:   Rounds a value to a specific number of decimal places
        ' Inputs:    Value - Floating point value
        '            NumberDecimals - number of decimal places
        ' Outputs:   None
        ' Returns:   Value rounded
        '
        '========================================================
        Dim I As Integer

        If Value <> 0 Then
            I = Math.Pow(10, NumberDecimals)
            gfnRoundOverloadS = Int((Value + 0.00001) * I + 0.5) / I
        Else
            gfnRoundOverloadS = 0
        End If
    End Function
    ''' <summary>
    ''' Rounds half up toward +infinity through Int, which floors, so -2.5 at 0 decimals gives -2.
    ''' Adding 0.00001 first makes 2.0049999 at 2 decimals give 2.01 instead of 2.00. Zero returns 0
    ''' directly.
    ''' </summary>
    Public Function gfnRoundOverloadD(ByRef Value As Double, ByRef NumberDecimals As Short) As Double
        '========================================================
        ' Purpose:   Rounds a value to a specific number of decimal places
        ' Inputs:    Value - Floating point value
        '            NumberDecimals - number of decimal places
        ' Outputs:   None
        ' Returns:   Value rounded
        '
        '========================================================
        Dim I As Integer

        If Value <> 0 Then
            ' NumberDecimals must be 0 to 9, because 10^10 overflows CInt.
            I = Math.Pow(10, NumberDecimals)
            gfnRoundOverloadD = Int((Value + 0.00001) * I + 0.5) / I
        Else
            gfnRoundOverloadD = 0
        End If
    End Function

    Public Function gfnRoundSysResOverloadS(ByRef Value As Single) As Single
        '========================================================
        ' Purpose:   Rounds a value to the system resolution
        ' Inputs:    Value - Floating point value
        ' Outputs:   None
        ' Returns:   Value rounded
        '
        '=========================================================

        If Value <> 0 Then
            ' Same 0.001 grid as gfnRoundSysResOverloadD, in Single.
            gfnRoundSysResOverloadS = Int(Value * agiSysRes + 0.5) / agiSysRes
        Else
            gfnRoundSysResOverloadS = 0
        End If

    End Function
    Public Function gfnRoundSysResOverloadD(ByRef Value As Double) As Double
        '========================================================
        ' Purpose:   Rounds a value to the system resolution
        ' Inputs:    Value - Floating point value
        ' Outputs:   None
        ' Returns:   Value rounded
        '
        '=========================================================

        If Value <> 0 Then
            ' Rounds half up to 0.001, for example 2.0006 -> 2.001. This is the grid used for
            ' every coordinate equality test here.
            gfnRoundSysResOverloadD = Int(Value * agiSysRes + 0.5) / agiSysRes
        Else
            gfnRoundSysResOverloadD = 0
        End If

    End Function

    ''' <summary>
    ''' Appends at UBound(PlotX1) + 1, so all five arrays must already exist with one shared upper
    ''' bound. Only PlotX1's bound is read, and each call copies all five arrays.
    ''' </summary>
    Public Sub gsbAddPlotLine(ByRef LineColor As Integer, ByRef PlotX1() As Single, ByRef PlotY1() As Single, ByRef PlotX2() As Single, ByRef PlotY2() As Single, ByRef PlotColor() As Integer, ByRef X1 As Single, ByRef Y1 As Single, ByRef X2 As Single, ByRef Y2 As Single)
        'Adds a line to a plotlines array of line vectors
        '  added to the end of the array after sizing is changes

        Dim I As Integer

        I = UBound(PlotX1) + 1
        ReDim Preserve PlotX1(I)
        ReDim Preserve PlotY1(I)
        ReDim Preserve PlotX2(I)
        ReDim Preserve PlotY2(I)
        ReDim Preserve PlotColor(I)

        PlotX1(I) = X1
        PlotY1(I) = Y1
        PlotX2(I) = X2
        PlotY2(I) = Y2
        PlotColor(I) = LineColor
    End Sub
    ''' <summary>
    ''' Same as gsbAddPlotLine, except the new index comes from PlotLabel's upper bound.
    ''' </summary>
    Public Sub gsbAddPlotLabel(ByRef LabelColor As Integer, ByRef LabelFontFlag As Integer, ByRef PlotLabelX() As Single, ByRef PlotLabelY() As Single, ByRef PlotLabel() As String, ByRef PlotLabelColor() As Integer, ByRef PlotLabelFontFlag() As Integer, ByRef X1 As Single, ByRef Y1 As Single, ByRef Label As String)
        'Adds a label to a plotlabels array of Labels vectors
        '  added to the end of the array after sizing is changes

        Dim I As Integer

        I = UBound(PlotLabel) + 1
        ReDim Preserve PlotLabelX(I)
        ReDim Preserve PlotLabelY(I)
        ReDim Preserve PlotLabel(I)
        ReDim Preserve PlotLabelColor(I)
        ReDim Preserve PlotLabelFontFlag(I)

        PlotLabelX(I) = X1
        PlotLabelY(I) = Y1
        PlotLabel(I) = Label
        PlotLabelColor(I) = LabelColor
        PlotLabelFontFlag(I) = LabelFontFlag
    End Sub
    ''' <summary>
    ''' CurHorAngle and CurVertAngle are ByRef and are rewritten by the folding below, so the caller
    ''' sees the folded angles. Both angle lists must ascend from index 1, because each search stops
    ''' at the first grid angle strictly greater than the target.
    ''' </summary>
    Public Sub gsbGetCDValue(ByRef CurHorAngle As Single, ByRef CurVertAngle As Single, ByRef CDValue As Double)
        '============================================================
        ' Purpose: This procedure finds the candela at the specified angles,
        '          interpolating as appropriate on all  angles
        ' Inputs: CurHorAngle, CurVertAngle
        ' Outputs:CDValue = Candela value interpolated at the horz angle 
        '          horizontal interpolation pts
        '========================================================
        Dim Cd1, Cd2 As Double
        Dim HorAngLoc1, HorAngLoc2 As Short
        Dim VertAngLoc1, VertAngLoc2 As Short
        Dim I As Integer
        Dim Temp, HorAngActTop, VertAngActTop As Single

        'A Type photometry; uplight or backlight conversion
        Select Case ginPhotoType

            Case 1
                '=======================================================
                'Convert directions in Type A accounting for horizontal angles
                'Top horizontal angle value is the determining factor
                '  1) If the top photometric angle is 90, angles above 90
                '     are folded back into the 0 to 90 range
                '  2) If the top photometric angle is 180, angles between
                '     180 and 360 are mirrored into the 0 to 180 range
                '  3) If the top photometric angle is 270, angles below 90
                '     and above 270 are mirrored into the 90 to 270 range
                '
                ' 1) Manipulate the horizontal angles to 180/360 range
                '=====================================================
                HorAngActTop = gsnHorAngles(ginNumberofHorAngles)

                ' Folding examples. Top 90: 120 -> 60, 200 -> 20, 300 -> 60. Top 180: 250 -> 110.
                ' Top 270: 30 -> 150, 300 -> 240. Any other top leaves the angle as given.
                If HorAngActTop = 90 Then
                    'Top photometric angle is 90 
                    If CurHorAngle > 90 And CurHorAngle <= 180 Then
                        CurHorAngle = 180 - CurHorAngle
                    ElseIf CurHorAngle > 180 And CurHorAngle < 270 Then
                        CurHorAngle = CurHorAngle - 180
                    ElseIf CurHorAngle >= 270 And CurHorAngle <= 360 Then
                        CurHorAngle = 360 - CurHorAngle
                    End If
                ElseIf HorAngActTop = 180 Then
                    'Top photometric angle is 180
                    If CurHorAngle > 180 And CurHorAngle <= 360 Then
                        'do not convert CurVertAngle  
                        CurHorAngle = 360 - CurHorAngle
                    End If
                ElseIf HorAngActTop = 270 Then
                    If CurHorAngle >= 0 And CurHorAngle < 90 Then
                        CurHorAngle = 180 - CurHorAngle
                    ElseIf CurHorAngle > 270 And CurHorAngle <= 360 Then
                        CurHorAngle = 270 - (CurHorAngle - 270)
                    End If
                Else
                    'Do nothing here since 360 top and both 0 OK
                End If

                '====================================================
                ' 2) Test for a drop in all up or down all down Type A
                ' If true, assume it is a drop CD = 0
                '===================================================

                If CurVertAngle < 90 And gsnVertAngles(1) = 90 Then 'All down case
                    ' Any vertical angle below 90 gives 0 when the data start at 90, before any
                    ' horizontal lookup.
                    CDValue = 0
                    Exit Sub
                End If
                VertAngActTop = gsnVertAngles(ginNumberofVertAngles)
                If VertAngActTop = 90 Then 'all up case
                    ' Angles strictly between 90 and 270 give 0. From 270 to 360 they fold into 0
                    ' to 90, for example 300 -> 60.
                    If CurVertAngle > 90 And CurVertAngle < 270 Then
                        CDValue = 0
                        Exit Sub
                    ElseIf CurVertAngle >= 270 And CurVertAngle <= 360 Then
                        CurVertAngle = 360 - CurVertAngle
                    End If
                ElseIf VertAngActTop = 180 Then
                    'all above case
                    If CurVertAngle > 180 And CurVertAngle <= 360 Then CurVertAngle = 360 - CurVertAngle
                End If
            Case 2
                ' Type C only mirrors negative angles, and only when the grid starts at 0. Other
                ' photometry types pass the angles through unchanged.
                If CurHorAngle <= 0 And gsnHorAngles(1) = 0 Then CurHorAngle = Math.Abs(CurHorAngle)
                If CurVertAngle <= 0 And gsnVertAngles(1) = 0 Then CurVertAngle = Math.Abs(CurVertAngle)
        End Select

        'Locate the horizontal angles for interpolation
        ' If the first horizontal angle then after cutback, no interpolation in
        ' horizontal direction is needed
        HorAngLoc1 = ginNumberofHorAngles
        ' Both indices start at the last entry, so an angle beyond the grid reads the last column
        ' without extrapolation. An angle below the first entry reads the first column through the
        ' I = 1 branch.
        HorAngLoc2 = ginNumberofHorAngles
        For I = 1 To ginNumberofHorAngles
            If gsnHorAngles(I) > CurHorAngle Then
                If I = 1 Then
                    HorAngLoc1 = 1
                    HorAngLoc2 = 1
                    Exit For
                Else
                    ' Within 0.1 degree of the lower grid angle, that angle alone is used: with
                    ' angles 0, 5, 10, a target of 5.05 reads index 2 only. An exact match also
                    ' lands here, because the search needs a strictly greater angle.
                    HorAngLoc1 = I - 1
                    'Fuzzy compare for intepolation
                    If Math.Abs(gsnHorAngles(I - 1) - CurHorAngle) > 0.1 Then
                        HorAngLoc2 = I
                    Else
                        HorAngLoc2 = I - 1
                    End If
                    Exit For
                End If
            End If
        Next I

        'Locate the vertical angles
        'The angle below the current angle and the next larger angle
        '  are used for interpolation
        'If the photometry is Type A and the next larger angle is zero,
        '  the first candela value is used

        VertAngLoc1 = ginNumberofVertAngles  'Initialize here
        VertAngLoc2 = ginNumberofVertAngles
        For I = 1 To ginNumberofVertAngles
            If gsnVertAngles(I) > CurVertAngle Then
                ' For Type A, a negative vertical angle against a grid starting at 0 returns the
                ' candela at the first horizontal and first vertical index, whatever the
                ' horizontal angle.
                If ginPhotoType = 1 And gsnVertAngles(I) = 0 And I = 1 Then
                    CDValue = gdbCandela(1, 1)
                    Exit Sub
                End If
                If I = 1 Then
                    VertAngLoc1 = 1
                    VertAngLoc2 = 1
                    Exit For
                Else
                    VertAngLoc1 = I - 1
                    'Fuzzy compare for intepolation
                    If Math.Abs(gsnVertAngles(I - 1) - CurVertAngle) > 0.1 Then
                        VertAngLoc2 = I
                    Else
                        VertAngLoc2 = I - 1
                    End If
                    Exit For
                End If
            End If
        Next

        '========================================================
        'Now interpolate the cd values
        'First, interpolate on the vertical angles
        'If the two locations are the same, skip interpolation
        'Else interpolate
        '  Temp is the interpolated vertical value  
        '========================================================

        If VertAngLoc1 - VertAngLoc2 = 0 Then
            Temp = 0
        Else
            ' This uses the same linear form as gsbInterpolateOverloadSS. Temp is 0 when both
            ' indices match, which also covers clamped angles.
            Temp = (CurVertAngle - gsnVertAngles(VertAngLoc1)) / (gsnVertAngles(VertAngLoc1) - gsnVertAngles(VertAngLoc2))
        End If

        'The first of the point is the vertical angle location
        'The 2nd point of the pt is the vertical + 1 location
        Cd1 = gdbCandela(HorAngLoc1, VertAngLoc1) + Temp * (gdbCandela(HorAngLoc1, VertAngLoc1) - gdbCandela(HorAngLoc1, VertAngLoc2))
        ' Both rows share one vertical fraction. The horizontal step then blends row HorAngLoc1
        ' with row HorAngLoc2.
        Cd2 = gdbCandela(HorAngLoc2, VertAngLoc1) + Temp * (gdbCandela(HorAngLoc2, VertAngLoc1) - gdbCandela(HorAngLoc2, VertAngLoc2))

        '==========================================================
        'Interpolate horizontal angle, no interpolation needed if the
        'locations are equal
        '==========================================================
        If HorAngLoc1 - HorAngLoc2 = 0 Then  'same location
            Temp = 0
        Else
            Temp = (CurHorAngle - gsnHorAngles(HorAngLoc1)) / (gsnHorAngles(HorAngLoc1) - gsnHorAngles(HorAngLoc2))
        End If

        'The first of the point is the horangle location
        CDValue = Cd1 + Temp * (Cd1 - Cd2)
    End Sub
End Module
