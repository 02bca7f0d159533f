' Builds measurement point grids and point strings with a meter orientation and tilt for each
' point, and computes lighting quantities from a loaded photometric table: candela in a direction,
' zonal flux and coefficient of utilization, room cavity ratios and effective reflectances, glare
' rating and road surface luminance. gsbTemplateGrid turns a direction choice into three corners
' and hands them to gsbCalcGrid, which fills the arrays. The photometric routines share the global
' angle and candela arrays and the luminaire position gdbLumX, gdbLumY, gdbLumZ. The road routine
' reads a reflection table that gsbRValue loads into module fields and then interpolates.
' gsbCalcRCR's RCR and adjusted reflectances match the inputs of gsbCalcCU and gfnCalcCUShort.
Partial Module Module1

    Private d As Single
    Private f As Short

    ''' <summary>
    ''' Picks three corners of a rectangle from Direction and passes them to gsbCalcGrid. GridOrient
    ''' is read here to turn the vertical templates, then overwritten by gsbCalcGrid with the plan
    ''' orientation of the grid's first side.
    ''' </summary>
    Public Sub gsbTemplateGrid(ByRef Direction As Short, ByRef Distance As Single, ByRef Extents As Short, ByRef NoPtsTb As Integer, ByRef NoPtsLr As Integer, ByRef PtX(,) As Double, ByRef PtY(,) As Double, ByRef PtZ(,) As Double, ByRef MtrOrient(,) As Single, ByRef MtrTilt(,) As Single, ByRef GridOrient As Single, ByRef GridTilt As Single, ByRef GridSpcLr As Single, ByRef GridSpcTb As Single, ByRef GridStatic As Boolean, ByRef GridWidth As Double, ByRef GridHeight As Double, ByRef GridZ As Double, ByRef GridOffsetX As Double, ByVal GridOffsetY As Double)

        Dim X1, Y1, Z1, X2, Y2, Z2, X3, Y3, Z3 As Double
        Dim Orient As Short
        Dim CX, CY, CZ, CosOrient, SinOrient, CosPerp, SinPerp, PtU, PtV As Double
        ' Spacing is a fifth of Distance both ways, so a template side of 2 × Distance × Extents
        ' holds 10 × Extents spacings: Distance 10 and Extents 2 give spacing 2, a 40-long side
        ' and 21 points per side.
        GridSpcLr = Distance / 5
        GridSpcTb = GridSpcLr

        'define the plane
        Orient = 1
        ' The meter type passed on is the literal 1 with a centre of 0, 0, 0, so every template
        ' grid aims its meters by that type's rule in gsbCalcGrid.
        CX = 0 'center x
        CY = 0 'center y
        CZ = 0 'center z
        ' These are plan unit vectors along GridOrient (u) and at +90 degrees from it (v); cases 2
        ' to 5 place corners at u × PtU + v × PtV, so those grids turn with GridOrient.
        CosOrient = System.Math.Cos(GridOrient * agiRadians)
        SinOrient = System.Math.Sin(GridOrient * agiRadians)
        CosPerp = System.Math.Cos((GridOrient + 90) * agiRadians)
        SinPerp = System.Math.Sin((GridOrient + 90) * agiRadians)
        ' A Direction outside 0 to 5 leaves every corner at 0, so gsbCalcGrid sees zero-length
        ' sides and returns one point at the origin.
        Select Case Direction
            Case 0
                If GridStatic = True Then
                    'fixed grid
                    X1 = GridOffsetX
                    ' A fixed grid is level at GridZ, running GridWidth along +X from the offset
                    ' corner and then GridHeight along +Y.
                    Y1 = GridOffsetY
                    Z1 = GridZ
                    X2 = GridOffsetX + GridWidth
                    Y2 = GridOffsetY
                    Z2 = GridZ
                    X3 = GridOffsetX + GridWidth
                    Y3 = GridOffsetY + GridHeight
                    Z3 = GridZ
                Else
                    'radial grid
                    X1 = -(Distance * Extents)
                    ' A radial grid is a level square of side 2 × Distance × Extents at Z =
                    ' -Distance; Distance 10 and Extents 2 give corners (-20,-20,-10),
                    ' (20,-20,-10) and (20,20,-10).
                    Y1 = -(Distance * Extents)
                    Z1 = -Distance
                    X2 = (Distance * Extents)
                    Y2 = -(Distance * Extents)
                    Z2 = -Distance
                    X3 = (Distance * Extents)
                    Y3 = Distance * Extents
                    Z3 = -Distance
                End If


                'up
            Case 1
                ' The up grid is the same square at Z = +Distance, but its second side runs toward
                ' -Y, so gsbCalcGrid gets orientation 0 and a horizontal part of -1 with no rise,
                ' and Atan2(0, -1) makes GridTilt 180.
                X1 = -(Distance * Extents)
                Y1 = Distance * Extents
                Z1 = Distance

                X2 = Distance * Extents
                Y2 = Distance * Extents
                Z2 = Distance

                X3 = Distance * Extents
                Y3 = -(Distance * Extents)
                Z3 = Distance
                'north
            Case 2
                ' Cases 2 to 5 are vertical walls: corners 1 and 2 differ only in plan, and
                ' corners 2 and 3 share a plan position and rise from -(Distance × Extents) to
                ' +(Distance × Extents), so the second side is straight up and GridTilt comes out
                ' 90. North sits at PtV = +Distance with PtU running from minus to plus.
                PtU = -(Distance * Extents)
                PtV = Distance

                X1 = PtU * CosOrient + PtV * CosPerp
                Y1 = PtU * SinOrient + PtV * SinPerp
                Z1 = -(Distance * Extents)

                PtU = (Distance * Extents)
                PtV = Distance

                X2 = PtU * CosOrient + PtV * CosPerp
                Y2 = PtU * SinOrient + PtV * SinPerp
                Z2 = -(Distance * Extents)

                PtU = (Distance * Extents)
                PtV = Distance

                X3 = PtU * CosOrient + PtV * CosPerp
                Y3 = PtU * SinOrient + PtV * SinPerp
                Z3 = Distance * Extents
                'south
            Case 3
                ' South mirrors north at PtV = -Distance with PtU running the other way, so its
                ' first side points opposite to north's.
                PtU = (Distance * Extents)
                PtV = -Distance

                X1 = PtU * CosOrient + PtV * CosPerp
                Y1 = PtU * SinOrient + PtV * SinPerp
                Z1 = -(Distance * Extents)

                PtU = -(Distance * Extents)
                PtV = -Distance

                X2 = PtU * CosOrient + PtV * CosPerp
                Y2 = PtU * SinOrient + PtV * SinPerp
                Z2 = -(Distance * Extents)

                PtU = -(Distance * Extents)
                PtV = -Distance

                X3 = PtU * CosOrient + PtV * CosPerp
                Y3 = PtU * SinOrient + PtV * SinPerp
                Z3 = Distance * Extents
                'east
            Case 4
                ' East stands at PtU = +Distance with PtV running from plus to minus; west below
                ' stands at PtU = -Distance with PtV running from minus to plus.
                PtU = Distance
                PtV = Distance * Extents

                X1 = PtU * CosOrient + PtV * CosPerp
                Y1 = PtU * SinOrient + PtV * SinPerp
                Z1 = -(Distance * Extents)

                PtU = Distance
                PtV = -(Distance * Extents)

                X2 = PtU * CosOrient + PtV * CosPerp
                Y2 = PtU * SinOrient + PtV * SinPerp
                Z2 = -(Distance * Extents)

                PtU = Distance
                PtV = -(Distance * Extents)

                X3 = PtU * CosOrient + PtV * CosPerp
                Y3 = PtU * SinOrient + PtV * SinPerp
                Z3 = Distance * Extents
                'west
            Case 5
                PtU = -Distance
                PtV = -(Distance * Extents)

                X1 = PtU * CosOrient + PtV * CosPerp
                Y1 = PtU * SinOrient + PtV * SinPerp
                Z1 = -(Distance * Extents)

                PtU = -Distance
                PtV = Distance * Extents

                X2 = PtU * CosOrient + PtV * CosPerp
                Y2 = PtU * SinOrient + PtV * SinPerp
                Z2 = -(Distance * Extents)

                PtU = -Distance
                PtV = Distance * Extents

                X3 = PtU * CosOrient + PtV * CosPerp
                Y3 = PtU * SinOrient + PtV * SinPerp
                Z3 = Distance * Extents
        End Select

        ' gsbCalcGrid sizes and fills the point and meter arrays and writes GridOrient, GridTilt,
        ' NoPtsTb and NoPtsLr back to the caller.
        gsbCalcGrid(GridSpcLr, GridSpcTb, Orient, CX, CY, CZ, X1, Y1, Z1, X2, Y2, Z2, X3, Y3, Z3, NoPtsTb, NoPtsLr, PtX, PtY, PtZ, MtrOrient, MtrTilt, GridOrient, GridTilt)

    End Sub

    ''' <summary>
    ''' Builds a grid of points indexed (row, column) from 1. Corner 1 to corner 2 is the
    ''' left-right side at PtSpcLr, corner 2 to corner 3 the top-bottom side at PtSpcTb, and point
    ''' (1,1) is corner 1. GridOrient is the plan orientation of the first side and GridTilt the
    ''' angle of the second side up from level, as CONTOUR places a grid.
    ''' </summary>
    Public Sub gsbCalcGrid(ByRef PtSpcLr As Single, ByRef PtSpcTb As Single, ByRef MtrType As Short, ByRef MtrVal1 As Double, ByRef MtrVal2 As Double, ByRef MtrVal3 As Double, ByRef GridX1 As Double, ByRef GridY1 As Double, ByRef GridZ1 As Double, ByRef GridX2 As Double, ByRef GridY2 As Double, ByRef GridZ2 As Double, ByRef GridX3 As Double, ByRef GridY3 As Double, ByRef GridZ3 As Double, ByRef NoPtsTb As Integer, ByRef NoPtsLr As Integer, ByRef PtX(,) As Double, ByRef PtY(,) As Double, ByRef PtZ(,) As Double, ByRef MtrOrient(,) As Single, ByRef MtrTilt(,) As Single, ByRef GridOrient As Single, ByRef GridTilt As Single)

        Dim UX, UY, UZ, VX, VY, VZ, LenLr, LenTb, NX, NY, NZ As Double
        Dim NormOrient, NormTilt, Rad, NormLen As Single
        Dim Row, Col As Integer

        'unit vectors along both sides
        UX = GridX2 - GridX1 : UY = GridY2 - GridY1 : UZ = GridZ2 - GridZ1
        VX = GridX3 - GridX2 : VY = GridY3 - GridY2 : VZ = GridZ3 - GridZ2
        ' Lengths are taken before normalising because they set the point counts below.
        LenLr = System.Math.Sqrt(UX * UX + UY * UY + UZ * UZ)
        LenTb = System.Math.Sqrt(VX * VX + VY * VY + VZ * VZ)
        ' A zero-length side stays a zero vector rather than being divided by zero, and its point
        ' count then comes out as 1.
        If LenLr > 0 Then UX = UX / LenLr : UY = UY / LenLr : UZ = UZ / LenLr
        If LenTb > 0 Then VX = VX / LenTb : VY = VY / LenTb : VZ = VZ / LenTb

        ' Points that fit along each side; the small adder keeps a whole number of spacings whole.
        NoPtsLr = Int(LenLr / PtSpcLr + 0.001) + 1
        ' Both spacings must be above zero. Points step from corner 1, so a length that is not a
        ' whole number of spacings stops short of the far corner: length 40 at spacing 3 gives
        ' Int(13.334) + 1 = 14 points, the last at 39.
        NoPtsTb = Int(LenTb / PtSpcTb + 0.001) + 1

        ' The plan angle of the first side is moved from -180..180 into 0..360: U = (0, -1, 0)
        ' gives -90, stored as 270.
        GridOrient = System.Math.Atan2(UY, UX) * agiDegrees
        If GridOrient < 0 Then GridOrient = GridOrient + 360
        ' Tilt compares the rise of V with its horizontal part along GridOrient + 90: a level
        ' second side at +90 in plan gives 0, one straight up gives 90, and one at -90 in plan
        ' gives 180.
        GridTilt = System.Math.Atan2(VZ, VX * System.Math.Cos((GridOrient + 90) * agiRadians) + VY * System.Math.Sin((GridOrient + 90) * agiRadians)) * agiDegrees

        'the meter that faces the side u x v points to receives light travelling along -(u x v)
        NX = -(UY * VZ - UZ * VY)
        NY = -(UZ * VX - UX * VZ)
        NZ = -(UX * VY - UY * VX)
        ' Only the direction of N matters here; the radial template, with U = (1,0,0) and V =
        ' (0,1,0), has U × V = (0,0,1) and so N = (0,0,-1). The first and third outputs become the
        ' angles every point gets under the normal meter type.
        Call gsbCalcOrientTilt(0, 0, 0, NX, NY, NZ, NormOrient, Rad, NormTilt, NormLen)

        ' ReDim without Preserve discards and zeroes the arrays; rows run along the second side,
        ' columns along the first, and index 0 in each dimension is unused.
        ReDim PtX(NoPtsTb, NoPtsLr), PtY(NoPtsTb, NoPtsLr), PtZ(NoPtsTb, NoPtsLr)
        ReDim MtrOrient(NoPtsTb, NoPtsLr), MtrTilt(NoPtsTb, NoPtsLr)
        For Row = 1 To NoPtsTb
            For Col = 1 To NoPtsLr
                ' Point (Row, Col) is corner 1 plus Col - 1 spacings along U and Row - 1 spacings
                ' along V, so only corner 1, the two directions and the counts fix the positions.
                PtX(Row, Col) = GridX1 + (Col - 1) * PtSpcLr * UX + (Row - 1) * PtSpcTb * VX
                PtY(Row, Col) = GridY1 + (Col - 1) * PtSpcLr * UY + (Row - 1) * PtSpcTb * VY
                PtZ(Row, Col) = GridZ1 + (Col - 1) * PtSpcLr * UZ + (Row - 1) * PtSpcTb * VZ
                ' For the fixed type MtrVal1 and MtrVal2 are the angles themselves; for the
                ' variable type MtrVal1 to MtrVal3 are the position the meter faces through
                ' gsbTVangles. A type matching no case leaves the zeroes from ReDim.
                Select Case MtrType
                    Case agiMeterNormal
                        MtrOrient(Row, Col) = NormOrient
                        MtrTilt(Row, Col) = NormTilt
                    Case agiMeterFixed
                        MtrOrient(Row, Col) = MtrVal1
                        MtrTilt(Row, Col) = MtrVal2
                    Case agiMeterVariable
                        Call gsbTVangles(MtrVal1, MtrVal2, MtrVal3, PtX(Row, Col), PtY(Row, Col), PtZ(Row, Col), MtrOrient(Row, Col), MtrTilt(Row, Col))
                    ' Both vertical types stand the meter upright, one facing along the first side
                    ' and one against it: GridOrient 30 gives -150 and 30; -150 is not moved into
                    ' 0..360.
                    Case agiMeterVerticalAlong
                        MtrOrient(Row, Col) = GridOrient - 180
                        MtrTilt(Row, Col) = 90
                    Case agiMeterVerticalOpposite
                        MtrOrient(Row, Col) = GridOrient
                        MtrTilt(Row, Col) = 90
                End Select
            Next Col
        Next Row

    End Sub

    ''' <summary>
    ''' Orientation and tilt of the vector from the camera to the point, as gsbCalcOrientTilt gives
    ''' them. A meter at the point with these angles faces the camera.
    ''' </summary>
    Public Sub gsbTVangles(ByRef CamX As Double, ByRef CamY As Double, ByRef CamZ As Double, ByRef PtX As Double, ByRef PtY As Double, ByRef PtZ As Double, ByRef MtrOrient As Single, ByRef MtrTilt As Single)
        Dim Rad, VecLen As Single
        ' Only the first and third outputs of gsbCalcOrientTilt are passed back; the second and
        ' fourth are dropped.
        Call gsbCalcOrientTilt(CamX, CamY, CamZ, PtX, PtY, PtZ, MtrOrient, Rad, MtrTilt, VecLen)
    End Sub

    ''' <summary>
    ''' Lays points at an even spacing along separate segments, measuring spacing along the whole
    ''' path so it carries across segment ends, and gives each point a meter orientation and tilt.
    ''' </summary>
    Public Sub gsbCalcPtsOnLine(ByRef LineX() As Double, ByRef LineY() As Double, ByRef LineZ() As Double, ByRef PtSpc As Single, ByRef MtrType As Short, ByRef MtrVal1 As Double, ByRef MtrVal2 As Double, ByRef MtrVal3 As Double, ByRef NoPts As Integer, ByRef PtX() As Double, ByRef PtY() As Double, ByRef PtZ() As Double, ByRef MtrOrient() As Single, ByRef MtrTilt() As Single)

        'calculate points on a line given separation, material orientation and tilt
        Dim X, Y, Z As Double
        Dim OrigX, OrigY, OrigZ, ZX, ZY, ZZ, IncX, IncY, IncZ As Double
        Dim CIdx, NxtIdx, Cnt1, Cnt2, PtCnt As Integer
        Dim OrigOrient, OrigTilt, OrigSpcLen As Single
        Dim RemLen As Single
        Dim SegOrient, SegTilt, SegVert As Single


        ' Types 0 and 2 set one pair of angles kept for every point; types 3, 4 and 5 set them per
        ' point in the loop. Any other type keeps the locals' default of 0.
        Select Case MtrType
            Case 0
                OrigOrient = 0
                OrigTilt = 0
            Case 2
                OrigOrient = MtrVal1
                OrigTilt = MtrVal2
        End Select

        RemLen = 0
        ' The line arrays hold segment end points in pairs from index 1, (1,2), (3,4) and so on,
        ' so their upper bound must be even; consecutive pairs are not joined to each other.
        CIdx = UBound(LineX)
        For Cnt1 = 1 To CIdx Step 2
            OrigX = LineX(Cnt1)
            OrigY = LineY(Cnt1)
            OrigZ = LineZ(Cnt1)
            ZX = LineX(Cnt1 + 1)
            ZY = LineY(Cnt1 + 1)
            ZZ = LineZ(Cnt1 + 1)

            'calculate the length and orientation of the segment
            Call gsbCalcOrientTilt(OrigX, OrigY, OrigZ, ZX, ZY, ZZ, SegOrient, SegTilt, SegVert, OrigSpcLen, False)
            ' A zero-length segment adds no points and leaves RemLen as it was.
            If OrigSpcLen > 0 Then
                X = ZX - OrigX
                Y = ZY - OrigY
                Z = ZZ - OrigZ
                'calculate the increments to add to original point
                IncX = X / OrigSpcLen
                IncY = Y / OrigSpcLen
                IncZ = Z / OrigSpcLen
                ' RemLen is how far past this segment's start the next point falls, left from the
                ' previous segment.
                If RemLen <> 0 Then
                    'move the original point along by the remaining length
                    OrigX = OrigX + (IncX * RemLen)
                    OrigY = OrigY + (IncY * RemLen)
                    OrigZ = OrigZ + (IncZ * RemLen)
                End If

                OrigSpcLen = OrigSpcLen - RemLen
                ' One point per whole spacing plus the shifted start; Int rounds toward minus
                ' infinity, so a negative remaining length gives 0 or fewer points and the loop is
                ' skipped.
                NxtIdx = Int(OrigSpcLen / PtSpc) + 1
                For Cnt2 = 1 To NxtIdx
                    PtCnt = PtCnt + 1
                    ' Every point grows all five arrays by one with ReDim Preserve, keeping
                    ' earlier points; index 0 stays unused and NoPts ends as the last index.
                    ReDim Preserve PtX(PtCnt)
                    ReDim Preserve PtY(PtCnt)
                    ReDim Preserve PtZ(PtCnt)
                    ReDim Preserve MtrOrient(PtCnt)
                    ReDim Preserve MtrTilt(PtCnt)
                    PtX(PtCnt) = OrigX + (IncX * PtSpc * (Cnt2 - 1))
                    PtY(PtCnt) = OrigY + (IncY * PtSpc * (Cnt2 - 1))
                    PtZ(PtCnt) = OrigZ + (IncZ * PtSpc * (Cnt2 - 1))
                    Select Case MtrType
                        Case 3
                            ' Type 3 aims each meter at MtrVal1, MtrVal2, MtrVal3; types 4 and 5
                            ' stand it upright facing against or along the segment's plan
                            ' orientation.
                            Call gsbTVangles(MtrVal1, MtrVal2, MtrVal3, PtX(PtCnt), PtY(PtCnt), PtZ(PtCnt), OrigOrient, OrigTilt)
                        Case 4
                            OrigOrient = SegOrient - 180
                            OrigTilt = 90
                        Case 5
                            OrigOrient = SegOrient
                            OrigTilt = 90
                    End Select

                    MtrOrient(PtCnt) = OrigOrient
                    MtrTilt(PtCnt) = OrigTilt

                Next Cnt2
                ' With PtSpc 3, a 10-long segment and RemLen 0 get points at 0, 3, 6 and 9, and
                ' RemLen becomes 3 - (10 - 9) = 2. A following 1-long segment gives OrigSpcLen -1
                ' and NxtIdx Int(-0.33) + 1 = 0, so no points, and RemLen = 3 - (-1 + 3) = 1
                ' carries on.
                RemLen = PtSpc - (OrigSpcLen - ((NxtIdx - 1) * PtSpc))
            Else
                RemLen = RemLen + OrigSpcLen
            End If
        Next Cnt1

        NoPts = PtCnt

    End Sub

    ''' <summary>
    ''' Rates 27 + 24 × log10(10 × LuminanceLum / LuminanceEnviro), clamped to 10..90.
    ''' </summary>
    Public Function gfnCalcGlareRating(ByRef LuminanceLum As Single, ByRef LuminanceEnviro As Single) As Single

        Dim Ratio As Double
        Dim TGR As Single

        ' A surround luminance of 0 or below, and a ratio of 0 or below, both end at the floor
        ' value 10.
        If LuminanceEnviro > 0 Then
            Ratio = 10 * LuminanceLum / LuminanceEnviro
            If Ratio > 0 Then
                ' Log(Ratio) / Log(10) is the base-10 log: 100 against 10 gives Ratio 100 and 27 +
                ' 24 × 2 = 75, and equal luminances give Ratio 10 and 51.
                TGR = 27 + 24 * (System.Math.Log(Ratio) / System.Math.Log(10))
            Else
                TGR = 0
            End If
            If TGR < 10 Then TGR = 10
            If TGR > 90 Then TGR = 90
        Else
            TGR = 10
        End If

        gfnCalcGlareRating = CType(TGR, Single)
    End Function

    ''' <summary>
    ''' This is the arccosine in degrees, built from Atan; 0.5 gives -30 + 90 = 60. Inputs of 1 and
    ''' above give 0, and -1 and below give 180, so rounding just past ±1 gives no NaN.
    ''' </summary>
    Public Function gfnACos(ByRef Val1 As Double) As Double

        If Val1 >= 1 Then Exit Function
        If Val1 <= -1 Then Return 180

        ' For -1 < Val1 < 1 the root is positive and Atan stays in -90..90 degrees, so adding 90
        ' keeps the result in 0..180.
        gfnACos = System.Math.Atan(-Val1 / System.Math.Sqrt(-Val1 * Val1 + 1)) * agiDegrees + 90

    End Function

    Public Function gfnCalcLuminanceEnviro(ByRef AvgIll As Single, ByRef Reflect As Single) As Double

        ' Surround luminance is (AvgIll × Reflect / agiPI × 0.035) raised to 0.9: AvgIll 1000 and
        ' Reflect 0.2 give about 2.23 before the power and 2.06 after. Zero illuminance gives 0,
        ' which gfnCalcGlareRating turns into its floor of 10.
        gfnCalcLuminanceEnviro = System.Math.Pow((AvgIll * Reflect / agiPI) * 0.035, 0.9)

    End Function

    Public Function gfnCalcLuminanceLum(ByRef ObsX As Double, ByRef ObsY As Double, ByRef ObsZ As Double, ByRef PtX As Double, ByRef PtY As Double, ByRef PtZ As Double) As Double

        ' The angle at the observer between the sightline to the point and the sightline to the
        ' luminaire; outside 1.5..60 degrees the result is 0.
        Dim Angle As Double = gfnAngleBetween(ObsX, ObsY, ObsZ, PtX, PtY, PtZ, gdbLumX, gdbLumY, gdbLumZ)

        If Angle <= 1.5 Or Angle >= 60 Then
            gfnCalcLuminanceLum = 0
            Exit Function
        End If

        'get the vertical and horizontal angles to the point from the eye
        Dim VertAngle, HorAngle, DistFinal As Single
        ' The point is passed as the first position and the observer second, so the angles are
        ' those of the vector from the point to the observer; gfnCalcPtxPt is then evaluated at
        ' the observer with them.
        Call gsbTVangles(PtX, PtY, PtZ, ObsX, ObsY, ObsZ, HorAngle, VertAngle)
        DistFinal = gfnCalcPtxPt(ObsX, ObsY, ObsZ, HorAngle, VertAngle, 0, False, False)
        ' The value falls with the square of the angle: at 10 degrees it is divided by 100, at 30
        ' degrees by 900.
        gfnCalcLuminanceLum = DistFinal / (Angle * Angle)
    End Function

    ''' <summary>
    ''' From the loaded photometry it sums flux per vertical band, splits it up and down and into
    ''' nine 10-degree downward zones, then computes CU for the given RCR and reflectances and, for
    ''' mostly downward flux, spacing criteria in X and Y.
    ''' </summary>
    Public Sub gsbCalcCU(ByRef CeilingReflect As Single, ByRef WallReflect As Single, ByRef FloorReflect As Single, ByRef RCR As Single, ByRef CU As Single, ByRef SpcCriteriaX As Single, ByRef SpcCriteriaY As Single, ByRef PercentDown As Single, ByRef PercentUp As Single, ByRef LumensZone1 As Single, ByRef LumensZone2 As Single, ByRef LumensZone3 As Single, ByRef LumensZone4 As Single, ByRef LumensZone5 As Single, ByRef LumensZone6 As Single, ByRef LumensZone7 As Single, ByRef LumensZone8 As Single, ByRef LumensZone9 As Single)

        Dim AvgLuminance, RhoSum, RhoCc, RhoCf, RhoFc, SumCandela, LuminaireK, SquareF, SolidAngle As Double
        Dim ObsX, ObsY, ObsZ, PtX, PtY, PtZ, TotalCount As Double
        Dim T1, T2, T3, T4, T5, DirectDown, ZoneFactor, SumZones As Double
        Dim ConZonIdx As Short
        Dim ZoneIdx, Idx2, Idx1 As Integer
        Dim TotalLumens, PtOffset As Single
        Dim LumenZones(9) As Single
        Dim TotalDown, TotalZone, TotalUp, DfRatio, Dist2, Dist1, SurroundAngles As Single
        Dim ConstVals(9), ConstRCRVals(9) As Single
        ' Each zone has a pair used as Exp(-ConstVals × RCR ^ ConstRCRVals). Zone 1's constant is
        ' 0, so its factor is always 1; at RCR 2 zone 9 gives Exp(-2.1 × 2^0.8), about 0.026; at
        ' RCR 0 every factor is 1.
        ConstVals(1) = 0
        ConstRCRVals(1) = 0
        ConstVals(2) = 0.041
        ConstRCRVals(2) = 0.98
        ConstVals(3) = 0.07
        ConstRCRVals(3) = 1.05
        ConstVals(4) = 0.1
        ConstRCRVals(4) = 1.12
        ConstVals(5) = 0.136
        ConstRCRVals(5) = 1.16
        ConstVals(6) = 0.19
        ConstRCRVals(6) = 1.25
        ConstVals(7) = 0.315
        ConstRCRVals(7) = 1.25
        ConstVals(8) = 0.64
        ConstRCRVals(8) = 1.25
        ConstVals(9) = 2.1
        ConstRCRVals(9) = 0.8

        'calc the total number of lumens in the photometric file
        Dim NoVertAngles As Integer = ginNumberofVertAngles - 1
        For Idx1 = 1 To NoVertAngles
            ' The band between two adjacent vertical angles covers 2 × agiPI × |cos a2 - cos a1|;
            ' 0 to 10 degrees gives about 0.095.
            SolidAngle = Math.Abs((2 * agiPI * ((System.Math.Cos(gsnVertAngles(Idx1 + 1) * agiRadians)) - (System.Math.Cos(gsnVertAngles(Idx1) * agiRadians)))))
            SumCandela = 0
            TotalCount = 0
            For Idx2 = 1 To ginNumberofHorAngles
                ' Candela is averaged over the band's two edges in each horizontal plane. Unless
                ' the horizontal set ends at 360, interior planes count twice: planes 0, 45 and 90
                ' get weights 1, 2 and 1, and the sum is divided by 4.
                If gsnHorAngles(ginNumberofHorAngles) = 360 Or Idx2 = 1 Or Idx2 = ginNumberofHorAngles Then
                    TotalCount = TotalCount + 1
                    SumCandela = SumCandela + ((gdbCandela(Idx2, Idx1) + gdbCandela(Idx2, Idx1 + 1)) / 2)
                Else
                    TotalCount = TotalCount + 2
                    SumCandela = SumCandela + (((2 * gdbCandela(Idx2, Idx1)) + (2 * gdbCandela(Idx2, Idx1 + 1))) / 2)
                End If
            Next Idx2
            AvgLuminance = SumCandela / TotalCount
            ' A band goes by its upper angle: ending at or below 90 it is downward and joins the
            ' zone that angle reaches, so 15 to 25 lands in zone 3; ending above 90 it counts as
            ' upward.
            If gsnVertAngles(Idx1 + 1) <= 90 Then
                SurroundAngles = SolidAngle * AvgLuminance
                TotalDown = TotalDown + SurroundAngles
                Select Case gsnVertAngles(Idx1 + 1)
                    Case Is <= 10
                        ConZonIdx = 1
                    Case Is <= 20
                        ConZonIdx = 2
                    Case Is <= 30
                        ConZonIdx = 3
                    Case Is <= 40
                        ConZonIdx = 4
                    Case Is <= 50
                        ConZonIdx = 5
                    Case Is <= 60
                        ConZonIdx = 6
                    Case Is <= 70
                        ConZonIdx = 7
                    Case Is <= 80
                        ConZonIdx = 8
                    Case Is <= 90
                        ConZonIdx = 9
                    Case Else
                        ConZonIdx = 0
                End Select
                LumenZones(ConZonIdx) = LumenZones(ConZonIdx) + SurroundAngles
            Else
                SurroundAngles = SolidAngle * AvgLuminance
                TotalUp = TotalUp + SurroundAngles
            End If
        Next Idx1
        TotalZone = TotalUp + TotalDown
        TotalLumens = gsnTotalLumens
        ' PercentUp and PercentDown are fractions of gsnTotalLumens, not of the summed flux, so
        ' they need not add to 1; DfRatio below uses the summed flux.
        PercentUp = TotalUp / TotalLumens
        PercentDown = TotalDown / TotalLumens

        DfRatio = TotalDown / TotalZone
        SumZones = 0
        'calc the direct ratio for each zone
        For ZoneIdx = 1 To 9
            ZoneFactor = System.Math.Exp(-(ConstVals(ZoneIdx) * System.Math.Pow(RCR, ConstRCRVals(ZoneIdx))))
            SumZones = SumZones + (ZoneFactor * LumenZones(ZoneIdx))
        Next ZoneIdx
        'calc the actual ratio and multiply it out
        LuminaireK = 0
        ' LuminaireK is the zone-factor-weighted share of downward flux: all flux in zone 1 gives
        ' 1 at any RCR, and no downward flux gives 0.
        If TotalDown > 0 Then LuminaireK = (1 / TotalDown) * SumZones
        LumensZone1 = LumenZones(1)
        LumensZone2 = LumenZones(2)
        LumensZone3 = LumenZones(3)
        LumensZone4 = LumenZones(4)
        LumensZone5 = LumenZones(5)
        LumensZone6 = LumenZones(6)
        LumensZone7 = LumenZones(7)
        LumensZone8 = LumenZones(8)
        LumensZone9 = LumenZones(9)

        'CALCULATE COEFFICIENT OF UTILIZATION
        SquareF = 0.026 + 0.503 * System.Math.Exp(-(0.27 * RCR)) + 0.47 * System.Math.Exp(-(0.119 * RCR))
        ' At RCR 0 the walls drop out: PercentDown 0.8, PercentUp 0.2, ceiling 0.8 and floor 0.2
        ' give (0.8 + 0.16) / (1 - 0.16), about 1.14.
        If RCR = 0 Then
            CU = (PercentDown + (CeilingReflect * PercentUp)) / (1 - (CeilingReflect * FloorReflect))
        Else
            ' This branch is the formula of gfnCalcCUShort with LuminaireK in the place of
            ' DirectRatio; FloorReflect must be below 1 and RhoSum nonzero for its divisions.
            T4 = (1 - WallReflect) * (1 - (SquareF * SquareF)) * RCR
            T5 = ((2.5 * WallReflect) * (1 - (SquareF * SquareF))) + (RCR * SquareF * (1 - WallReflect))
            RhoCc = T4 / T5
            T4 = (1 - CeilingReflect) * (1 + SquareF)
            T5 = 1 + (CeilingReflect * SquareF)
            RhoCf = T4 / T5
            T4 = (1 - FloorReflect) * (1 + SquareF)
            T5 = 1 + (FloorReflect * SquareF)
            RhoFc = T4 / T5
            RhoSum = RhoCc + RhoCf + RhoFc
            'get our CU
            T4 = ((2.5 * WallReflect) * RhoCc * RhoFc * (1 - LuminaireK) * PercentDown)
            T5 = (RCR * (1 - WallReflect) * (1 - FloorReflect) * RhoSum)
            T1 = (CeilingReflect * RhoCf * RhoFc * PercentUp)
            T2 = ((1 - CeilingReflect) * (1 - FloorReflect) * RhoSum)
            T3 = 1 - ((FloorReflect * RhoFc * (RhoCc + RhoCf)) / ((1 - FloorReflect) * RhoSum))
            DirectDown = LuminaireK * PercentDown / (1 - FloorReflect)
            CU = (T4 / T5) + (T1 / T2) + (T3 * DirectDown)
        End If

        ' Spacing criteria are sought only when at least 60 percent of the summed flux goes down;
        ' CU and the zone outputs are already set, so the early exit below keeps them.
        If DfRatio >= 0.6 Then
            PtOffset = 0
            Call gsbInitPTxPt(0, 0, PtOffset)
            ObsX = 0
            ObsY = 0
            ObsZ = 1
            Call gsbLuminaireLocation(ObsX, ObsY, ObsZ, 0, 0, 0, 0, 1)
            PtX = 0
            PtY = 0
            PtZ = 0
            Dist1 = gfnCalcPtxPt(PtX, PtY, PtZ, 0, 0, 0, False, False)
            ' With nothing straight below there is no half value to look for.
            If Dist1 <= 0 Then
                SpcCriteriaX = 0
                SpcCriteriaY = 0
                Exit Sub
            End If
            PtX = 0.01 : ObsY = 0 : ObsZ = 1

            ' PtX steps by 0.01 until the value is at most half of Dist1, and the criterion is
            ' twice that distance: halving at 0.65 gives 1.3.
            Do
                Dist2 = gfnCalcPtxPt(PtX, PtY, PtZ, 0, 0, 0, False, False)
                If (Dist2 * 2) <= Dist1 Then
                    Exit Do
                End If
                PtX = PtX + 0.01
            Loop
            SpcCriteriaX = PtX * 2

            ' The Y search starts again with PtX at 0 and steps PtY the same way.
            PtX = 0 : ObsY = 0.01 : ObsZ = 1

            Do
                Dist2 = gfnCalcPtxPt(PtX, PtY, PtZ, 0, 0, 0, False, False)
                If (Dist2 * 2) <= Dist1 Then
                    Exit Do
                End If
                PtY = PtY + 0.01
            Loop
            SpcCriteriaY = PtY * 2
        Else
            SpcCriteriaX = 0
            SpcCriteriaY = 0
        End If

    End Sub

    ''' <summary>
    ''' Computes the room cavity ratio and replaces CeilingReflect and FloorReflect in place with
    ''' the effective reflectances of the ceiling and floor cavities; area returns the room's floor
    ''' area.
    ''' </summary>
    Public Sub gsbCalcRCR(ByRef RoomX As Single, ByRef RoomY As Single, ByRef CavityHt As Single, ByRef CeilingCavity As Single, ByRef FloorCavity As Single, ByRef CeilingReflect As Single, ByRef WallReflect As Single, ByRef FloorReflect As Single, ByRef RCR As Single, ByRef area As Single)

        Dim CCR, FCR, CCAvgr, FCAvgr As Double
        Dim CCTA, FCTA, NewR, Denom As Double
        Dim SpArea, SurArea As Single
        Dim CavReflect As Single

        ' Cavity ratio is 5 × height × (length + width) / (length × width): a 20 by 10 room with
        ' cavity height 8 gives 5 × 8 × 30 / 200 = 6. Both room sides must be above zero.
        RCR = ((5 * CavityHt) * (RoomX + RoomY)) / (RoomX * RoomY)

        'calculate the ccr and fcr
        CCR = ((5 * CeilingCavity) * (RoomX + RoomY)) / (RoomX * RoomY)
        FCR = ((5 * FloorCavity) * (RoomX + RoomY)) / (RoomX * RoomY)
        ' Ceiling and floor cavities use the same SquareF curve as gsbCalcCU, on their own cavity
        ' ratios.
        CCTA = 0.026 + 0.503 * System.Math.Exp(-(0.27 * CCR)) + 0.47 * System.Math.Exp(-(0.119 * CCR))
        FCTA = 0.026 + 0.503 * System.Math.Exp(-(0.27 * FCR)) + 0.47 * System.Math.Exp(-(0.119 * FCR))
        'get the area
        area = RoomX * RoomY

        'ceiling
        SurArea = (CeilingCavity * RoomX * 2) + (CeilingCavity * RoomY * 2)
        ' SpArea is floor area over cavity wall area: a 20 by 10 room with a ceiling cavity 2 deep
        ' gives 200 / 120, about 1.67. A cavity of depth 0 has no wall area and keeps its
        ' reflectance.
        If SurArea > 0 Then
            SpArea = area / SurArea
            CavReflect = CeilingReflect
            CCAvgr = CCTA
            NewR = (CavReflect * WallReflect * CCAvgr) * ((2 * SpArea * (1 - CCAvgr)) - CCAvgr) + (CavReflect * (CCAvgr * CCAvgr)) + (WallReflect * SpArea * ((1 - CCAvgr) * (1 - CCAvgr)))
            Denom = 1 - (CavReflect * WallReflect * SpArea * ((1 - CCAvgr) * (1 - CCAvgr))) - (WallReflect * (1 - (2 * SpArea * (1 - CCAvgr))))
            NewR = NewR / Denom
            ' The result is written back through ByRef, replacing the caller's ceiling
            ' reflectance.
            CeilingReflect = CType(NewR, Single)
        End If
        'floor
        SurArea = (FloorCavity * RoomX * 2) + (FloorCavity * RoomY * 2)
        If SurArea > 0 Then
            SpArea = area / SurArea
            CavReflect = FloorReflect
            FCAvgr = FCTA
            ' The floor block uses the same formula with its own cavity ratio and does not read
            ' CeilingReflect, so the two blocks can run in either order.
            NewR = (CavReflect * WallReflect * FCAvgr) * ((2 * SpArea * (1 - FCAvgr)) - FCAvgr) + (CavReflect * (FCAvgr * FCAvgr)) + (WallReflect * SpArea * ((1 - FCAvgr) * (1 - FCAvgr)))
            Denom = 1 - (CavReflect * WallReflect * SpArea * ((1 - FCAvgr) * (1 - FCAvgr))) - (WallReflect * (1 - (2 * SpArea * (1 - FCAvgr))))
            NewR = NewR / Denom
            FloorReflect = CType(NewR, Single)
        End If
    End Sub

    ''' <summary>
    ''' Road luminance at a point seen from an observer: reflection table value times CandelaValue
    ''' over 10000 × mounting height squared, then scaled for the unit settings.
    ''' </summary>
    Public Function gfnCalcRoadLuminance(ByRef PtX As Double, ByRef PtY As Double, ByRef PtZ As Double, ByRef ObsX As Double, ByRef ObsY As Double, ByRef ObsZ As Double, ByRef CandelaValue As Double) As Single

        'normal to road 
        Dim MountHt, PtHt, RValue As Double
        Dim NumDegrees, NDist, CDegrees, VDist, ReturnVal As Single
        Dim Orient, Tilt, VertAngle, Dist2 As Single
        Call gsbCalcOrientTilt(gdbLumX, gdbLumY, gdbLumZ, PtX, PtY, PtZ, Orient, Tilt, VertAngle, Dist2, False)
        ' The luminaire-to-point orientation is kept in NumDegrees before the next call overwrites
        ' Orient, and the third output's tangent becomes tan gamma.
        NumDegrees = Orient
        '1) Get the angle of the normal vector to the point and get a dif from aiming angle
        'based on that angle, determine the horizontal and vertical presentation
        VDist = System.Math.Tan(VertAngle * agiRadians)
        Call gsbCalcOrientTilt(PtX, PtY, PtZ, ObsX, ObsY, ObsZ, Orient, Tilt, VertAngle, Dist2, False)
        ' Beta is the plan angle between luminaire-to-point and point-to-observer, folded into
        ' 0..180: 350 - 10 = 340 becomes 360 - 340 = 20.
        CDegrees = NumDegrees - Orient
        If CDegrees > 180 Then CDegrees = 360 - CDegrees
        If CDegrees < -180 Then CDegrees = 360 + CDegrees
        NDist = System.Math.Abs(CDegrees)
        ' NDist and VDist go to gsbRValue in its beta and tan gamma slots.
        Call gsbRValue(1, NDist, VDist, RValue, "", 0)
        Select Case ginDisplayUnits
            Case 0, 1
                ' For display units 0 and 1 both heights are divided by 3.28 before their
                ' difference is taken; other settings use them as given.
                MountHt = gdbLumZ / 3.28
                PtHt = PtZ / 3.28
            Case Else
                MountHt = gdbLumZ
                PtHt = PtZ
        End Select

        MountHt = MountHt - PtHt

        ' A point at or above the luminaire height gives 0.
        If MountHt <= 0 Then
            gfnCalcRoadLuminance = 0
        Else
            ' The table holds r × 10000, hence the 10000: a table value of 500, 1000 cd and height
            ' 10 give 500 × 1000 / (10000 × 100) = 0.5.
            ReturnVal = (RValue * CandelaValue) / (10000 * (MountHt * MountHt))
            ' When display and numeric settings differ the result is divided or multiplied by
            ' 10.76; a ginNumericUnits other than 0 or 1 matches no case and returns 0.
            Select Case ginDisplayUnits
                Case 0, 1
                    Select Case ginNumericUnits
                        Case 0
                            gfnCalcRoadLuminance = CType(ReturnVal, Single)
                        Case 1
                            gfnCalcRoadLuminance = CType(ReturnVal / 10.76, Single)
                    End Select
                Case Else
                    Select Case ginNumericUnits
                        Case 0
                            gfnCalcRoadLuminance = CType(ReturnVal * 10.76, Single)
                        Case 1
                            gfnCalcRoadLuminance = CType(ReturnVal, Single)
                    End Select
            End Select
        End If

    End Function

    'r-table loaded by gsbRValue: r x 10000 indexed (tan gamma, beta)
    Public ginRTableNumBeta As Short
    ''' <summary>
    ''' 0 means no usable table; gsbRValue sets it only after a full read, and lookups return 0
    ''' while it is 0.
    ''' </summary>
    Public ginRTableNumTanG As Short
    ''' <summary>
    ''' Breakpoints start at index 1 with index 0 unused; lookups walk them as ascending.
    ''' </summary>
    Public gsnRTableBeta() As Single
    Public gsnRTableTanG() As Single
    ''' <summary>
    ''' Indexed (tan gamma index, beta index), matching the order the file is read in.
    ''' </summary>
    Public gdbRTable(,) As Double

    ''' <summary>
    ''' status agiRTableLoad reads the .rtb file RTypeFilename: a description line, Q0 and the
    ''' allowed Q range, the beta count and angles, the tan gamma count and values, then r x 10000
    ''' one tan gamma row at a time. A QValAct above 0, clamped to the allowed range, scales r by
    ''' QValAct / Q0. status agiRTableValue returns r x 10000 interpolated in beta and tan gamma, 0
    ''' outside the table's tan gamma range or with no table. status comes back 0 when it worked.
    ''' </summary>
    Public Sub gsbRValue(ByRef status As Short, ByRef BetaAngle As Single, ByRef TanGammaAngle As Single, ByRef RValue As Double, Optional ByRef RTypeFilename As String = "", Optional ByRef QValAct As Single = 0)
        Dim FileNum, B, T As Short
        Dim Q0, QMin, QMax, Beta As Single
        Dim R1, R2 As Double

        If status = agiRTableLoad Then
            ' Clearing the count first means a load that fails part way leaves lookups returning 0
            ' rather than reading a half-filled table.
            ginRTableNumTanG = 0
            FileNum = FreeFile()
            ' Finally closes the file on success and on failure; status 1 reports a failed read.
            Try
                FileOpen(FileNum, RTypeFilename, OpenMode.Input)
                LineInput(FileNum)
                Input(FileNum, Q0)
                Input(FileNum, QMin)
                Input(FileNum, QMax)
                Input(FileNum, ginRTableNumBeta)
                ReDim gsnRTableBeta(ginRTableNumBeta)
                For B = 1 To ginRTableNumBeta
                    Input(FileNum, gsnRTableBeta(B))
                Next B
                ' T holds the tan gamma count only until it is reused as the loop index, so
                ' afterwards the count is UBound(gsnRTableTanG).
                Input(FileNum, T)
                ReDim gsnRTableTanG(T), gdbRTable(T, ginRTableNumBeta)
                For T = 1 To UBound(gsnRTableTanG)
                    Input(FileNum, gsnRTableTanG(T))
                Next T
                For T = 1 To UBound(gsnRTableTanG)
                    For B = 1 To ginRTableNumBeta
                        Input(FileNum, gdbRTable(T, B))
                        ' With Q0 0.1, range 0.08 to 0.12 and QValAct 0.05, the clamp gives 0.08
                        ' and every entry is scaled by 0.8; a QValAct of 0 keeps the file's
                        ' values.
                        If QValAct > 0 Then gdbRTable(T, B) = gdbRTable(T, B) * System.Math.Min(System.Math.Max(QValAct, QMin), QMax) / Q0
                    Next B
                Next T
                ginRTableNumTanG = UBound(gsnRTableTanG)
                status = 0
            Catch ex As Exception
                ginRTableNumTanG = 0
                status = 1
            Finally
                FileClose(FileNum)
            End Try
            Exit Sub
        End If

        RValue = 0
        status = 0
        If ginRTableNumTanG = 0 Then Exit Sub
        If TanGammaAngle < gsnRTableTanG(1) Or TanGammaAngle > gsnRTableTanG(ginRTableNumTanG) Then Exit Sub
        ' Beta is clamped into the table's range, while a tan gamma outside its range has already
        ' returned 0.
        Beta = System.Math.Min(System.Math.Max(BetaAngle, gsnRTableBeta(1)), gsnRTableBeta(ginRTableNumBeta))
        'lower neighbours in both directions, kept one short of the last entry
        T = 1
        ' T stops at NumTanG - 1 so T + 1 is a valid row: with breakpoints 0, 0.5, 1, 1.5, tan
        ' gamma 0.7 gives T = 2 and 1.5 gives T = 3, reaching the last row. Each direction needs
        ' at least two entries.
        Do While T < ginRTableNumTanG - 1 And gsnRTableTanG(T + 1) <= TanGammaAngle
            T += 1
        Loop
        B = 1
        Do While B < ginRTableNumBeta - 1 And gsnRTableBeta(B + 1) <= Beta
            B += 1
        Loop
        ' r is interpolated in beta on rows T and T + 1, then between those two results in tan
        ' gamma.
        gsbInterpolateOverloadDS(gdbRTable(T, B), gsnRTableBeta(B), gdbRTable(T, B + 1), gsnRTableBeta(B + 1), R1, Beta)
        gsbInterpolateOverloadDS(gdbRTable(T + 1, B), gsnRTableBeta(B), gdbRTable(T + 1, B + 1), gsnRTableBeta(B + 1), R2, Beta)
        gsbInterpolateOverloadDS(R1, gsnRTableTanG(T), R2, gsnRTableTanG(T + 1), RValue, TanGammaAngle)
    End Sub

    Public Function gfnAngleBetween(ByRef ObsX As Double, ByRef ObsY As Double, ByRef ObsZ As Double, ByRef PtX As Double, ByRef PtY As Double, ByRef PtZ As Double, ByRef LumX As Double, ByRef LumY As Double, ByRef LumZ As Double) As Double

        'calculate the angle at the observer-- LVec points to the room point, BVec to the luminaire
        Dim LVecX, LVecY, LVecZ, LVecD, BVecX, BVecY, BVecZ, BVecD As Double
        Dim BLVec As Double, DotProduct As Double

        ' The cosine comes from the dot product over both lengths: (1,0,0) against (0,1,0) gives 0
        ' and so 90 degrees. An observer at the point or at the luminaire gives 0, which
        ' gfnCalcLuminanceLum falls under its 1.5 degree cut-off.
        LVecX = PtX - ObsX
        LVecY = PtY - ObsY
        LVecZ = PtZ - ObsZ
        BVecX = LumX - ObsX
        BVecY = LumY - ObsY
        BVecZ = LumZ - ObsZ
        DotProduct = (LVecX * BVecX) + (LVecY * BVecY) + (LVecZ * BVecZ)
        LVecD = System.Math.Sqrt(LVecX * LVecX + LVecY * LVecY + LVecZ * LVecZ)
        BVecD = System.Math.Sqrt(BVecX * BVecX + BVecY * BVecY + BVecZ * BVecZ)
        If LVecD = 0 Or BVecD = 0 Then
            gfnAngleBetween = 0
        Else
            BLVec = DotProduct / (LVecD * BVecD)
            gfnAngleBetween = gfnACos(BLVec)

        End If


    End Function

    ''' <summary>
    ''' Folds the direction into the range the photometric table covers, then interpolates
    ''' gdbCandela(horizontal index, vertical index) in both angles. Both angles are ByRef, so the
    ''' caller's variables receive the folded values.
    ''' </summary>
    Public Function gfnCandelaValue(ByRef VertAngle As Single, ByRef HorAngle As Single) As Double

        'based on direction, determine if the horizontal or vertical angles should be flipped.
        Dim HSign, VSign As Single
        Dim Lum1 As Double
        Select Case ginPhotoType
            Case 1
                ' For type 1 the symmetry comes from the last horizontal angle: ending at 90 folds
                ' every quadrant onto 0..90 (120 to 60, 200 to 20, 300 to 60); ending at 180
                ' mirrors 180..360 (250 to 110); ending at 270 maps 0..90 to 180 - H and 270..360
                ' to 540 - H (30 to 150, 300 to 240).
                HSign = gsnHorAngles(ginNumberofHorAngles)
                Select Case HSign
                    Case 90
                        If HorAngle > 90 And HorAngle <= 180 Then
                            HorAngle = 180 - HorAngle
                        ElseIf HorAngle > 180 And HorAngle < 270 Then
                            HorAngle = HorAngle - 180
                        ElseIf HorAngle >= 270 And HorAngle <= 360 Then
                            HorAngle = 360 - HorAngle
                        End If
                    Case 180
                        If HorAngle > 180 And HorAngle <= 360 Then
                            HorAngle = 360 - HorAngle
                        End If
                    Case 270
                        If HorAngle >= 0 And HorAngle < 90 Then
                            HorAngle = 180 - HorAngle
                        ElseIf HorAngle > 270 And HorAngle <= 360 Then
                            HorAngle = 270 - (HorAngle - 270)
                        End If
                End Select
                ' A table starting at vertical 90 gives 0 below it; one ending at 90 gives 0
                ' between 90 and 270 and mirrors 270..360 onto 0..90.
                If VertAngle < 90 And gsnVertAngles(1) = 90 Then
                    gfnCandelaValue = 0
                    Exit Function
                End If
                VSign = gsnVertAngles(ginNumberofVertAngles)
                Select Case VSign
                    Case 90
                        If VertAngle > 90 And VertAngle < 270 Then
                            gfnCandelaValue = 0
                            Exit Function
                        ElseIf VertAngle >= 270 And VertAngle <= 360 Then
                            VertAngle = 360 - VertAngle
                        End If
                    Case 180
                        If VertAngle > 180 And VertAngle <= 360 Then
                            VertAngle = 360 - VertAngle
                        End If
                End Select
            Case 2
                'if the vertical plane of the point is outside of +-90 degrees, the light
                'source is posterior and can't therefore be illuminated by such a source
                If VertAngle > 90 Or VertAngle < -90 Then
                    gfnCandelaValue = 0
                    Exit Function
                Else
                    'based on type 2 calculations, adjust the vertical and horizontal so we can
                    'use them in type A/B calculations
                    If VertAngle = 90 Then
                        ' Tan of 90 is undefined, so at V = 90 the four axis directions are set
                        ' directly and other horizontal angles take V as +90 or -90 by side before
                        ' H is converted.
                        If HorAngle = 0 Then
                            VertAngle = 90
                            HorAngle = 0
                        ElseIf HorAngle = 90 Then
                            VertAngle = 0
                            HorAngle = -90
                        ElseIf HorAngle = 180 Then
                            VertAngle = -90
                            HorAngle = 0
                        ElseIf HorAngle = 270 Then
                            VertAngle = 0
                            HorAngle = 90
                        Else
                            If HorAngle > 90 And HorAngle < 270 Then
                                VertAngle = -90
                            Else
                                VertAngle = 90
                            End If
                            HorAngle = CType(System.Math.Atan(-System.Math.Tan(HorAngle * agiRadians) * System.Math.Sin(VertAngle * agiRadians)) * agiDegrees, Single)
                        End If
                    Else
                        ' V becomes Atan(cos H × tan V), then H becomes Atan(-tan H × sin V) using
                        ' the new V; both land in -90..90.
                        VertAngle = CType(System.Math.Atan(System.Math.Cos(HorAngle * agiRadians) * System.Math.Tan(VertAngle * agiRadians)) * agiDegrees, Single)
                        HorAngle = CType(System.Math.Atan(-System.Math.Tan(HorAngle * agiRadians) * System.Math.Sin(VertAngle * agiRadians)) * agiDegrees, Single)
                    End If
                End If
                'reset our zero
                If HorAngle < 0 And gsnHorAngles(1) = 0 Then HorAngle = CType(System.Math.Abs(HorAngle), Single)
                ' When a table starts at 0, negative results are mirrored to positive, reading the
                ' table as symmetric about 0.
                If VertAngle < 0 And gsnVertAngles(1) = 0 Then VertAngle = CType(System.Math.Abs(VertAngle), Single)
        End Select

        'get the arrays we need
        Dim VertIdxStart, VertIdxEnd, HorIdxStart, HorIdxEnd, Idx1 As Short
        Dim IntLum, IntLum2 As Double
        ' Both bounds start at the last index, so an angle at or past the last breakpoint reads
        ' the last entry.
        VertIdxStart = ginNumberofVertAngles
        VertIdxEnd = ginNumberofVertAngles
        For Idx1 = 1 To ginNumberofVertAngles
            ' The first breakpoint above the angle is the upper bound and the one before it the
            ' lower; within 0.1 of the lower one both bounds are the lower. With 0, 5, 10: 7 gives
            ' 5..10, and 5.05 gives 5 alone.
            If gsnVertAngles(Idx1) > VertAngle Then
                ' For type 1 a table starting at 0 with the angle below it returns the first entry
                ' directly.
                If ginPhotoType = 1 And gsnVertAngles(Idx1) = 0 And Idx1 = 1 Then
                    gfnCandelaValue = gdbCandela(1, 1)
                    Exit Function
                ElseIf Idx1 = 1 Then
                    VertIdxStart = 1
                    VertIdxEnd = 1
                Else
                    VertIdxStart = Idx1 - 1
                    If System.Math.Abs(gsnVertAngles(Idx1 - 1) - VertAngle) > 0.1 Then
                        VertIdxEnd = Idx1
                    Else
                        VertIdxEnd = Idx1 - 1
                    End If
                End If
                Exit For
            End If
        Next Idx1

        HorIdxStart = ginNumberofHorAngles
        HorIdxEnd = ginNumberofHorAngles
        For Idx1 = 1 To ginNumberofHorAngles
            If gsnHorAngles(Idx1) > HorAngle Then
                If Idx1 = 1 Then
                    HorIdxStart = 1
                    HorIdxEnd = 1
                Else
                    HorIdxStart = Idx1 - 1
                    If System.Math.Abs(gsnHorAngles(Idx1 - 1) - HorAngle) > 0.1 Then
                        HorIdxEnd = Idx1
                    Else
                        HorIdxEnd = Idx1 - 1
                    End If
                End If
                Exit For
            End If
        Next Idx1
        'first interpolate between our vertical values in each horizontal plane
        Call gsbInterpolateOverloadDS(gdbCandela(HorIdxStart, VertIdxStart), gsnVertAngles(VertIdxStart), gdbCandela(HorIdxStart, VertIdxEnd), gsnVertAngles(VertIdxEnd), IntLum, VertAngle)
        Call gsbInterpolateOverloadDS(gdbCandela(HorIdxEnd, VertIdxStart), gsnVertAngles(VertIdxStart), gdbCandela(HorIdxEnd, VertIdxEnd), gsnVertAngles(VertIdxEnd), IntLum2, VertAngle)
        'next we interpolate between the just calculated horizontal interpolations
        Call gsbInterpolateOverloadDS(IntLum, gsnHorAngles(HorIdxStart), IntLum2, gsnHorAngles(HorIdxEnd), Lum1, HorAngle)
        gfnCandelaValue = Lum1
    End Function

    ''' <summary>
    ''' Same CU formula as gsbCalcCU, taking the zone-weighted direct ratio as DirectRatio instead
    ''' of computing it from the photometry.
    ''' </summary>
    Public Function gfnCalcCUShort(ByRef RCR As Single, ByRef CeilingReflect As Single, ByRef WallReflect As Single, ByRef FloorReflect As Single, ByRef DirectRatio As Double, ByRef PercentUp As Single, ByRef PercentDown As Single) As Single

        Dim SquareF, RhoCc, RhoCf, RhoFc, RhoSum, T1, T2, T3, T4, T5, T6 As Double

        SquareF = 0.026 + 0.503 * System.Math.Exp(-(0.27 * RCR)) + 0.47 * System.Math.Exp(-(0.119 * RCR))
        ' CeilingReflect × FloorReflect must stay below 1 here, and FloorReflect below 1 in the
        ' other branch, for the divisions to hold.
        If RCR = 0 Then
            gfnCalcCUShort = (PercentDown + (CeilingReflect * PercentUp)) / (1 - (CeilingReflect * FloorReflect))
        Else
            T1 = (1 - WallReflect) * (1 - (SquareF * SquareF)) * RCR
            T2 = ((2.5 * WallReflect) * (1 - (SquareF * SquareF))) + (RCR * SquareF * (1 - WallReflect))
            RhoCc = T1 / T2
            T1 = (1 - CeilingReflect) * (1 + SquareF)
            T2 = 1 + (CeilingReflect * SquareF)
            RhoCf = T1 / T2
            T1 = (1 - FloorReflect) * (1 + SquareF)
            T2 = 1 + (FloorReflect * SquareF)
            RhoFc = T1 / T2
            RhoSum = RhoCc + RhoCf + RhoFc

            'get our CU pieces
            T1 = ((2.5 * WallReflect) * RhoCc * RhoFc * (1 - DirectRatio) * PercentDown)
            T2 = (RCR * (1 - WallReflect) * (1 - FloorReflect) * RhoSum)
            T3 = (CeilingReflect * RhoCf * RhoFc * PercentUp)
            T4 = ((1 - CeilingReflect) * (1 - FloorReflect) * RhoSum)
            T5 = 1 - ((FloorReflect * RhoFc * (RhoCc + RhoCf)) / ((1 - FloorReflect) * RhoSum))
            'adjust our percent down
            T6 = DirectRatio * PercentDown / (1 - FloorReflect)
            ' CU sums three terms: T1 / T2 from the PercentDown not covered by DirectRatio, T3 /
            ' T4 from PercentUp, and T6 = DirectRatio × PercentDown / (1 - FloorReflect) scaled by
            ' T5.
            gfnCalcCUShort = (T1 / T2) + (T3 / T4) + (T5 * T6)
        End If

    End Function

End Module
