' Holds shared constants and module-level state for a lighting calculation program, along with
' helpers that sort, round, split strings and lay out calculation grids. gsbPhotometricData copies
' a candela web into the module's 1-based arrays and can rebuild it through gsbConvertPhotoFile.
' It then scans the web for the maximum candela and derives gdbLumLimitFactor from it.
' gsbConvertPhotoFile reads angle triples with gsbBreakup, samples the loaded web at each new
' angle pair through gsbLuminaireLocation and gfnCalcPtxPt, and replaces the module arrays, so the
' web must already be loaded before it runs. gsbCalcGridCoordsCentered rewrites three grid corner
' points so calculation points fit inside the sides at the requested spacing and margins.
Option Strict Off
Option Explicit On
Partial Module Module1

    ''' <summary>
    ''' Degrees-to-radians factor, about pi / 180; every trig call in this module multiplies an
    ''' angle in degrees by it.
    ''' </summary>
    Public Const agiRadians As Double = 0.0174532925
    ''' <summary>
    ''' Radians-to-degrees factor, about 180 / pi, the inverse of agiRadians.
    ''' </summary>
    Public Const agiDegrees As Double = 57.2957795131
    Public Const agiPI As Double = 3.141592654

    'Photometric File Types
    Public Const agiTypeC As Short = 1
    ''' <summary>
    ''' Photometric type codes kept in ginPhotoType; gsbConvertPhotoFile sets agiTypeB after an
    ''' agiConvertCB run and agiTypeC after an agiConvertBC run.
    ''' </summary>
    Public Const agiTypeB As Short = 2

    'Meters
    Public Const agiMeterHorizontal As Short = 0
    ''' <summary>
    ''' gsbConvertPhotoFile stores meter codes 0, 1 or 2 per sample point; code 0 gets orientation 0
    ''' and tilt 0, code 2 gets orientation 0 and tilt 180, and any other code gets -99 for both.
    ''' </summary>
    Public Const agiMeterNormal As Short = 1
    Public Const agiMeterFixed As Short = 2
    Public Const agiMeterVariable As Short = 3
    Public Const agiMeterVerticalAlong As Short = 4
    Public Const agiMeterVerticalOpposite As Short = 5

    'System Resolution
    Public Const agiSysRes As Short = 1000
    ''' <summary>
    ''' Scale used by gfnRoundSysResCalcPts: 10000 steps per unit keeps four decimal places.
    ''' </summary>
    Public Const agiSysResCalcPts As Short = 10000

    'Output Devices
    Public Const agiOutputDevicePicBox As Short = 0
    Public Const agiOutputDevicePrinter As Short = 1

    'Direction
    Public Const agiCW As Short = 0
    Public Const agiCCW As Short = 1
    Public Const agiVertical As Short = 2

    'Orientation
    Public Const agiOrientSet As Short = 0
    Public Const agiOrientAlong As Short = 1
    Public Const agiOrientPerpCW As Short = 2
    Public Const agiOrientPerpCCW As Short = 3
    Public Const agiOrientOpposite As Short = 4
    Public Const agiOrientVariable As Short = 5

    'Height
    Public Const agiHtStatic As Short = 0
    Public Const agiHtDynamic As Short = 1

    'Array
    Public Const agiArraySetSpc As Short = 0
    Public Const agiArraySetQty As Short = 1
    Public Const agiArrayCenter As Short = 2

    'Photometric Conversion
    Public Const agiConvertBC As Short = 0
    ''' <summary>
    ''' Direction codes passed as ConvertType. agiConvertCB has the same value as agiTypeC, so it
    ''' takes the first sampling branch in gsbConvertPhotoFile.
    ''' </summary>
    Public Const agiConvertCB As Short = 1
    ''' <summary>
    ''' Angle lists are triples of start, end and step, split by gsbBreakup and expanded in
    ''' gsbConvertPhotoFile; this one gives -90, -87.5 and so on up to 90, 73 angles.
    ''' </summary>
    Public Const agiConvertCBFull As String = "-90,90,2.5"
    ''' <summary>
    ''' Each triple adds (end - start) / step + 1 angles, so -90,-85,5 adds two; the steps are
    ''' finest near zero and coarsest toward plus or minus 90.
    ''' </summary>
    Public Const agiConvertCBStandard As String = "-90,-85,5,-75,-55,10,-47.5,-37.5,5,-33,-29,4,-25.5,-19.5,3,-17,-3,2,-1,1,1,3,17,2,19.5,25.5,3,29,33,4,37.5,47.5,5,55,75,10,85,90,5"
    ''' <summary>
    ''' Horizontal and vertical lists of each type hold the same values. Type 1 gives nine angles 10
    ''' apart from -90 to -10, then 19 at 1 degree from -9 to 9, then nine from 10 to 90: 37 in
    ''' total.
    ''' </summary>
    Public Const agiHorConvertCBType1 As String = "-90,-10,10,-9,9,1,10,90,10"
    Public Const agiVertConvertCBType1 As String = "-90,-10,10,-9,9,1,10,90,10"
    Public Const agiHorConvertCBType2 As String = "-90,-20,10,-18,18,2,20,90,10"
    Public Const agiVertConvertCBType2 As String = "-90,-20,10,-18,18,2,20,90,10"
    Public Const agiHorConvertCBType3 As String = "-90,-30,10,-27,27,3,30,90,10"
    Public Const agiVertConvertCBType3 As String = "-90,-30,10,-27,27,3,30,90,10"
    Public Const agiHorConvertCBType4 As String = "-90,-50,10,-45,45,5,50,90,10"
    Public Const agiVertConvertCBType4 As String = "-90,-50,10,-45,45,5,50,90,10"
    Public Const agiHorConvertCBType5 As String = "-90,-80,10,-72,72,8,80,90,10"
    Public Const agiVertConvertCBType5 As String = "-90,-80,10,-72,72,8,80,90,10"
    ''' <summary>
    ''' Type 6 is a single triple: 19 angles 10 degrees apart.
    ''' </summary>
    Public Const agiHorConvertCBType6 As String = "-90,90,10"
    Public Const agiVertConvertCBType6 As String = "-90,90,10"

    'Rating Table Load Parameters
    'Global Variables
    Public ginPhotoType As Short
    ''' <summary>
    ''' The counts are the last indices used in gsnVertAngles, gsnHorAngles and gdbCandela; index 0
    ''' of each array stays unused.
    ''' </summary>
    Public ginNumberofVertAngles As Short
    Public ginNumberofHorAngles As Short
    Public gsnVertAngles() As Single
    Public gsnHorAngles() As Single
    ''' <summary>
    ''' Candela grid indexed (horizontal, vertical), matching gsnHorAngles and gsnVertAngles
    ''' position for position.
    ''' </summary>
    Public gdbCandela(,) As Double
    Public gsnLuminaireFactor As Single
    Public ginNumberLamps As Short
    Public gsnLumensPerLamp As Single
    Public gsnTotalLumens As Single
    Public ginLumUnitsType As Short
    Public gsnLumWidth As Single
    Public gsnLumLength As Single
    Public gsnLumHeight As Single
    ''' <summary>
    ''' Largest candela of the web, with the angles where it was found in gsnMaxCdHorAngle and
    ''' gsnMaxCdVertAngle; set by the search in gsbPhotometricData.
    ''' </summary>
    Public gdbLumMaxCd As Single
    Public gsnBallastFactor As Single
    Public gsnWatts As Single
    Public gstCIEType As String
    Public gsnMaxCdHorAngle As Single
    Public gsnMaxCdVertAngle As Single

    Public gsnTiltAngles() As Single
    Public gsnTiltFactors() As Single
    Public ginNumberTiltFactors As Short

    Public gdbLumX As Double
    Public gdbLumY As Double
    Public gdbLumZ As Double
    Public gsnCurOrient As Single
    Public gsnCurTilt As Single
    Public gsnCurRoll As Single
    Public gsnCurSpin As Single
    Public gdbCurXpXc As Double
    Public gdbCurXpYc As Double
    Public gdbCurXpZc As Double
    Public gdbCurYpXc As Double
    Public gdbCurYpYc As Double
    Public gdbCurYpZc As Double
    Public gdbCurZpXc As Double
    Public gdbCurZpYc As Double
    Public gdbCurZpZc As Double
    Public gdbXpXc As Double
    Public gdbXpYc As Double
    Public gdbXpZc As Double
    Public gdbYpXc As Double
    Public gdbYpYc As Double
    Public gdbYpZc As Double
    Public gdbZpXc As Double
    Public gdbZpYc As Double
    Public gdbZpZc As Double
    ''' <summary>
    ''' One of the three factors multiplied into gdbLumLimitFactor; gsbConvertPhotoFile sets it to
    ''' 1.
    ''' </summary>
    Public gsnTiltFactor As Single
    Public gsnCurMtrOrient As Single
    Public gsnCurMtrTilt As Single
    Public gdbCurXVect As Double
    Public gdbCurYVect As Double
    Public gdbCurZVect As Double

    ''' <summary>
    ''' Maximum candela times the luminaire, tilt and units factors, set at the end of
    ''' gsbPhotometricData.
    ''' </summary>
    Public gdbLumLimitFactor As Double
    Public gsnLimitVal As Double


    'Calc Field Template
    Public Const agiTemplateDown As Short = 0
    Public Const agiTemplateUp As Short = 1
    Public Const agiTemplateNorth As Short = 2
    Public Const agiTemplateSouth As Short = 3
    Public Const agiTemplateEast As Short = 4
    Public Const agiTemplateWest As Short = 5

    'Update Preference Variables by Reading/Writing
    Public gsnUnitsFactor As Single
    Public ginDisplayUnits As Short
    Public ginNumericUnits As Short

    'Units Constant

    Public Const agiFeet As Short = 0
    Public Const agiFeetInches As Short = 1
    Public Const agiMeters As Short = 2
    Public Const agiCentimeters As Short = 3

    'Lux 
    Public Const agiFc As Short = 0
    Public Const agiLux As Short = 1

    'Calculation Results
    Public Const agiAvgMin As Short = 0
    Public Const agiMinAvg As Short = 1
    Public Const agiSpcOk As Short = 0
    Public Const agiSpcExceedsSC As Short = 1
    Public Const agiSpcError As Short = 2

    'Luminaire Schedule Rating Result Constant
    Public Const agiRTableLoad As Short = 0
    Public Const agiRTableValue As Short = 1

    'Luminaire Schedule Rating Unload Result Constant
    Public Const agiRTableUnLoad As Short = 0

    Public Const agiMethodIES As Short = 0
    Public Const agiMethodCIE As Short = 1
    Public Const agiMethodCIEAS As Short = 2


    'CIE Constant
    Public Const agiRedBandWeight As Double = 0.2125
    ''' <summary>
    ''' The three band weights sum to 1, so a weighted sum of three equal band values returns that
    ''' same value.
    ''' </summary>
    Public Const agiGreenBandWeight As Double = 0.7154
    Public Const agiBlueBandWeight As Double = 0.0721
    'Calculation Descriptor
    Public Const agiLDOther As Short = 0
    Public Const agiLDPoint As Short = 1
    Public Const agiLDRect As Short = 2
    Public Const agiLDRectwSides As Short = 3
    Public Const agiLDCircular As Short = 4
    Public Const agiLDCircularwSides As Short = 5
    Public Const agiLDSphere As Short = 6
    Public Const agiLDVertCircle As Short = 7
    Public Const agiLDHorCylinder As Short = 8
    Public Const agiLDVertRect As Short = 9
    Public Const agiLDHorCylinderW As Short = 10
    Public Const agiLDEllipse As Short = 11
    Public Const agiLDEllipsoidal As Short = 12

    'CIE Types
    Public Const agiCIETypeDirect As String = "Direct"
    Public Const agiCIETypeSemiDirect As String = "Semi-Direct"
    Public Const agiCIETypeGeneralDiffuse As String = "General Diffuse"
    Public Const agiCIETypeSemiIndirect As String = "Semi-Indirect"
    Public Const agiCIETypeIndirect As String = "Indirect"

    'Max Cd Constant. 
    Public Const agiMaxCdVertAngleDown As Short = 90S

    ' New Types for 12/2002 lcsPlot/Rating Options
    Public LCSRating As LCSRatingType

