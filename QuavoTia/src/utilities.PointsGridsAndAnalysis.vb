' Supplies geometry, color and lighting-analysis helpers for the utilities class. Most public
' members forward their ByRef arguments to module routines (gsb… and gfn…), so anything written
' there flows back to the caller; a handful do their own arithmetic. That arithmetic interpolates
' a tilt correction from a 1-based angle/factor table, hit-tests a segment against a selection box
' or buffered pick point, turns packed or weighted colors into component fractions and
' reflectance, and projects an aim point from position, orient and tilt. It also reduces a 1-based
' grid of values to averages, ratios, a coefficient of variation and the steepest neighbour
' gradient, treating any value at or below -99 as an empty point. Results return through ByRef
' parameters or return values, and the code here keeps no fields of its own between calls.
Option Strict Off
Option Explicit On

Partial Public Class utilities
    Implements IDisposable

    ''' <summary>
    ''' Returns an interpolated factor for a luminaire tilt from the parallel 1-based tables
    ''' TiltAngles and TiltFactors, whose first NumberTiltFactors entries must be in ascending angle
    ''' order for the bracket search below to work.
    ''' </summary>
    Public Function TiltCorrectionFactor(ByRef NumberTiltFactors As Short, ByRef TiltAngles() As Single, ByRef TiltFactors() As Single, ByRef Tilt As Single, ByRef Roll As Single, ByRef Spin As Single) As Single
        Dim CorrectedTiltAngle As Single
        Dim LowerPtr As Short
        Dim i As Short, UpperPtr As Short
        Dim CorrectionFactor As Single

        CorrectedTiltAngle = Tilt
        'correct tilt angle

        If CorrectedTiltAngle < 0 Then
            CorrectedTiltAngle = CorrectedTiltAngle + 360 'if angle is negative, add 360 degrees
        End If
        ' Angles past 180 are mirrored about 180, so an input of -30 becomes 330 and then 30, and
        ' 200 becomes 160, keeping the angle within 0 to 180.
        If CorrectedTiltAngle > 180 Then
            CorrectedTiltAngle = 180 - (CorrectedTiltAngle - 180) 'luminaire always tilts toward low side d/t pivot
        End If
        ' When the table stops at 90, angles above it are mirrored about 90 as well, so 160
        ' becomes 20; tables reaching past 90 keep the angle as is.
        If TiltAngles(NumberTiltFactors) = 90 And CorrectedTiltAngle > 90 Then CorrectedTiltAngle = 90 - (CorrectedTiltAngle - 90)

        'start search from Name input in ascending order
        LowerPtr = NumberTiltFactors : UpperPtr = NumberTiltFactors
        ' Both pointers start on the last entry, so an angle above every table angle returns the
        ' last factor. The loop stops at the first exact match (both pointers on it) or the first
        ' larger angle (bracket i-1, i); with angles 0, 30, 60, 90 and a corrected 45, it stops at
        ' i = 3 and brackets 30 and 60. An angle below TiltAngles(1) gives a lower pointer of 0.
        For i = 1 To NumberTiltFactors
            If TiltAngles(i) = CorrectedTiltAngle Then
                LowerPtr = i : UpperPtr = i : Exit For
            ElseIf TiltAngles(i) > CorrectedTiltAngle Then
                LowerPtr = i - 1 : UpperPtr = i : Exit For
            End If
        Next i

        ' interpolate TiltFactor between points
        gsbInterpolateOverloadSS(TiltFactors(LowerPtr), TiltAngles(LowerPtr), TiltFactors(UpperPtr), TiltAngles(UpperPtr), CorrectionFactor, CorrectedTiltAngle)

        ' CorrectionFactor is set only by the gsbInterpolateOverloadSS call, which receives the
        ' two bracketing factor/angle pairs and the corrected angle; with equal pointers both
        ' pairs are the same table entry.
        TiltCorrectionFactor = gfnRoundSysResOverloadS(CorrectionFactor)

    End Function
    ''' <summary>
    ''' Hit test for the segment (CheckX1, CheckY1)-(CheckX2, CheckY2): True if either endpoint lies
    ''' in the selection box, or if the pick point widened by Xbuffer and Ybuffer lies close enough
    ''' to the segment. The box tests assume SelectX1 &lt;= SelectX2 and SelectY1 &lt;= SelectY2;
    ''' with reversed corners no endpoint can pass.
    ''' </summary>
    Public Function InBox(ByRef CheckX1 As Double, ByRef CheckY1 As Double, ByRef CheckX2 As Double, ByRef CheckY2 As Double, _
                ByRef SelectX1 As Double, ByRef SelectY1 As Double, ByRef SelectX2 As Double, ByRef SelectY2 As Double, _
                ByRef XpickPt As Double, ByRef YpickPt As Double, ByRef Xbuffer As Double, ByRef Ybuffer As Double) As Boolean

        '   InBox = -1 if CheckPts are in the selection PickBox or line or pick point intersects within the XY buffer
        '   InBox = 0 if CheckPts are located outside the selection Pickbox (also if line is outside pickbox)
        '     AND NO Pick Point intersection is detected

        Dim CheckX2maxVal As Double, CheckY2maxVal As Double, CheckX2minVal As Double, CheckY2minVal As Double

        ' The slope is held as a Single, so it is rounded to single precision before the distance
        ' checks.
        Dim mConstant As Single
        Dim linedY As Double, linedX As Double

        InBox = False

        ' Endpoint tests are inclusive, so a point on the box edge counts as inside.
        If CheckX1 >= SelectX1 And CheckX1 <= SelectX2 And CheckY1 >= SelectY1 And CheckY1 <= SelectY2 Then
            'at least 1 point is within selection box
            InBox = True : Exit Function
        ElseIf CheckX2 >= SelectX1 And CheckX2 <= SelectX2 And CheckY2 >= SelectY1 And CheckY2 <= SelectY2 Then
            'at least 1 point is within selection box
            InBox = True : Exit Function
        Else
            ' Sorting each coordinate pair gives the segment's bounding box, which the buffered
            ' pick point must overlap before any closer test runs; a pick far from the segment
            ' falls through with False.
            If CheckX1 > CheckX2 Then
                CheckX2minVal = CheckX2 : CheckX2maxVal = CheckX1
            Else
                CheckX2minVal = CheckX1 : CheckX2maxVal = CheckX2
            End If
            If CheckY1 > CheckY2 Then
                CheckY2minVal = CheckY2 : CheckY2maxVal = CheckY1
            Else
                CheckY2minVal = CheckY1 : CheckY2maxVal = CheckY2
            End If

            'check if pick point is within X & Y buffer
            If XpickPt + Xbuffer >= CheckX2minVal And XpickPt - Xbuffer <= CheckX2maxVal And _
                YpickPt + Ybuffer >= CheckY2minVal And YpickPt - Ybuffer <= CheckY2maxVal Then
                '  set intersectiona pick point to line with X buffer at the same Y
                If System.Math.Abs(CheckY1 - CheckY2) <= Ybuffer Then
                    ' A segment whose height is within Ybuffer is treated as horizontal at
                    ' CheckY1; the bounding-box test has already limited X, so only the vertical
                    ' distance is checked.
                    If System.Math.Abs(YpickPt - CheckY1) <= Ybuffer Then
                        InBox = True : Exit Function
                    End If
                Else        '   set intersectiona pick point to line with Y buffer at the same X
                    ' Likewise, a segment whose width is within Xbuffer is treated as vertical at
                    ' CheckX1.
                    If System.Math.Abs(CheckX1 - CheckX2) <= Xbuffer Then
                        If System.Math.Abs(XpickPt - CheckX1) <= Xbuffer Then
                            InBox = True : Exit Function
                        End If
                    Else

                        '  equation of line Y = mX + b, where b is Y value at X=0
                        '  y - y1 = m(x - x1)  or y = m(x - x1) + y1 =  mx - mx1 +  y1
                        '  with m buffer X value, y = m(x - x1) + y1
                        '  equation of line through pick point perpendicular and y = -1/m(x) + b
                        '  y - y1 = -1/m(x - yx1) or y = -1/m(x) - -1/m(y1) +  y1
                        '  set y = m(x - x1) + y1 = -1/m(x) - -1/m(y1) +  y1

                        mConstant = (CheckY2 - CheckY1) / (CheckX2 - CheckX1)
                        ' Reaching here means the width exceeds Xbuffer and the height exceeds
                        ' Ybuffer, so with non-negative buffers the slope is finite and nonzero.
                        ' linedY is the pick point's rise above CheckY1 and linedX is the line's
                        ' rise at the pick X shifted right by Xbuffer; they must differ by less
                        ' than Ybuffer.
                        linedY = YpickPt - CheckY1
                        linedX = mConstant * (XpickPt + Xbuffer - CheckX1)
                        ' Example: segment (0,0)-(10,10) has slope 1; pick (5, 5.2) with both
                        ' buffers 0.5 gives linedY 5.2 and linedX 5.5, a gap of 0.3 < 0.5, so
                        ' True.
                        If Math.Abs(linedY - linedX) < Ybuffer Then
                            InBox = True : Exit Function
                        End If
                        ' Same vertical comparison with the pick X shifted left by Xbuffer.
                        linedX = mConstant * (XpickPt - Xbuffer - CheckX1)
                        If Math.Abs(linedY - linedX) < Ybuffer Then
                            InBox = True : Exit Function
                        End If

                        ' This pair swaps the axes: the run from CheckX1 to the pick X is compared
                        ' with the run the line needs to reach the pick Y shifted by plus or minus
                        ' Ybuffer, against Xbuffer, using <= rather than the strict < of the
                        ' vertical checks.
                        linedY = XpickPt - CheckX1
                        linedX = (1 / mConstant) * (YpickPt + Ybuffer - CheckY1)
                        If Math.Abs(linedY - linedX) <= Xbuffer Then
                            InBox = True : Exit Function
                        End If
                        linedX = (1 / mConstant) * (YpickPt - Ybuffer - CheckY1)
                        If Math.Abs(linedY - linedX) <= Xbuffer Then
                            InBox = True : Exit Function
                        End If
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Scales an RGB triple in place so that its luminance-weighted sum equals Transmittance; Red,
    ''' Green and Blue are overwritten, so the caller's inputs are lost.
    ''' </summary>
    Public Sub RGBTransComponents(ByRef Transmittance As Single, ByRef Red As Single, ByRef Green As Single, ByRef Blue As Single)
        'calcs the 8-bit RGB color components of glass color
        Dim CurLumens As Single, LumConst As Single

        ' The weights 0.2125, 0.7154 and 0.0721 sum to 1, so equal components give a weighted sum
        ' equal to each component.
        CurLumens = 0.2125 * Red + 0.7154 * Green + 0.0721 * Blue

        If CurLumens > 0 Then
            ' Example: components 200, 200, 200 give CurLumens 200; Transmittance 0.5 gives
            ' LumConst 0.0025, and each component becomes 0.5.
            LumConst = Transmittance / CurLumens
        Else
            ' A black input (weighted sum zero or below) has no usable scale, so all three outputs
            ' become 0.
            LumConst = 0.0#
        End If

        Red = gfnRoundSysResOverloadS(Red * LumConst)
        Green = gfnRoundSysResOverloadS(Green * LumConst)
        Blue = gfnRoundSysResOverloadS(Blue * LumConst)

    End Sub
    ''' <summary>
    ''' Splits a packed color integer into three 0-to-1 fractions.
    ''' </summary>
    Public Sub RGBComponents(ByRef CurColor As Integer, ByRef Red As Single, ByRef Green As Single, ByRef Blue As Single)
        'calcs the 8-bit RGB color components
        Dim RedVal As Integer, GreenVal As Integer, BlueVal As Integer

        ' The integer is read in the VB layout red + green×256 + blue×65536. RedVal here takes the
        ' high group, which is blue in that layout, and BlueVal ends up holding the low byte,
        ' which is red; that is why the outputs below are crossed.
        RedVal = Int(CurColor / 65536)
        BlueVal = (CurColor - RedVal * 65536)
        GreenVal = Int(BlueVal / 256)
        ' Example: 255, pure red in that layout, gives RedVal 0, GreenVal 0 and BlueVal 255, so
        ' the Red output is 1 and Green and Blue are 0.
        BlueVal = Int(BlueVal - GreenVal * 256)

        Red = gfnRoundSysResOverloadS(BlueVal / 255.0#)
        Green = gfnRoundSysResOverloadS(GreenVal / 255.0#)
        Blue = gfnRoundSysResOverloadS(RedVal / 255.0#)
    End Sub

    ''' <summary>
    ''' Computes where a luminaire, meter or camera aims. Orient feeds cos into X and sin into Y, so
    ''' 0 points along +X. ldbAimZ is an input height that may be replaced, and the aim X and Y are
    ''' written back.
    ''' </summary>
    Public Sub CalcAimPt(ByRef ldbLumX As Double, ByRef ldbLumY As Double, ByRef ldbLumZ As Double, ByRef lsnOrient As Single, ByRef lsnTilt As Single, ByRef ldbAimX As Double, ByRef ldbAimY As Double, ByRef ldbAimZ As Double, Optional ByRef VectorLength As Single = 0)
        'lsnOrient = orient of Luminaire, mtr or Camera
        'lsnTilt = +Tilt of Luminaire, mtr or Camera
        'ldbLum_X, ldbLum_Y & ldbLum_Z = XYZ of Luminaire, mtr or Camera
        'ldbAim_X & ldbAim_Y & ldbAim_Z = aim XYZ of Luminaire, mtr or Camera

        Dim lsnVectorLength As Single, lsnRadians As Single

        ' A tilt strictly between -90 and 90 aims downward, and an aim height at or above the
        ' luminaire is replaced by 0. The horizontal reach is the drop times tan(tilt). For
        ' example, LumZ 10, AimZ 0 and tilt 30 give 10 × 0.577 = 5.77 along the orient. A negative
        ' tilt reaches the opposite way.
        If lsnTilt < 90 And lsnTilt > -90 Then
            'calculate aimpts on grid with Z greater than tilt/roll
            If ldbAimZ >= ldbLumZ Then ldbAimZ = 0
            ' lsnVectorLength is Single, so the horizontal reach is rounded to single precision
            ' before it is added to the Double coordinates.
            lsnVectorLength = (ldbLumZ - ldbAimZ) * Math.Tan(lsnTilt * agiRadians)
            lsnRadians = lsnOrient * agiRadians
            ldbAimX = gfnRoundSysResOverloadD(ldbLumX + Math.Cos(lsnRadians) * lsnVectorLength)
            ldbAimY = gfnRoundSysResOverloadD(ldbLumY + Math.Sin(lsnRadians) * lsnVectorLength)

        ElseIf (lsnTilt > 90 And lsnTilt < 270) Or (lsnTilt < -90 And lsnTilt > -270) Then
            'calculate aimpts on grid with Z less than tilt/roll
            If ldbAimZ <= ldbLumZ Then ldbAimZ = ldbLumZ * 2
            ' Tilts between 90 and 270 (or -90 and -270) aim upward. An aim height at or below the
            ' luminaire becomes twice its height, so the drop is negative; tan is negative there
            ' too, so the reach still points along the orient. Example: LumZ 10 gives AimZ 20, and
            ' tilt 150 gives -10 × -0.577 = 5.77.
            lsnVectorLength = (ldbLumZ - ldbAimZ) * Math.Tan(lsnTilt * agiRadians)
            lsnRadians = lsnOrient * agiRadians
            ldbAimX = gfnRoundSysResOverloadD(ldbLumX + Math.Cos(lsnRadians) * lsnVectorLength)
            ldbAimY = gfnRoundSysResOverloadD(ldbLumY + Math.Sin(lsnRadians) * lsnVectorLength)

        Else
            'make aim pt same Z & length as mtr template
            'Tilt is either 90 or 270 or -90 or -270
            lsnRadians = lsnOrient * agiRadians
            ' Tilts exactly ±90, and any tilt whose magnitude is 270 or more, reach here. The aim
            ' stays at the luminaire height and VectorLength sets the reach; its default of 0 puts
            ' the aim directly on the luminaire's X and Y.
            ldbAimZ = ldbLumZ
            ldbAimX = gfnRoundSysResOverloadD(ldbLumX + Math.Cos(lsnRadians) * VectorLength)
            ldbAimY = gfnRoundSysResOverloadD(ldbLumY + Math.Sin(lsnRadians) * VectorLength)

        End If

    End Sub

    ''' <summary>
    ''' The point coordinates are ByVal, so gsbCalcOrientTilt cannot alter the caller's points; only
    ''' the orient, tilt and length outputs and NoRounding are shared by reference.
    ''' </summary>
    Public Sub CalcOrientTilt(ByVal ldbX1 As Double, ByVal ldbY1 As Double, ByVal ldbZ1 As Double, ByVal ldbX2 As Double, ByVal ldbY2 As Double, ByVal ldbZ2 As Double, _
                            ByRef lsnVectorOrientDeg As Single, ByRef lsnVectorOrientRad As Single, _
                            ByRef lsnVectorTilt As Single, ByRef lsnVectorLength As Single, Optional ByRef NoRounding As Boolean = False)
        'input: X1, Y1, Z1 & X2, Y2, Z2
        'output: absolute Orient & Tilt & vector length

        gsbCalcOrientTilt(ldbX1, ldbY1, ldbZ1, ldbX2, ldbY2, ldbZ2, lsnVectorOrientDeg, lsnVectorOrientRad, lsnVectorTilt, lsnVectorLength, NoRounding)
    End Sub
    ''' <summary>
    ''' Derives a 0-to-1 reflectance from a packed color, weighting the 0-to-255 components returned
    ''' by gsbRGBValues the same way as RGBTransComponents.
    ''' </summary>
    Public Sub Reflectance(ByRef CurColor As Integer, ByRef Reflectance As Single)
        Dim Red As Integer, Green As Integer, Blue As Integer
        Dim CurMaxReflect As Single, CurLumens As Single
        gsbRGBValues(CurColor, Red, Green, Blue)

        CurMaxReflect = mfnMaxReflectance(Red, Green, Blue)
        CurLumens = (0.2125 * Red + 0.7154 * Green + 0.0721 * Blue)

        ' Rounds half up to two decimals: a weighted sum of 127.6 gives 50.04 + 0.5, truncated to
        ' 50, so 0.50. If that exceeds the cap from mfnMaxReflectance, the next line truncates
        ' instead, so a value rounded up to 0.51 drops to 0.50 when the cap is below 0.51.
        Reflectance = Int(CurLumens / 255 * 100 + 0.5) / 100
        'round up - must round up to avoid error in data entry screens
        If Reflectance > CurMaxReflect Then Reflectance = Int(CurLumens / 255 * 100) / 100

    End Sub
    ''' <summary>
    ''' Every argument stays ByRef, so any value gsbCalcGlareMark writes reaches the caller.
    ''' </summary>
    Public Sub CalcGlareMark(ByRef FlashArea As Single, ByRef ColorConst As Single, ByRef LumAvg As Single, ByRef NoPerKm As Short, ByRef SpecificLumIndex As Single, ByRef GlareMark As Single)
        gsbCalcGlareMark(FlashArea, ColorConst, LumAvg, NoPerKm, SpecificLumIndex, GlareMark)
    End Sub

    ''' <summary>
    ''' The routine's result is narrowed to Single if it is a wider type, since Option Strict is
    ''' Off.
    ''' </summary>
    Public Function CalcRoadLuminance(ByRef PtX As Double, ByRef PtY As Double, ByRef PtZ As Double, ByRef ObsX As Double, ByRef ObsY As Double, ByRef ObsZ As Double, ByRef CandelaValue As Double) As Single

        CalcRoadLuminance = gfnCalcRoadLuminance(PtX, PtY, PtZ, ObsX, ObsY, ObsZ, CandelaValue)

    End Function
    Public Function CalcLuminanceEnviro(ByRef AvgIll As Single, ByRef Reflect As Single) As Double
        'calculates luminance of background from average luminance of surrounding area
        CalcLuminanceEnviro = gfnCalcLuminanceEnviro(AvgIll, Reflect)
    End Function
    Public Function CalcRoadVeilLum(ByRef PtX As Double, ByRef PtY As Double, ByRef PtZ As Double, ByRef ObsX As Double, ByRef ObsY As Double, ByRef ObsZ As Double, ByRef Ev As Single, ByRef GridOrient As Single, ByRef KFactor As Single, ByRef CutoffAngle As Single, ByRef CIE30 As Boolean, ByRef AngleCheck As Boolean) As Single
        CalcRoadVeilLum = gfnCalcRoadVeilLum(PtX, PtY, PtZ, ObsX, ObsY, ObsZ, Ev, GridOrient, KFactor, CutoffAngle, CIE30, AngleCheck)
    End Function

    Public Sub PhotometricData(ByRef NumberLamps As Short, ByRef LumensPerLamp As Single, ByRef PhotoType As Short, ByRef NumberofVertAngles As Short, ByRef NumberofHorAngles As Short, ByRef VertAngles() As Single, ByRef HorAngles() As Single, ByRef Candela(,) As Double, ByRef LuminaireFactor As Single, ByRef TotalLumens As Single, ByRef LumUnitsType As Short, ByRef LumLength As Single, ByRef LumWidth As Single, ByRef LumHeight As Single, ByRef BallastFactor As Single, ByRef Watts As Single, ByRef LumMaxCd As Double, ByRef LumMaxCdVertAngle As Single, ByRef LumMaxCdhorAngle As Single, Optional ByRef ConvertBC As Boolean = False, Optional ByRef ConvertCB As Boolean = False)
        'requires a VB array starting with subscript 1 or greater
        'allows use of zero to fill in array if necessary - extra store and uses only 1st 361 columns

        gsbPhotometricData(NumberLamps, LumensPerLamp, PhotoType, NumberofVertAngles, NumberofHorAngles, VertAngles, HorAngles, Candela, LuminaireFactor, TotalLumens, LumUnitsType, LumLength, LumWidth, LumHeight, BallastFactor, Watts, LumMaxCd, LumMaxCdVertAngle, LumMaxCdhorAngle, ConvertBC, ConvertCB)
    End Sub
    Public Sub LuminaireLocation(ByRef LumX As Double, ByRef LumY As Double, ByRef LumZ As Double, ByRef Orient As Single, ByRef Tilt As Single, ByRef Roll As Single, ByRef Spin As Single, ByRef TiltFactor As Single)
        'allows calcing luminaire pt location even with photo web updates

        gsbLuminaireLocation(LumX, LumY, LumZ, Orient, Tilt, Roll, Spin, TiltFactor)

    End Sub
    ''' <summary>
    ''' The optional CandelaValue, CdValSet and NoRounding default to 0, False and False and are
    ''' forwarded by reference like the rest.
    ''' </summary>
    Public Function CalcPtxPt(ByRef PtX As Double, ByRef PtY As Double, ByRef PtZ As Double, ByRef MtrOrient As Single, ByRef MtrTilt As Single, Optional ByRef CandelaValue As Double = 0, Optional ByRef CdValSet As Boolean = False, Optional ByRef NoRounding As Boolean = False) As Single
        CalcPtxPt = gfnCalcPtxPt(PtX, PtY, PtZ, MtrOrient, MtrTilt, CandelaValue, CdValSet, NoRounding)
    End Function
    Public Sub InitPTxPT(ByRef DisplayUnits As Short, ByRef NumericUnits As Short, ByRef LimitVal As Single)
        gsbInitPTxPt(DisplayUnits, NumericUnits, LimitVal)
    End Sub
    ''' <summary>
    ''' The 2-D point and meter arrays are passed ByRef, so gsbCalcGrid may resize or replace them,
    ''' and the caller sees the arrays it leaves behind.
    ''' </summary>
    Public Sub CalcGrid(ByRef PtSpcLr As Single, ByRef PtSpcTb As Single, ByRef MtrType As Short, ByRef MtrVal1 As Double, ByRef MtrVal2 As Double, ByRef MtrVal3 As Double, ByRef GridX1 As Double, ByRef GridY1 As Double, ByRef GridZ1 As Double, ByRef GridX2 As Double, ByRef GridY2 As Double, ByRef GridZ2 As Double, ByRef GridX3 As Double, ByRef GridY3 As Double, ByRef GridZ3 As Double, ByRef NoPtsTb As Integer, ByRef NoPtsLr As Integer, ByRef PtX(,) As Double, ByRef PtY(,) As Double, ByRef PtZ(,) As Double, ByRef MtrOrient(,) As Single, ByRef MtrTilt(,) As Single, ByRef GridOrient As Single, ByRef GridTilt As Single)
        gsbCalcGrid(PtSpcLr, PtSpcTb, MtrType, MtrVal1, MtrVal2, MtrVal3, GridX1, GridY1, GridZ1, GridX2, GridY2, GridZ2, GridX3, GridY3, GridZ3, NoPtsTb, NoPtsLr, PtX, PtY, PtZ, MtrOrient, MtrTilt, GridOrient, GridTilt)
    End Sub
    ''' <summary>
    ''' GridOffsetY is the only ByVal parameter here, so any change gsbTemplateGrid makes to it
    ''' stays inside the call, unlike GridOffsetX.
    ''' </summary>
    Public Sub TemplateGrid(ByRef Direction As Short, ByRef Distance As Single, ByRef Extents As Short, ByRef NoPtsTb As Integer, ByRef NoPtsLr As Integer, ByRef PtX(,) As Double, ByRef PtY(,) As Double, ByRef PtZ(,) As Double, ByRef MtrOrient(,) As Single, ByRef MtrTilt(,) As Single, ByRef GridOrient As Single, ByRef GridTilt As Single, ByRef GridSpcLr As Single, ByRef GridSpcTb As Single, ByRef StaticGrid As Boolean, ByRef GridWidth As Double, ByRef GridHeight As Double, ByRef GridZ As Double, ByRef GridOffsetX As Double, ByVal GridOffsetY As Double)
        gsbTemplateGrid(Direction, Distance, Extents, NoPtsTb, NoPtsLr, PtX, PtY, PtZ, MtrOrient, MtrTilt, GridOrient, GridTilt, GridSpcLr, GridSpcTb, StaticGrid, GridWidth, GridHeight, GridZ, GridOffsetX, GridOffsetY)
    End Sub
    ''' <summary>
    ''' The 1-D line and point arrays are all ByRef, so gsbCalcPtsOnLine may resize them along with
    ''' NoPts.
    ''' </summary>
    Public Sub CalcPtsOnLine(ByRef LineX() As Double, ByRef LineY() As Double, ByRef LineZ() As Double, ByRef PtSpc As Single,
        ByRef MtrType As Short, ByRef MtrVal1 As Double, ByRef MtrVal2 As Double, ByRef MtrVal3 As Double, ByRef NoPts As Integer,
        ByRef PtX() As Double, ByRef PtY() As Double, ByRef PtZ() As Double, ByRef MtrOrient() As Single, ByRef MtrTilt() As Single)

        gsbCalcPtsOnLine(LineX, LineY, LineZ, PtSpc, MtrType, MtrVal1, MtrVal2, MtrVal3, NoPts, PtX, PtY, PtZ, MtrOrient, MtrTilt)
    End Sub
    Public Sub CalcTVAngles(ByRef CamX As Double, ByRef CamY As Double, ByRef CamZ As Double, ByRef PtX As Double, ByRef PtY As Double, ByRef PtZ As Double, ByRef MtrOrient As Single, ByRef MtrTilt As Single)
        gsbTVangles(CamX, CamY, CamZ, PtX, PtY, PtZ, MtrOrient, MtrTilt)
    End Sub
    Public Function CalcGlareRating(ByRef LuminanceLum As Single, ByRef LuminanceEnviro As Single) As Single

        CalcGlareRating = gfnCalcGlareRating(LuminanceLum, LuminanceEnviro)
    End Function
    Public Function CalcLuminanceLum(ByRef ObsX As Double, ByRef ObsY As Double, ByRef ObsZ As Double, ByRef PtX As Double, ByRef PtY As Double, ByRef PtZ As Double) As Double
        'calculates luminance of glare source
        CalcLuminanceLum = gfnCalcLuminanceLum(ObsX, ObsY, ObsZ, PtX, PtY, PtZ)
    End Function
    Public Sub CalcRCR(ByRef RoomX As Single, ByRef RoomY As Single, ByRef CavityHt As Single, ByRef CeilingCavity As Single, ByRef FloorCavity As Single, ByRef CeilingReflect As Single, ByRef WallReflect As Single, ByRef FloorReflect As Single, ByRef RCR As Single, ByRef area As Single)
        gsbCalcRCR(RoomX, RoomY, CavityHt, CeilingCavity, FloorCavity, CeilingReflect, WallReflect, FloorReflect, RCR, area)
    End Sub
    ''' <summary>
    ''' Percent and zone-lumen parameters are optional with a default of 0 and are passed on by
    ''' reference.
    ''' </summary>
    Public Sub CalcCU(ByRef CeilingReflect As Single, ByRef WallReflect As Single, ByRef FloorReflect As Single, ByRef RCR As Single, ByRef CU As Single, ByRef SpcCriteriaX As Single, ByRef SpcCriteriaY As Single, Optional ByRef PercentDn As Single = 0, Optional ByRef PercentUp As Single = 0, Optional ByRef LumensZone1 As Single = 0, Optional ByRef LumensZone2 As Single = 0, Optional ByRef LumensZone3 As Single = 0, Optional ByRef LumensZone4 As Single = 0, Optional ByRef LumensZone5 As Single = 0, Optional ByRef LumensZone6 As Single = 0, Optional ByRef LumensZone7 As Single = 0, Optional ByRef LumensZone8 As Single = 0, Optional ByRef LumensZone9 As Single = 0)
        gsbCalcCU(CeilingReflect, WallReflect, FloorReflect, RCR, CU, SpcCriteriaX, SpcCriteriaY, PercentDn, PercentUp, LumensZone1, LumensZone2, LumensZone3, LumensZone4, LumensZone5, LumensZone6, LumensZone7, LumensZone8, LumensZone9)
    End Sub
    Public Sub RValue(ByRef status As Short, ByRef BetaAngle As Single, ByRef TanGammaAngle As Single, ByRef RValue As Double, Optional ByRef RTypeFilename As String = "", Optional ByRef QValAct As Single = 0)
        'setting parm values before running R-value equations simplifies archive run program. Leave archive version
        gsbRValue(status, BetaAngle, TanGammaAngle, RValue, RTypeFilename, QValAct)
    End Sub
    ''' <summary>
    ''' Summarises a 1-based grid Values(row, col) in which any value at or below -99 is an empty
    ''' point. Values are rounded to NumberDecimals and ratios to RatioDecimals.
    ''' </summary>
    Public Sub NumAnalysis(ByRef Values(,) As Single, ByRef Avg As Single, ByRef Max As Single, ByRef Min As Single, ByRef AvgMin As Single, ByRef MaxMin As Single, ByRef MinAvg As Single, ByRef MinMax As Single, ByRef MaxAvg As Single, ByRef CVAnalysis As Boolean, ByRef CVValue As Single, ByRef UGAnalysis As Boolean, ByRef UGValue As Single, ByRef MaxLongUniformity As Single, ByRef PtSpcLr As Single, ByRef PtSpcTb As Single, ByRef NumberDecimals As Short, ByRef UGPtsTB() As Integer, ByRef UGPtsLR() As Integer, ByRef UGMax As Single, ByRef UGMin As Single)
        Dim RatioDecimals As Short
        ' Ratios get at least two decimals even when values are shown with fewer, so a
        ' whole-number grid still reports fractional ratios.
        If NumberDecimals < 2 Then
            RatioDecimals = 2
        Else
            RatioDecimals = NumberDecimals
        End If

        Dim LastCol As Integer, LastRow As Integer, Col As Integer, Row As Integer, PtCount As Integer, NoCols As Integer
        ' The first dimension is rows (top to bottom) and the second is columns (left to right);
        ' index 0 of each is never read.
        Dim NoRows As Integer = UBound(Values, 1)
        NoCols = UBound(Values, 2)
        ' Max and Min start at sentinels far outside normal data, so the first valid point
        ' replaces them.
        Max = -9999999
        Min = 9999999
        Dim UGCount As Integer
        Dim DiagFactor As Single, LrFactor As Single, TbFactor As Single
        Dim MinLongUniformity As Single = 1
        Dim HighVal As Single, MinSpc As Single, LowVal As Single, MaxRounded As Single, MinRounded As Single
        Dim RowMax As Single, RowMin As Single, RowUniformity As Single, SumSquares As Single
        Dim Total As Single = 0
        Dim CurVal As Single, NextVal As Single, Gradient As Single

        For Row = 1 To NoRows
            RowMax = -9999999
            RowMin = 9999999
            For Col = 1 To NoCols
                If Values(Row, Col) > -99 Then
                    PtCount = PtCount + 1
                    CurVal = Values(Row, Col)
                    If CurVal < Min Then Min = CurVal
                    If CurVal > Max Then Max = CurVal
                    If CurVal < RowMin Then RowMin = CurVal
                    If CurVal > RowMax Then RowMax = CurVal
                    ' Min and Max track raw values, but Total sums values rounded to
                    ' NumberDecimals, so Avg follows the displayed figures.
                    CurVal = gfnRoundOverloadS(CurVal, NumberDecimals)
                    Total = Total + CurVal
                End If
            Next Col
            ' Each row's uniformity is rounded min over rounded max; a row 2, 4, 8 gives 0.25.
            ' Rows whose rounded max is 0 or below are skipped, including rows with no valid
            ' points, whose RowMax is still the sentinel.
            RowUniformity = 1
            If gfnRoundOverloadS(RowMax, NumberDecimals) > 0 Then
                RowUniformity = gfnRoundOverloadS(RowMin, NumberDecimals) / gfnRoundOverloadS(RowMax, NumberDecimals)
                If RowUniformity < MinLongUniformity Then MinLongUniformity = RowUniformity
            End If
        Next Row
        ' MinLongUniformity starts at 1, so the reported value is the lowest row ratio found, or 1
        ' if no row qualified.
        MaxLongUniformity = gfnRoundOverloadS(MinLongUniformity, RatioDecimals)

        If PtCount > 0 Then
            Avg = gfnRoundOverloadS(Total / PtCount, RatioDecimals)
        Else
            ' With no valid points, Avg, Max and Min report 0 rather than the sentinels.
            Avg = 0
            Max = 0
            Min = 0
        End If

        ' Ratios use the rounded Max and Min, and each ratio is set to 0 when its divisor is 0 or
        ' below. Example: Max 8, Min 2 and Avg 4.5 give AvgMin 2.25, MaxMin 4 and MinMax 0.25.
        MaxRounded = gfnRoundOverloadS(Max, NumberDecimals)
        MinRounded = gfnRoundOverloadS(Min, NumberDecimals)
        If MinRounded > 0 Then
            AvgMin = gfnRoundOverloadS(Avg / MinRounded, RatioDecimals)
            MaxMin = gfnRoundOverloadS(MaxRounded / MinRounded, RatioDecimals)
        Else
            AvgMin = 0
            MaxMin = 0
        End If
        If Avg > 0 Then
            MinAvg = gfnRoundOverloadS(MinRounded / Avg, RatioDecimals)
            MaxAvg = gfnRoundOverloadS(MaxRounded / Avg, RatioDecimals)
        Else
            MinAvg = 0
            MaxAvg = 0
        End If
        If MaxRounded > 0 Then
            MinMax = gfnRoundOverloadS(MinRounded / MaxRounded, RatioDecimals)
        Else
            MinMax = 0
        End If

        ' PtCount is reset so that the CV pass recounts; when CVAnalysis is False, CVValue is left
        ' as the caller passed it.
        SumSquares = 0
        PtCount = 0
        If CVAnalysis Then
            If Avg > 0 Then
                For Row = 1 To NoRows
                    For Col = 1 To NoCols
                        If Values(Row, Col) > -99 Then
                            PtCount = PtCount + 1
                            CurVal = gfnRoundOverloadS(Values(Row, Col), NumberDecimals)
                            SumSquares = SumSquares + (CurVal - Avg) * (CurVal - Avg)
                        End If
                    Next Col
                Next Row
                ' CV is the population standard deviation of the rounded values (dividing by the
                ' point count) over Avg. Avg > 0 implies at least one point here. Example: 2, 4, 6
                ' with Avg 4 give sqrt(8/3) = 1.63, so about 0.41.
                CVValue = gfnRoundOverloadS(Math.Sqrt(SumSquares / PtCount) / Avg, RatioDecimals)
            Else
                CVValue = 0
            End If
        End If

        ' Both index arrays are reset to one element on every call, even when UGAnalysis is False,
        ' so pairs from a previous call never survive.
        ReDim UGPtsTB(0)
        ReDim UGPtsLR(0)
        If UGAnalysis Then
            UGValue = 0
            ' Each gradient is weighted by the smaller spacing over the spacing between that pair.
            ' Example: spacing 2 across and 4 down give LrFactor 1, TbFactor 0.5 and DiagFactor
            ' 2/sqrt(20) = 0.447, so a vertical ratio must be twice a horizontal one to rank
            ' equally.
            If PtSpcLr < PtSpcTb Then
                MinSpc = PtSpcLr
            Else
                MinSpc = PtSpcTb
            End If
            LrFactor = MinSpc / PtSpcLr
            TbFactor = MinSpc / PtSpcTb
            DiagFactor = MinSpc / Math.Sqrt(PtSpcLr * PtSpcLr + PtSpcTb * PtSpcTb)

            'top to bottom neighbours
            LastRow = NoRows - 1
            ' Vertically adjacent pairs are compared first. The -99 test here runs on rounded
            ' values, and pairs with equal values or a low value of 0 or below give no gradient.
            For Row = 1 To LastRow
                LastCol = NoCols
                For Col = 1 To LastCol
                    CurVal = gfnRoundOverloadS(Values(Row, Col), NumberDecimals)
                    NextVal = gfnRoundOverloadS(Values(Row + 1, Col), NumberDecimals)
                    If CurVal > -99 And NextVal > -99 Then
                        If CurVal >= NextVal Then
                            HighVal = CurVal : LowVal = NextVal
                        Else
                            HighVal = NextVal : LowVal = CurVal
                        End If
                        If HighVal <> LowVal And LowVal > 0 Then
                            ' Example: 6 above 3 with TbFactor 0.5 gives a gradient of 1.0.
                            Gradient = HighVal / LowVal * TbFactor
                            If Gradient > 0 Then
                                ' A strictly larger gradient replaces the recorded list with just
                                ' this pair, and an equal one appends it. Pairs sit at indices
                                ' 1-2, 3-4 and so on, with rows in UGPtsTB and columns in UGPtsLR,
                                ' and index 0 is unused. UGValue starts at 0 and only positive
                                ' gradients count, so the first hit always replaces.
                                If Gradient > UGValue Then
                                    UGValue = Gradient
                                    ' UGMax and UGMin hold the rounded values of the last strictly
                                    ' larger pair; ties leave them unchanged, and they keep the
                                    ' caller's values when no gradient is found.
                                    UGMax = HighVal
                                    UGMin = LowVal
                                    UGCount = 2
                                    ReDim UGPtsTB(UGCount)
                                    ReDim UGPtsLR(UGCount)
                                    UGPtsTB(UGCount - 1) = Row
                                    UGPtsLR(UGCount - 1) = Col
                                    UGPtsTB(UGCount) = Row + 1
                                    UGPtsLR(UGCount) = Col
                                ElseIf Gradient = UGValue Then
                                    UGCount = UGCount + 2
                                    ReDim Preserve UGPtsTB(UGCount)
                                    ReDim Preserve UGPtsLR(UGCount)
                                    UGPtsTB(UGCount - 1) = Row
                                    UGPtsLR(UGCount - 1) = Col
                                    UGPtsTB(UGCount) = Row + 1
                                    UGPtsLR(UGCount) = Col
                                End If
                            End If
                        End If
                    End If
                Next Col
            Next Row

            'left to right neighbours
            LastRow = NoRows
            ' Horizontal neighbours follow the same rules, weighted by LrFactor.
            For Row = 1 To LastRow
                LastCol = NoCols - 1
                For Col = 1 To LastCol
                    CurVal = gfnRoundOverloadS(Values(Row, Col), NumberDecimals)
                    NextVal = gfnRoundOverloadS(Values(Row, Col + 1), NumberDecimals)
                    If CurVal > -99 And NextVal > -99 Then
                        If CurVal >= NextVal Then
                            HighVal = CurVal : LowVal = NextVal
                        Else
                            HighVal = NextVal : LowVal = CurVal
                        End If
                        If HighVal <> LowVal And LowVal > 0 Then
                            Gradient = HighVal / LowVal * LrFactor
                            If Gradient > 0 Then
                                If Gradient > UGValue Then
                                    UGValue = Gradient
                                    UGMax = HighVal
                                    UGMin = LowVal
                                    UGCount = 2
                                    ReDim UGPtsTB(UGCount)
                                    ReDim UGPtsLR(UGCount)
                                    UGPtsTB(UGCount - 1) = Row
                                    UGPtsLR(UGCount - 1) = Col
                                    UGPtsTB(UGCount) = Row
                                    UGPtsLR(UGCount) = Col + 1
                                ElseIf Gradient = UGValue Then
                                    UGCount = UGCount + 2
                                    ReDim Preserve UGPtsTB(UGCount)
                                    ReDim Preserve UGPtsLR(UGCount)
                                    UGPtsTB(UGCount - 1) = Row
                                    UGPtsLR(UGCount - 1) = Col
                                    UGPtsTB(UGCount) = Row
                                    UGPtsLR(UGCount) = Col + 1
                                End If
                            End If
                        End If
                    End If
                Next Col
            Next Row

            'diagonal neighbours
            LastRow = NoRows - 1
            ' Each cell is checked against both diagonals with DiagFactor: the down-right pair
            ' here, then the anti-diagonal pair below.
            For Row = 1 To LastRow
                LastCol = NoCols - 1
                For Col = 1 To LastCol
                    CurVal = gfnRoundOverloadS(Values(Row, Col), NumberDecimals)
                    NextVal = gfnRoundOverloadS(Values(Row + 1, Col + 1), NumberDecimals)
                    If CurVal > -99 And NextVal > -99 Then
                        If CurVal >= NextVal Then
                            HighVal = CurVal : LowVal = NextVal
                        Else
                            HighVal = NextVal : LowVal = CurVal
                        End If
                        If HighVal <> LowVal And LowVal > 0 Then
                            Gradient = HighVal / LowVal * DiagFactor
                            If Gradient > 0 Then
                                If Gradient > UGValue Then
                                    UGValue = Gradient
                                    UGMax = HighVal
                                    UGMin = LowVal
                                    UGCount = 2
                                    ReDim UGPtsTB(UGCount)
                                    ReDim UGPtsLR(UGCount)
                                    UGPtsTB(UGCount - 1) = Row
                                    UGPtsLR(UGCount - 1) = Col
                                    UGPtsTB(UGCount) = Row + 1
                                    UGPtsLR(UGCount) = Col + 1
                                ElseIf Gradient = UGValue Then
                                    UGCount = UGCount + 2
                                    ReDim Preserve UGPtsTB(UGCount)
                                    ReDim Preserve UGPtsLR(UGCount)
                                    UGPtsTB(UGCount - 1) = Row
                                    UGPtsLR(UGCount - 1) = Col
                                    UGPtsTB(UGCount) = Row + 1
                                    UGPtsLR(UGCount) = Col + 1
                                End If
                            End If
                        End If
                    End If

                    ' The anti-diagonal pair (Row+1, Col) and (Row, Col+1) is recorded with the
                    ' lower-left point first.
                    CurVal = gfnRoundOverloadS(Values(Row + 1, Col), NumberDecimals)
                    NextVal = gfnRoundOverloadS(Values(Row, Col + 1), NumberDecimals)
                    If CurVal > -99 And NextVal > -99 Then
                        If CurVal >= NextVal Then
                            HighVal = CurVal : LowVal = NextVal
                        Else
                            HighVal = NextVal : LowVal = CurVal
                        End If
                        If HighVal <> LowVal And LowVal > 0 Then
                            Gradient = HighVal / LowVal * DiagFactor
                            If Gradient > 0 Then
                                If Gradient > UGValue Then
                                    UGValue = Gradient
                                    UGMax = HighVal
                                    UGMin = LowVal
                                    UGCount = 2
                                    ReDim UGPtsTB(UGCount)
                                    ReDim UGPtsLR(UGCount)
                                    UGPtsTB(UGCount - 1) = Row + 1
                                    UGPtsLR(UGCount - 1) = Col
                                    UGPtsTB(UGCount) = Row
                                    UGPtsLR(UGCount) = Col + 1
                                ElseIf Gradient = UGValue Then
                                    UGCount = UGCount + 2
                                    ReDim Preserve UGPtsTB(UGCount)
                                    ReDim Preserve UGPtsLR(UGCount)
                                    UGPtsTB(UGCount - 1) = Row + 1
                                    UGPtsLR(UGCount - 1) = Col
                                    UGPtsTB(UGCount) = Row
                                    UGPtsLR(UGCount) = Col + 1
                                End If
                            End If
                        End If
                    End If
                Next Col
            Next Row
            ' The comparisons above use unrounded gradients, so two pairs whose gradients round to
            ' the same value can still fail to count as a tie; only the reported UGValue is
            ' rounded.
            UGValue = gfnRoundOverloadS(UGValue, RatioDecimals)
        End If
    End Sub
End Class