#Region "LCSPlot Constants"
    Public Const agiLCSPlotLumens As Short = 0
    Public Const agiLCSPlotptLum As Short = 1
    Public Const agiLCSPlotptLamp As Short = 2
#End Region

    'Swaps 2 single values
    Public Sub gsbSwapValuesS(ByRef Value1 As Single, ByRef Value2 As Single)
        Dim Temp As Single

        Temp = Value1
        Value1 = Value2
        Value2 = Temp

    End Sub

    'Sorts a single array in ascending order
    Public Sub gsbSortValuesS(ByRef SortArray() As Single)
        Dim Left As Short
        Dim I As Short
        Dim J As Short
        Dim Right As Short
        Dim Stack As Short
        ' Holds pending (left, right) index pairs, two slots per pair, for partitions still to
        ' sort, so the sort needs no recursion.
        Dim Beg(UBound(SortArray)) As Short
        Dim Pivot As Single

        ' Only indices 1 to UBound are sorted; element 0 is never read or moved, matching the
        ' 1-based arrays used across the module.
        Stack = 1
        Left = 1
        Right = UBound(SortArray)
        ' With no element or just one element above index 0 there is nothing to sort.
        If Right <= 1 Then Exit Sub

        Do While True
            ' The midpoint is a Double from /, turned into an index by banker's rounding: (1 + 4)
            ' / 2 = 2.5 becomes 2 and (1 + 6) / 2 = 3.5 becomes 4, so it always lies within
            ' Left..Right.
            Pivot = SortArray((Right + Left) / 2)
            I = Left
            J = Right
            Do
                ' The pivot value lies inside Left..Right, so these scans stop within the
                ' partition on the first pass; after a swap, the swapped elements serve as stops.
                While SortArray(I) < Pivot
                    I += 1
                End While
                While SortArray(J) > Pivot
                    J -= 1
                End While
                If I > J Then Exit Do
                If I < J Then
                    gsbSwapValuesS(SortArray(I), SortArray(J))
                End If
                I += 1
                J -= 1
            Loop While I <= J

            ' The right part [I, Right] is pushed for later while the loop goes on with the left
            ' part [Left, J].
            If I < Right Then
                Beg(Stack) = I
                Beg(Stack + 1) = Right
                Stack += 2
            End If
            Right = J

            ' When the left part is used up, the last pushed pair is popped; Stack back at 1 means
            ' no pairs remain and the sort is done.
            If Left >= Right Then
                If Stack = 1 Then Exit Do
                Stack -= 2
                Left = Beg(Stack)
                Right = Beg(Stack + 1)
            End If
        Loop


    End Sub

    ''' <summary>
    ''' Rewrites three grid points in place. The width is measured from point 1 to point 2 and the
    ''' length from point 2 to point 3. On return the points are the inset start, the end of the
    ''' first row and the far corner, each as a rounded offset from the original point 1. PtSpcLr
    ''' and PtSpcTb are the spacings across the width and the length, and a negative offset asks for
    ''' a margin of a quarter of the spacing.
    ''' </summary>
    Public Sub gsbCalcGridCoordsCentered(ByRef GridX() As Double, ByRef GridY() As Double, ByRef GridZ() As Double, ByRef PtSpcLr As Single, ByRef PtSpcTb As Single, ByRef CenterX As Boolean, ByRef CenterY As Boolean, ByRef OffsetLr As Single, ByRef OffsetTb As Single)

        Dim dblOrigX, dblOrigY, dblOrigZ As Double
        Dim dbXp1Xc, dbXp1Yc, dbXp1Zc As Double
        Dim dbYp1Xc, dbYp1Yc, dbYp1Zc As Double
        Dim dbZp1Xc, dbZp1Yc, dbZp1Zc As Double
        Dim snDist, snWid As Single
        Dim snLenOrient, snWidOrient As Single
        Dim snWidOsetLow, snWidOsetHigh As Single
        Dim snLenOsetLow, snLenOsetHigh As Single
        Dim snWidStart, snWidEnd As Single
        Dim snLenStart, snLenEnd As Single
        Dim snOriginX As Single
        Dim snCArray As Single
        Dim snUseLen, snUseWid As Single
        Dim snNumPts As Single
        Dim dbDirCos, dbDirSin As Double
        Dim dbDirCosNormal, dbDirSinNormal As Double
        Dim snLenOrientNormal As Single
        Dim snOrient, snSpin, snTilt As Single

        'Save grid origin
        dblOrigX = GridX(1)
        ' Point 1 is saved because every output is built as an offset from it, and point 1 is
        ' overwritten at the end.
        dblOrigY = GridY(1)
        dblOrigZ = GridZ(1)

        ' Example: PtSpcLr 10 with OffsetLr -1 gives a 2.5 margin; an offset of 0 or more is used
        ' as given.
        If OffsetLr < 0 Then
            snWidOsetLow = PtSpcLr / 4
        Else
            snWidOsetLow = OffsetLr
        End If

        If OffsetTb < 0 Then
            snLenOsetLow = PtSpcTb / 4
        Else
            snLenOsetLow = OffsetTb
        End If

        'Get width orientation and length
        Call gsbCalcOrientTilt(GridX(1), GridY(1), GridZ(1), GridX(2), GridY(2), GridZ(2), snOrient, snSpin, snTilt, snDist, True)
        ' snDist is the width side's length, and the usable width is what remains after a margin
        ' at each end; if the margins use up the whole side, the start is pinned to the side's
        ' midpoint.
        snWidOrient = snDist
        snWidStart = snDist - (snWidOsetLow * 2)
        snOriginX = snOrient
        If (snWidStart <= 0) Then
            snWidStart = 0
            snWidOsetLow = snDist / 2
        End If

        ' Different heights at points 1 and 2 mean the width side itself slopes; the other branch
        ' handles a level width side with a length side that may slope.
        If (GridZ(1) <> GridZ(2)) Then

            ' The slope is taken from the width side's tilt here, before the next call overwrites
            ' snTilt.
            snLenOrientNormal = snTilt - 90

            'Get length orientation and length
            Call gsbCalcOrientTilt(GridX(2), GridY(2), GridZ(2), GridX(3), GridY(3), GridZ(3), snOrient, snSpin, snTilt, snDist, True)
            snLenOrient = snDist
            snLenStart = snDist - (snLenOsetLow * 2)
            snNumPts = snOrient
            If (snLenStart <= 0) Then
                snLenStart = 0
                snLenOsetLow = snDist / 2
            End If

            If (snNumPts < snOriginX) Then
                snNumPts = snNumPts + 360
            End If

            If (CenterX = True) Then
                ' Centred: the whole number of spacings that fit is used, and the leftover is
                ' split evenly. Example: width 50, margin 2.5 and spacing 10 give a usable 45 and
                ' 4 whole steps with 5 left over, so the start is 2.5 + 2.5 = 5 and the end is 5 +
                ' 40 + 5 = 50, half a spacing past the last point at 45.
                snCArray = snWidStart / PtSpcLr
                snUseWid = snWidOsetLow + ((snWidStart - Int(snCArray) * PtSpcLr) / 2)
                snWidEnd = snUseWid + (Int(snCArray) * PtSpcLr) + (PtSpcLr / 2)
                snWidOsetHigh = snWidEnd
            Else
                ' When not centred, the count is the side length divided by the cosine of the
                ' slope and by the spacing. A slope of exactly 90 uses the side length alone, as
                ' the cosine of 90 * agiRadians is not exactly zero.
                snCArray = Math.Cos(snLenOrientNormal * agiRadians)
                If (snLenOrientNormal = 90) Then
                    snCArray = snWidOrient / PtSpcLr
                ElseIf snCArray <> 0 Then
                    snCArray = snWidOrient / Math.Cos(snLenOrientNormal * agiRadians) / PtSpcLr
                Else
                    snCArray = 0
                End If
                ' Not centred: points start at the corner, and the end lies half a spacing past
                ' the last whole step.
                snUseWid = 0
                snWidEnd = Int(snCArray) * PtSpcLr + (PtSpcLr / 2)
                snWidOsetHigh = snWidEnd
            End If

            If (CenterY = True) Then
                ' The length start is reused as the length coordinate of output point 2, so points
                ' 1 and 2 lie on the same row.
                snCArray = snLenStart / PtSpcTb
                snUseLen = snLenOsetLow + ((snLenStart - Int(snCArray) * PtSpcTb) / 2)
                snLenOsetHigh = snUseLen
                snLenEnd = snUseLen + (Int(snCArray) * PtSpcTb) + (PtSpcTb / 2)
            Else
                snCArray = snLenOrient / PtSpcTb
                snUseLen = 0
                snLenOsetHigh = 0
                ' Not centred: the end lies two thirds of a spacing past the last whole step; a
                ' length of 50 with spacing 10 gives 50 + 6.67 = 56.67.
                snLenEnd = (Int(snCArray) * PtSpcTb) + (PtSpcTb / 1.5)
            End If

            ' Sloped width side: for heading o and slope s, the width axis is (cos o * cos s, sin
            ' o * cos s, sin s) and the length axis stays level at (-sin o, cos o, 0).
            dbDirCos = Math.Cos(snOriginX * agiRadians)
            dbDirSin = Math.Sin(snOriginX * agiRadians)
            dbDirCosNormal = Math.Cos(snLenOrientNormal * agiRadians)
            dbDirSinNormal = Math.Sin(snLenOrientNormal * agiRadians)

            ' Each output point is its width distance times the width axis plus its length
            ' distance times the length axis; points 2 and 3 share the width end, so point 3 is
            ' the far corner.
            dbXp1Xc = (snUseWid * (dbDirCos * dbDirCosNormal)) + (snUseLen * -dbDirSin)
            dbXp1Yc = (snUseWid * (dbDirSin * dbDirCosNormal)) + (snUseLen * dbDirCos)
            dbXp1Zc = snUseWid * dbDirSinNormal

            dbYp1Xc = (snWidEnd * (dbDirCos * dbDirCosNormal)) + (snLenOsetHigh * -dbDirSin)
            dbYp1Yc = (snWidEnd * (dbDirSin * dbDirCosNormal)) + (snLenOsetHigh * dbDirCos)
            dbYp1Zc = snWidEnd * dbDirSinNormal

            dbZp1Xc = (snWidOsetHigh * (dbDirCos * dbDirCosNormal)) + (snLenEnd * -dbDirSin)
            dbZp1Yc = (snWidOsetHigh * (dbDirSin * dbDirCosNormal)) + (snLenEnd * dbDirCos)
            dbZp1Zc = snWidOsetHigh * dbDirSinNormal
        Else

            'Get length orientation and length
            Call gsbCalcOrientTilt(GridX(2), GridY(2), GridZ(2), GridX(3), GridY(3), GridZ(3), snOrient, snSpin, snTilt, snDist, True)
            ' Level width side: the slope comes from the length side's own tilt instead.
            snLenOrient = snDist
            snLenStart = snDist - (snLenOsetLow * 2)
            snLenOrientNormal = snTilt - 90
            snNumPts = snOrient
            If (snLenStart <= 0) Then
                snLenStart = 0
                snLenOsetLow = snDist / 2
            End If
            ' The length heading is raised by 360 when it is below the width heading, so their
            ' difference can be tested against 180 just below.
            If (snNumPts < snOriginX) Then
                snNumPts = snNumPts + 360
            End If

            ' A length side turned more than 180 degrees from the width heading has its slope
            ' reflected about 90: 30 becomes 150, which negates the cosine and keeps the sine,
            ' reversing the level part of the length axis.
            If (snNumPts - snOriginX > 180) Then
                snWid = 90 - snLenOrientNormal
                snLenOrientNormal = 90 + snWid
            End If

            If (CenterX = True) Then
                snCArray = snWidStart / PtSpcLr
                snUseWid = snWidOsetLow + ((snWidStart - Int(snCArray) * PtSpcLr) / 2)
                snWidEnd = snUseWid + (Int(snCArray) * PtSpcLr) + (PtSpcLr / 2)
                snWidOsetHigh = snWidEnd
            Else
                snCArray = Math.Cos(snLenOrientNormal * agiRadians)
                If (snLenOrientNormal = 90) Then
                    snCArray = snWidOrient / PtSpcLr
                ElseIf snCArray <> 0 Then
                    snCArray = snWidOrient / Math.Cos(snLenOrientNormal * agiRadians) / PtSpcLr
                Else
                    snCArray = 0
                End If

                snUseWid = 0
                snWidEnd = Int(snCArray) * PtSpcLr + (PtSpcLr / 2)
                snWidOsetHigh = snWidEnd
            End If

            If (CenterY = True) Then
                snCArray = snLenStart / PtSpcTb
                snUseLen = snLenOsetLow + ((snLenStart - Int(snCArray) * PtSpcTb) / 2)
                snLenOsetHigh = snUseLen
                snLenEnd = snUseLen + (Int(snCArray) * PtSpcTb) + (PtSpcTb / 2)
            Else
                snCArray = snLenOrient / PtSpcTb
                snUseLen = 0
                snLenOsetHigh = 0
                snLenEnd = (Int(snCArray) * PtSpcTb) + (PtSpcTb / 1.5)
            End If

            ' Here the width axis is level at (cos o, sin o, 0) and the length axis is (-sin o *
            ' cos s, cos o * cos s, sin s).
            dbDirCos = Math.Cos(snOriginX * agiRadians)
            dbDirSin = Math.Sin(snOriginX * agiRadians)
            dbDirCosNormal = Math.Cos(snLenOrientNormal * agiRadians)
            dbDirSinNormal = Math.Sin(snLenOrientNormal * agiRadians)

            dbXp1Xc = (snUseWid * dbDirCos) + (snUseLen * (-dbDirSin * dbDirCosNormal))
            dbXp1Yc = (snUseWid * dbDirSin) + (snUseLen * (dbDirCos * dbDirCosNormal))
            dbXp1Zc = snUseLen * dbDirSinNormal

            dbYp1Xc = (snWidEnd * dbDirCos) + (snLenOsetHigh * (-dbDirSin * dbDirCosNormal))
            dbYp1Yc = (snWidEnd * dbDirSin) + (snLenOsetHigh * (dbDirCos * dbDirCosNormal))
            dbYp1Zc = snLenOsetHigh * dbDirSinNormal

            dbZp1Xc = (snWidOsetHigh * dbDirCos) + (snLenEnd * (-dbDirSin * dbDirCosNormal))
            dbZp1Yc = (snWidOsetHigh * dbDirSin) + (snLenEnd * (dbDirCos * dbDirCosNormal))
            dbZp1Zc = snLenEnd * dbDirSinNormal
        End If

        'Round coordinates to system resolution
        GridX(1) = dblOrigX + gfnRoundSysResOverloadD(dbXp1Xc)
        ' Only the offsets are rounded, through gfnRoundSysResOverloadD; the saved origin is added
        ' unrounded.
        GridY(1) = dblOrigY + gfnRoundSysResOverloadD(dbXp1Yc)
        GridZ(1) = dblOrigZ + gfnRoundSysResOverloadD(dbXp1Zc)

        GridX(2) = dblOrigX + gfnRoundSysResOverloadD(dbYp1Xc)
        GridY(2) = dblOrigY + gfnRoundSysResOverloadD(dbYp1Yc)
        GridZ(2) = dblOrigZ + gfnRoundSysResOverloadD(dbYp1Zc)

        GridX(3) = dblOrigX + gfnRoundSysResOverloadD(dbZp1Xc)
        GridY(3) = dblOrigY + gfnRoundSysResOverloadD(dbZp1Yc)
        GridZ(3) = dblOrigZ + gfnRoundSysResOverloadD(dbZp1Zc)

    End Sub

    'Remove a string, pass by reference vars, leave one unused or set one to ""
    Public Function gfnRemoveChr(ByRef ChkStr As String, ByRef RemoveChr As String, Optional ByRef RemoveChr2 As String = "", Optional ByRef RemoveChr3 As String = "") As String
        Dim intCount As Short
        Dim ConvertStr As String

        ' Each match has its first character overwritten with an underscore, so the result keeps
        ' the input's length; ConvertStr is a local string, so ChkStr comes back as passed.
        ConvertStr = ChkStr
        intCount = InStr(ConvertStr, RemoveChr)
        Do While intCount
            Mid(ConvertStr, intCount, 1) = "_"
            intCount = InStr(ConvertStr, RemoveChr)
        Loop

        ' The second and third targets are searched only when they are not empty.
        If RemoveChr2 <> "" Then
            intCount = InStr(ConvertStr, RemoveChr2)
            Do While intCount
                Mid(ConvertStr, intCount, 1) = "_"
                intCount = InStr(ConvertStr, RemoveChr2)
            Loop
        End If

        If RemoveChr3 <> "" Then
            intCount = InStr(ConvertStr, RemoveChr3)
            Do While intCount
                Mid(ConvertStr, intCount, 1) = "_"
                intCount = InStr(ConvertStr, RemoveChr3)
            Loop
        End If

        gfnRemoveChr = ConvertStr

    End Function

    'Calc X,Y Offset
    Public Sub gsbCalcOffsetXY(ByRef PtX As Double, ByRef PtY As Double, ByRef Orient As Single, ByRef Offset As Single, ByRef PtXOffset As Double, ByRef PtYOffset As Double)

        ' Orient is ByRef, so the caller's value above 360 is reduced here too; only one turn is
        ' removed, so 725 becomes 365 and falls to the general case.
        If Orient > 360 Then Orient = Orient - 360

        ' Exact quarter turns shift along one axis only, avoiding the small residue that cosine
        ' and sine leave at these angles; any other angle uses Offset times cosine and sine, so 45
        ' degrees with Offset 10 moves X and Y by about 7.07 each.
        Select Case Orient
            Case 0
                PtXOffset = PtX + Offset
                PtYOffset = PtY
            Case 90
                PtXOffset = PtX
                PtYOffset = PtY + Offset
            Case 180
                PtXOffset = PtX - Offset
                PtYOffset = PtY
            Case 270
                PtXOffset = PtX
                PtYOffset = PtY - Offset
            Case Else
                PtXOffset = PtX + (Offset * Math.Cos(Orient * agiRadians))
                PtYOffset = PtY + (Offset * Math.Sin(Orient * agiRadians))
        End Select

    End Sub

    'Returns Val / Sqr(1 - Val ^ 2), the tangent of the arc sine of Val
    Public Function gfnArcSin(ByRef Value As Double) As Double

        ' Math.Atan of this value gives the arc sine of Value. At exactly 1 or -1 the
        ' division by zero gives an infinity, and beyond that range the square root gives NaN.
        gfnArcSin = Value / System.Math.Sqrt(-Value * Value + 1)

    End Function

    'Round calc results to SysRes for accurate results
    'This is the same as rounding to 4 decimals
    Public Function gfnRoundSysResCalcPts(ByRef Value As Double) As Single

        ' Int floors, so adding one half before flooring rounds halves upward: 0.12344 scales to
        ' 1234.4 + 0.5, floors to 1234 and returns 0.1234, and -0.00004 gives Int(0.1) = 0. The
        ' result is a Single, so only about seven significant digits survive.
        If Val(Value) <> 0 Then
            gfnRoundSysResCalcPts = Int(Value * agiSysResCalcPts + 1 / 2) / agiSysResCalcPts
        Else
            gfnRoundSysResCalcPts = 0
        End If

    End Function

    'Round up to the next int if portion of value passed
    Public Function gfnRoundUp(ByRef Value As Single) As Single

        ' Acts as a ceiling for both signs: 2.1 gives 3, a whole 3 stays 3, and -2.5 gives
        ' Int(-2.5) + 1 = -3 + 1 = -2.
        If Int(Value) <> Value Then
            gfnRoundUp = Int(Value) + 1
        Else
            gfnRoundUp = Value
        End If

    End Function

    'Break up a string to a single dimension array.  Number of array
    'values is returned in ByRef BreakValues
    'The delimiters "," and " " are converted to ":"
    'The return array will be one based
    Public Sub gsbBreakup(ByRef BreakStr As String, ByRef BreakArray() As Single, ByRef BreakValues As Short)
        Dim Ans As Short
        Dim count As Short
        Dim intCount As Integer
        Dim SpaceFound As Short
        Dim NewStr As String = ""

        'Remove Leading/Trailing Spaces
        BreakStr = Trim(BreakStr)

        ' BreakStr is ByRef: it is trimmed, then consumed by the loop below, so the caller's
        ' string comes back empty. An empty string gives a count of 0 and leaves BreakArray
        ' untouched.
        If Len(BreakStr) = 0 Then
            BreakValues = 0
        Else
            ' Each run of spaces and commas before a non-delimiter character becomes one colon and
            ' one more value, so "0, 360, 5" becomes "0:360:5" with BreakValues 3; the colon added
            ' after the loop closes the last value.
            BreakValues = 1

            'Convert "," and " " to ":"
            For intCount = 1 To Len(BreakStr)
                If Mid(BreakStr, intCount, 1) = " " Or Mid(BreakStr, intCount, 1) = "," Then
                    SpaceFound = 1
                Else
                    If SpaceFound = 1 Then
                        NewStr = NewStr & ":"
                        SpaceFound = 0
                        BreakValues = BreakValues + 1
                    End If
                    NewStr = NewStr & Mid(BreakStr, intCount, 1)
                End If
            Next intCount
            BreakStr = NewStr & ":"

            ' ReDim gives indices 0 to BreakValues; element 0 stays 0 and the values fill from
            ' index 1.
            ReDim BreakArray(BreakValues)
            count = 0

            Do
                Ans = InStr(BreakStr, ":")
                count = count + 1
                ' Val reads the leading number and stops at the colon; a piece that does not start
                ' with a number gives 0.
                BreakArray(count) = Val(Mid(BreakStr, 1, Ans))
                BreakStr = LTrim(Mid(BreakStr, Ans + 1, Len(BreakStr)))
            Loop While Len(BreakStr)
        End If

    End Sub

    ''' <summary>
    ''' Loads a photometric web into module state and finds its maximum candela, written back
    ''' through LumMaxCd and its angles. ConvertCB turns a type C web into type B and ConvertBC a
    ''' type B web into type C; the converted web, counts and type are handed back.
    ''' </summary>
    Public Sub gsbPhotometricData(ByRef NumberLamps As Short, ByRef LumensPerLamp As Single, ByRef PhotoType As Short, ByRef NumberofVertAngles As Short, ByRef NumberofHorAngles As Short, ByRef VertAngles() As Single, ByRef HorAngles() As Single, ByRef Candela(,) As Double, ByRef LuminaireFactor As Single, ByRef TotalLumens As Single, ByRef LumUnitsType As Short, ByRef LumLength As Single, ByRef LumWidth As Single, ByRef LumHeight As Single, ByRef BallastFactor As Single, ByRef Watts As Single, ByRef LumMaxCd As Double, ByRef LumMaxCdVertAngle As Single, ByRef LumMaxCdhorAngle As Single, Optional ByRef ConvertBC As Boolean = False, Optional ByRef ConvertCB As Boolean = False)
        Dim H, V As Short
        Dim LatConvert, VertConvert As String

        ' Every argument is copied into module state first, because gsbConvertPhotoFile and the
        ' maximum search below read only the module variables.
        ginNumberLamps = NumberLamps
        gsnLumensPerLamp = LumensPerLamp
        ginPhotoType = PhotoType
        ginNumberofVertAngles = NumberofVertAngles
        ginNumberofHorAngles = NumberofHorAngles
        gsnLuminaireFactor = LuminaireFactor
        gsnTotalLumens = TotalLumens
        ginLumUnitsType = LumUnitsType
        gsnLumLength = LumLength
        gsnLumWidth = LumWidth
        gsnLumHeight = LumHeight
        gsnBallastFactor = BallastFactor
        gsnWatts = Watts
        ' Arrays are sized by the counts, so data fills 1..count and index 0 stays unused; the
        ' caller's arrays must hold at least that many entries.
        ReDim gsnVertAngles(NumberofVertAngles), gsnHorAngles(NumberofHorAngles)
        ReDim gdbCandela(NumberofHorAngles, NumberofVertAngles)
        For V = 1 To NumberofVertAngles
            gsnVertAngles(V) = VertAngles(V)
        Next V
        For H = 1 To NumberofHorAngles
            gsnHorAngles(H) = HorAngles(H)
            For V = 1 To NumberofVertAngles
                gdbCandela(H, V) = Candela(H, V)
            Next V
        Next H

        ' gsbConvertPhotoFile empties its strings, moves the luminaire and sets the factors to 1.
        If ConvertCB Or ConvertBC Then
            ' ConvertCB samples -90 to 90 at 2.5 degrees in both directions, 73 by 73 angles;
            ' ConvertBC uses 0 to 360 by 5 horizontally and 0 to 180 by 5 vertically, 73 by 37.
            If ConvertCB Then
                LatConvert = agiConvertCBFull
                VertConvert = agiConvertCBFull
                gsbConvertPhotoFile(LatConvert, VertConvert, agiConvertCB)
            Else
                LatConvert = "0, 360, 5"
                VertConvert = "0, 180, 5"
                gsbConvertPhotoFile(LatConvert, VertConvert, agiConvertBC)
            End If
            ' The luminaire factor is restored from the argument because the conversion left it at
            ' 1; the tilt and units factors stay at 1.
            gsnLuminaireFactor = LuminaireFactor
            PhotoType = ginPhotoType
            NumberofVertAngles = ginNumberofVertAngles
            NumberofHorAngles = ginNumberofHorAngles
            ' Clone hands back copies, so later changes to the module arrays do not reach the
            ' caller's arrays.
            VertAngles = gsnVertAngles.Clone()
            HorAngles = gsnHorAngles.Clone()
            Candela = gdbCandela.Clone()
        End If

        ' A larger value replaces the maximum; an equal one only at a larger vertical angle.
        gdbLumMaxCd = -1
        For H = 1 To ginNumberofHorAngles
            For V = 1 To ginNumberofVertAngles
                If gdbCandela(H, V) > gdbLumMaxCd Or (gdbCandela(H, V) = gdbLumMaxCd And gsnVertAngles(V) > gsnMaxCdVertAngle) Then
                    gdbLumMaxCd = gdbCandela(H, V)
                    gsnMaxCdVertAngle = gsnVertAngles(V)
                    gsnMaxCdHorAngle = gsnHorAngles(H)
                End If
            Next V
        Next H
        LumMaxCd = gdbLumMaxCd
        LumMaxCdVertAngle = gsnMaxCdVertAngle
        LumMaxCdhorAngle = gsnMaxCdHorAngle
        ' After a conversion the tilt and units factors are 1 here, so the limit factor is the
        ' maximum times the luminaire factor alone.
        gdbLumLimitFactor = gdbLumMaxCd * gsnLuminaireFactor * gsnTiltFactor * gsnUnitsFactor
    End Sub

    'Takes the current values for LatConvert and VertConvert and creates a new
    'photometric file.
    Public Sub gsbConvertPhotoFile(ByRef LatConvert As String, ByRef VertConvert As String, Optional ByRef ConvertType As Short = 0, Optional ByRef LumOrientAdder As Single = 0, Optional ByRef LumTiltAdder As Single = 0, Optional ByRef LumRollAdder As Single = 0, Optional ByRef LumSpinAdder As Single = 0)
        Dim snItemArray() As Single
        Dim dbCandela() As Double
        Dim LatArray() As Single
        Dim LatEndArray() As Single
        Dim LatIncArray() As Single
        Dim VertArray() As Single
        Dim VertEndArray() As Single
        Dim VertIncArray() As Single
        Dim count As Integer
        Dim NumLat As Integer
        Dim CArrayCount As Integer
        Dim NumVert As Integer
        Dim snBreakCount As Short
        Dim snArrayCt As Integer
        Dim dbHorCArray() As Double
        Dim dbVertCArray() As Double
        Dim dbTArray() As Double
        Dim snArrayCount As Integer
        Dim intCount As Integer
        Dim intCount2 As Integer
        Dim intNumDec As Integer
        Dim intDecPos As Integer
        Dim intFieldWidth As Integer
        Dim LatVal, LatInc As Single
        Dim dbLatArray() As Single
        Dim dbVertArray() As Single
        Dim dbZParam1, dbZParam2 As Single
        Dim dbZParam1String As String
        Dim dbX1, dbY1, dbZ1 As Double
        Dim dbZType As Double
        Dim snOrient, snTilt As Single
        Dim blnDone, blnSame As Boolean

        'Calc NumDec
        intNumDec = 0
        ' Finds the most digits after the decimal point among the current candela values written
        ' in round-trip form, capped at 7; the new values are rounded to that many places at the
        ' end. Values of 1234.5 and 12.25 give 2.
        For intCount = 1 To ginNumberofHorAngles
            For intCount2 = 1 To ginNumberofVertAngles
                dbZParam1String = ToInvariantString(gdbCandela(intCount, intCount2), "R")
                intDecPos = InStr(dbZParam1String, ".")
                If intDecPos > 0 Then
                    intFieldWidth = Len(dbZParam1String) - intDecPos
                Else
                    intFieldWidth = 0
                End If
                If intFieldWidth > intNumDec Then
                    intNumDec = intFieldWidth
                End If
            Next intCount2
        Next intCount
        If intNumDec > 7 Then
            intNumDec = 7
        End If

        'Setup Horizontal Parameters
        NumLat = 0
        ' Each triple of start, end and step adds (end - start) / step + 1 angles to NumLat, so
        ' "0, 360, 5" gives 73; LatEndArray takes the first value of each triple and LatArray the
        ' second.
        Call gsbBreakup(LatConvert, snItemArray, snBreakCount)
        CArrayCount = snBreakCount / 3
        ReDim LatEndArray(CArrayCount)
        ReDim LatArray(CArrayCount)
        ReDim LatIncArray(CArrayCount)
        count = 0
        For intCount = 1 To snBreakCount Step 3
            count += 1
            LatEndArray(count) = snItemArray(intCount)
            LatArray(count) = snItemArray(intCount + 1)
            LatIncArray(count) = snItemArray(intCount + 2)
            NumLat = NumLat + ((LatArray(count) - LatEndArray(count)) / LatIncArray(count) + 1)
        Next intCount
        ReDim dbLatArray(NumLat)
        count = 0
        For intCount = 1 To CArrayCount
            ' Each next angle is the previous one plus the step, rounded again by
            ' gfnRoundSysResOverloadS rather than summed in raw Single arithmetic; the post-test
            ' loop writes the start value even if it already exceeds the end.
            LatVal = gfnRoundSysResOverloadS(LatEndArray(intCount))
            Do
                count += 1
                dbLatArray(count) = LatVal
                LatInc = LatVal + LatIncArray(intCount)
                LatVal = gfnRoundSysResOverloadS(LatInc)
            Loop Until LatVal > LatArray(intCount)
        Next intCount

        'Setup Vert Parameters
        Call gsbBreakup(VertConvert, snItemArray, snBreakCount)
        ' Vertical angles are built the same way into NumVert and dbVertArray; NumVert starts at 0
        ' as a fresh local.
        CArrayCount = snBreakCount / 3
        ReDim VertEndArray(CArrayCount)
        ReDim VertArray(CArrayCount)
        ReDim VertIncArray(CArrayCount)
        count = 0
        For intCount = 1 To snBreakCount Step 3
            count += 1
            VertEndArray(count) = snItemArray(intCount)
            VertArray(count) = snItemArray(intCount + 1)
            VertIncArray(count) = snItemArray(intCount + 2)
            NumVert = NumVert + ((VertArray(count) - VertEndArray(count)) / VertIncArray(count) + 1)
        Next intCount
        ReDim dbVertArray(NumVert)
        count = 0
        For intCount = 1 To CArrayCount
            LatVal = gfnRoundSysResOverloadS(VertEndArray(intCount))
            Do
                count += 1
                dbVertArray(count) = LatVal
                LatInc = LatVal + VertIncArray(intCount)
                LatVal = gfnRoundSysResOverloadS(LatInc)
            Loop Until LatVal > VertArray(intCount)
        Next intCount


        ' One sample per angle pair, stored with the vertical index varying fastest at position (h
        ' - 1) * NumVert + v; with NumVert 37, the pair h 2, v 1 sits at position 38.
        snArrayCt = NumVert * NumLat
        ReDim dbHorCArray(snArrayCt)
        ReDim dbVertCArray(snArrayCt)
        ReDim dbTArray(snArrayCt)
        ReDim dbCandela(snArrayCt)

        snArrayCount = 1
        For intCount = 1 To NumLat
            For intCount2 = 1 To NumVert
                dbZParam1 = dbLatArray(intCount)
                dbZParam2 = dbVertArray(intCount2)

                ' ConvertType 1 (agiConvertCB) nudges angles of exactly plus or minus 90 to 89.99
                ' because the tangent there is unbounded. X is the tangent of the vertical angle,
                ' Y is minus the tangent of the horizontal angle over the cosine of the vertical
                ' one, and the meter code is 0.
                If ConvertType = agiTypeC Then
                    If dbZParam2 = 90 Then
                        dbZParam2 = 89.99
                    ElseIf dbZParam2 = -90 Then
                        dbZParam2 = -89.99
                    End If

                    If dbZParam1 = 90 Then
                        dbZParam1 = 89.99
                    ElseIf dbZParam1 = -90 Then
                        dbZParam1 = -89.99
                    End If
                    dbZParam2 = dbZParam2 * agiRadians
                    dbZParam1 = dbZParam1 * agiRadians
                    dbHorCArray(snArrayCount) = System.Math.Tan(dbZParam2)
                    dbVertCArray(snArrayCount) = -System.Math.Tan(dbZParam1) / System.Math.Cos(dbZParam2)
                    dbTArray(snArrayCount) = 0

                Else
                    ' Any other ConvertType treats the pair as a heading and a vertical angle.
                    ' Below 90 the point is tan(vertical) along the heading with code 0, so
                    ' heading 0 and vertical 45 give (1, 0). At 90 it is the unit heading vector
                    ' with code 1. Above 90 the sign flip keeps the point along the heading, since
                    ' the tangent is negative there, with code 2.
                    Select Case dbZParam2
                        Case 90
                            dbZParam1 = dbZParam1 * agiRadians
                            dbHorCArray(snArrayCount) = System.Math.Cos(dbZParam1)
                            dbVertCArray(snArrayCount) = System.Math.Sin(dbZParam1)
                            dbTArray(snArrayCount) = 1
                        Case Is > 90
                            dbZParam2 = dbZParam2 * agiRadians
                            dbZParam1 = dbZParam1 * agiRadians
                            dbHorCArray(snArrayCount) = -(System.Math.Cos(dbZParam1) * System.Math.Tan(dbZParam2))
                            dbVertCArray(snArrayCount) = -(System.Math.Sin(dbZParam1) * System.Math.Tan(dbZParam2))
                            dbTArray(snArrayCount) = 2
                        Case Else
                            dbZParam2 = dbZParam2 * agiRadians
                            dbZParam1 = dbZParam1 * agiRadians
                            dbHorCArray(snArrayCount) = System.Math.Cos(dbZParam1) * System.Math.Tan(dbZParam2)
                            dbVertCArray(snArrayCount) = System.Math.Sin(dbZParam1) * System.Math.Tan(dbZParam2)
                            dbTArray(snArrayCount) = 0
                    End Select
                End If
                snArrayCount += 1
            Next intCount2

        Next intCount

        ' These factors are set to 1 before any point is sampled and are still 1 when the routine
        ' returns.
        gsnLuminaireFactor = 1
        gsnTiltFactor = 1
        gsnUnitsFactor = 1

        ' gsbLuminaireLocation is called with 0, 0, 1, the four adders and 1, before gfnCalcPtxPt
        ' runs for any point.
        Call gsbLuminaireLocation(0, 0, 1, LumOrientAdder, LumTiltAdder, LumRollAdder, LumSpinAdder, 1)

        'Convert Coordinates to Origin
        For snArrayCount = 1 To snArrayCt
            ' The value gfnCalcPtxPt leaves in dbZ1 becomes the candela for that point; dbCandela
            ' starts at zero, so the sum equals dbZ1.
            dbX1 = dbHorCArray(snArrayCount)
            dbY1 = dbVertCArray(snArrayCount)
            dbZType = dbTArray(snArrayCount)
            If dbZType = agiMeterHorizontal Then
                snOrient = 0
                snTilt = 0
            ElseIf dbZType = agiMeterFixed Then
                snOrient = 0
                snTilt = 180
            Else
                snOrient = -99
                snTilt = -99
            End If
            ' dbZ1 and both flags are reset for each point, so no result carries into the next
            ' call.
            dbZ1 = 0
            blnDone = False
            blnSame = False
            Call gfnCalcPtxPt(dbX1, dbY1, dbZType, snOrient, snTilt, dbZ1, blnDone, blnSame)
            dbCandela(snArrayCount) = dbCandela(snArrayCount) + dbZ1
        Next snArrayCount


        'Set Global Horizontal Values
        ginNumberofVertAngles = NumVert
        ' Module counts, type and arrays are replaced only here, after sampling, so the old web
        ' stays in place throughout the loop above.
        ginNumberofHorAngles = NumLat

        ' A ConvertType other than agiConvertCB or agiConvertBC leaves ginPhotoType unchanged.
        Select Case ConvertType
            Case agiConvertCB
                ginPhotoType = agiTypeB
            Case agiConvertBC
                ginPhotoType = agiTypeC
        End Select

        ReDim gsnVertAngles(ginNumberofVertAngles)
        ReDim gsnHorAngles(ginNumberofHorAngles)
        ReDim gdbCandela(ginNumberofHorAngles, ginNumberofVertAngles)


        'Sets the candela Scale Values
        For intCount = 1 To ginNumberofVertAngles
            gsnVertAngles(intCount) = dbVertArray(intCount)
        Next intCount
        For intCount = 1 To ginNumberofHorAngles
            gsnHorAngles(intCount) = dbLatArray(intCount)
        Next intCount


        'set candela based name to first for file left to right bottom to top
        count = 1
        ' Reads the flat samples in the order they were written, vertical fastest, into
        ' gdbCandela(h, v), rounding each with gfnRoundOverloadD to intNumDec places.
        For intCount = 1 To ginNumberofHorAngles
            For intCount2 = 1 To ginNumberofVertAngles
                gdbCandela(intCount, intCount2) = gfnRoundOverloadD(dbCandela(count), intNumDec)
                count += 1
            Next intCount2
        Next intCount

    End Sub

End Module
