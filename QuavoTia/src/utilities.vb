' Provides lighting calculations to COM clients through the class's dual interface: luminaire
' efficacy and zonal lumens, visibility level and its grid average, and geometry helpers for
' offset boxes, mirror images and luminous boxes. Many methods forward their ByRef arguments to
' module-level gfn/gsb routines, and results come back through those same arguments. The
' photometric methods read shared global state (gdbCandela, gsnTotalLumens, ginPhotoType, the
' angle counts). CalcLER temporarily rescales that state and restores it before returning, so
' nothing else should read the candela grid during that call. The mirror and box methods are pure
' coordinate arithmetic on their arguments.
Imports Microsoft.Win32
Imports System.Drawing.Drawing2D
Imports System.Math
Imports System.Runtime.InteropServices
<ClassInterface(ClassInterfaceType.AutoDual)> _
Partial Public Class utilities
    Implements IDisposable
    ''' <summary>
    ''' Each constant is a bar followed by the same number as its name's suffix.
    ''' </summary>
    Private Const agiPhotoErr1 As String = "|1"
    Private Const agiPhotoErr2 As String = "|2"
    Private Const agiPhotoErr3 As String = "|3"
    Private Const agiPhotoErr4 As String = "|4"
    Private Const agiPhotoErr5 As String = "|5"
    Private Const agiPhotoErr6 As String = "|6"
    Private Const agiPhotoErr7 As String = "|7"
    Private Const agiPhotoErr8 As String = "|8"
    Private Const agiPhotoErr9 As String = "|9"
    Private Const agiPhotoErr10 As String = "|10"
    Private Const agiPhotoErr11 As String = "|11"
    Private Const agiPhotoErr12 As String = "|12"
    Private Const agiPhotoErr13 As String = "|13"
    Private Const agiPhotoErr14 As String = "|14"
    Private Const agiPhotoErr15 As String = "|15"
    Private Const agiPhotoErr16 As String = "|16"
    Private Const agiPhotoErr17 As String = "|17"
    Private Const agiPhotoErr18 As String = "|18"
    Private Const agiPhotoErr19 As String = "|19"
    Private Const agiPhotoErr20 As String = "|20"
    Private Const agiPhotoErr21 As String = "|21"
    Private Const agiPhotoErr22 As String = "|22"
    Private Const agiPhotoErr23 As String = "|23"
    Private Const agiPhotoErr25 As String = "|25"
    Private Const agiPhotoErr26 As String = "|26"
    Private Const agiPhotoErr27 As String = "|27"
    Private Const agiPhotoErr28 As String = "|28"
    Private Const agiPhotoErr29 As String = "|29"
    Private Const agiPhotoErr30 As String = "|30"
    Private Const agiPhotoErr31 As String = "|31"
    Private Const agiPhotoErr32 As String = "|32"
    Private Const agiPhotoErr33 As String = "|33"
    Private Const agiPhotoErr34 As String = "|34"
    Private Const agiPhotoErr35 As String = "|35"
    Private Const agiPhotoErr36 As String = "|36"
    Private Const agiPhotoErr37 As String = "|37"
    Private Const agiPhotoErr38 As String = "|38"
    Private Const agiPhotoErr39 As String = "|39"
    Private Const agiPhotoErr40 As String = "|40"

    '---------------------------------------------------------------------------------------
    ' Procedure : CalcLER
    ' Purpose   : calculates the luminaire efficacy rating
    ' Comments  :
    '  when the current lamp lumens differ from the original lamp lumens the candela
    '  values are scaled by their ratio, the zonal lumens and the efficiency are
    '  calculated, and the original candela values are restored afterwards
    '---------------------------------------------------------------------------------------
    '    
    Public Function CalcLER(ByRef OrigLampLumens As Single, ByRef CurLampLumens As Single, ByRef NumberLamps As Short, ByRef Multiplier As Single, ByRef Watts As Single, ByRef BallastFactor As Single, ByRef RtnLumEfficiency As Single, ByRef LumLumens As Single, ByRef NewMaxCd As Double) As Single
        ' NewMaxCd starts as the stored maximum candela, so it is already correct when the lamp
        ' lumens are unchanged and no scaling happens.
        NewMaxCd = gdbLumMaxCd
        Dim cdScaleRatio As Single
        Dim blfirsttime As Boolean
        Dim sngEff As Single
        Dim dbDirectRatio As Double
        ' Holds a copy of the unscaled candela grid, so the shared values can be put back after
        ' the calculation.
        Dim dbSaveCandela As Double(,)
        Dim LcsBoxTrueFalse As Boolean(,)
        Dim ShortBeamCd As Short, ShortFieldCd As Short, ShortBeamLine As Short
        Dim i As Integer, j As Integer
        Dim sngCalcZones As Single
        Dim MaxFieldCd As Single, MaxBeamCd As Single
        Dim LampLumens As Single(), sngMaxLampLumen As Single, LumensZone As Single(,)
        Dim sngLampLumens As Single, sngLampNumber As Single
        Dim sngWatts As Single, sngLlp As Single
        Dim sngTotalLumens As Single, sngZonalTot As Single
        Dim fnReturn As Single, sngMaxGctr As Single
        Dim sngLER As Single
        Dim strCIEType As String
        Dim sngPercentUp As Single, sngPercentDown As Single, sngTotalPercentDown As Single

        ' Scaling runs only when the lamp lumens differ. blfirsttime records that the globals were
        ' changed and must be restored at the end.
        If CurLampLumens <> OrigLampLumens Then
            ' Calculate LER
            blfirsttime = True
            sngLampLumens = OrigLampLumens
            sngLampNumber = Multiplier
            sngWatts = Watts


            ' Ratio of new to original lamp lumens, e.g. 2500 / 2000 = 1.25.
            cdScaleRatio = CurLampLumens / OrigLampLumens
            ' Multiplier cancels out, so for any nonzero Multiplier the candela factor equals
            ' cdScaleRatio (1.25 in the example).
            sngMaxGctr = sngLampNumber * cdScaleRatio / sngLampNumber

            ' Total lamp lumens becomes the current lumens times the lamp count, e.g. 2500 × 2 =
            ' 5000. This total is used as sngTotalLumens below.
            If OrigLampLumens > 0 Then gsnTotalLumens = CurLampLumens * NumberLamps

            ' The bounds equal the angle counts and the loops start at 1, so row and column 0 are
            ' never used.
            ReDim dbSaveCandela(ginNumberofHorAngles, ginNumberofVertAngles)
            ' resave off the original values
            For i = 1 To ginNumberofHorAngles
                For j = 1 To ginNumberofVertAngles
                    dbSaveCandela(i, j) = gdbCandela(i, j)
                    ' The scaling is done in place in the shared grid so that the zonal-lumen
                    ' routines called next see candela values for the new lamps.
                    gdbCandela(i, j) = gdbCandela(i, j) * sngMaxGctr
                Next j
            Next i

            ' The reported maximum candela is scaled by the same factor, e.g. 1000 cd × 1.25 =
            ' 1250 cd.
            NewMaxCd = gdbLumMaxCd * sngMaxGctr
        End If

        ' This is read after the possible update above, so the efficacy uses current lamp lumens
        ' rather than the original ones.
        sngTotalLumens = gsnTotalLumens
        If ginPhotoType = 2 Then
            ' flood light 2d photometry
            gsbCalcZonalLumensFlood(MaxFieldCd, MaxBeamCd, sngZonalTot, LumensZone, LcsBoxTrueFalse, ShortBeamCd, ShortFieldCd)
            ' For flood photometry, efficiency is zonal lumens over lamp lumens, e.g. 4000 / 5000
            ' = 0.8.
            sngEff = sngZonalTot / sngTotalLumens
            RtnLumEfficiency = sngEff
        Else
            ' This value goes in the RCR position of gsbCalcZonalLumens. CalcLuminaireLumens
            ' leaves it at zero.
            sngCalcZones = 1
            gsbCalcZonalLumens(sngCalcZones, sngPercentUp, sngPercentDown, sngTotalPercentDown, dbDirectRatio, LampLumens, strCIEType, sngZonalTot)
            ' In this path, efficiency is the sum of the upward and downward shares returned by
            ' the zonal routine, not a lumen ratio computed here.
            sngEff = sngPercentUp + sngPercentDown
            RtnLumEfficiency = sngEff
        End If



        ' Luminaire lumens are rounded to whole lumens. They are taken from the scaled grid, so
        ' they reflect the current lamps.
        LumLumens = gfnRoundOverloadS(sngZonalTot, 0)
        ' If any of these is not positive, sngLER stays 0, so the function returns 0 instead of
        ' dividing by zero.
        If Watts > 0 And BallastFactor > 0 And sngTotalLumens > 0 Then
            ' Worked example: 0.8 × 5000 lm × 0.88 / 60 W = 58.67, which the next line rounds to
            ' 59.
            sngLER = sngEff * sngTotalLumens * BallastFactor / Watts
        End If
        sngLER = gfnRoundOverloadS(sngLER, 0)
        ' The restore runs only after every value above has been computed from the scaled grid.
        ' Total lumens is reset to original lumens times lamps, e.g. 2000 × 2 = 4000.
        If blfirsttime = True Then
            ' restores the photometric file to original mode
            gsnTotalLumens = OrigLampLumens * NumberLamps
            For i = 1 To ginNumberofHorAngles
                For j = 1 To ginNumberofVertAngles
                    gdbCandela(i, j) = dbSaveCandela(i, j)
                Next j
            Next i
        End If
        Return sngLER
    End Function
    'Revision History: 
    '   11/06/02    Description: revised bldrCalcZonalLumens to return the zonal totals

    Public Function CalcLuminaireLumens() As Single
        ' Returns total luminaire lumens from the candela grid as it currently stands, without any
        ' lamp-lumen scaling. It branches on photometry type the same way CalcLER does.
        Dim MaxFieldCd As Single
        Dim MaxBeamCd As Single
        Dim sngZonalTotal As Single
        Dim ShortBeamCd As Short, ShortFieldCd As Short, ShortBeamLine As Short
        Dim LcsBoxTrueFalse As Boolean(,)
        Dim FloodLumensZone As Single(,)

        If ginPhotoType = 2 Then
            ' flood light 2d photometry
            gsbCalcZonalLumensFlood(MaxFieldCd, MaxBeamCd, sngZonalTotal, FloodLumensZone, LcsBoxTrueFalse, ShortBeamCd, ShortFieldCd)
        Else
            Dim sngCalcZones As Single
            Dim PercentUp As Single, PercentDown As Single, TotalPercentDown As Single, DirectRatio As Double, LumensZone As Single()
            Dim CIEType As String
            ' sngCalcZones is left at 0 here. Only the zonal total is used, and the other outputs
            ' are discarded.
            gsbCalcZonalLumens(sngCalcZones, PercentUp, PercentDown, TotalPercentDown, DirectRatio, LumensZone, CIEType, sngZonalTotal)

        End If
        ' Rounded to whole lumens, matching the LumLumens value CalcLER reports.
        Return gfnRoundOverloadS(sngZonalTotal, 0)
    End Function
    'Revision History: 
    '   12/04/03    Description: mod value percent up & down from double to single
    '   11/06/02    Description: revised bldrCalcZonalLumens to return the zonal totals 


    Public Function CalcTargetLum(ByRef PtX As Double, ByRef PtY As Double, ByRef PtZ As Double, ByRef ObsX As Double, ByRef ObsY As Double, ByRef ObsZ As Double, ByRef TargetSize As Single, ByRef TargetReflect As Single, ByRef CandelaValue As Double) As Single
        ' Thin COM-visible pass-through. All arguments are ByRef, so any changes made by the
        ' module routine reach the caller.
        Return gfnCalcTargetLum(PtX, PtY, PtZ, ObsX, ObsY, ObsZ, TargetSize, TargetReflect, CandelaValue)
    End Function

    ''' <summary>
    ''' Combines a 1-based grid of visibility levels into one value by averaging their antilogs and
    ''' converting back to decibel-like units.
    ''' </summary>
    Public Function CalcSTV(ByRef VL As Single(,)) As Single

        Dim sngSumAntiLog As Double
        Dim i As Short, j As Short, Rows As Short, Cols As Short
        Dim sngAvgSTV As Double
        ' Only indices from 1 to the upper bound are read; row and column 0 are ignored.
        Rows = UBound(VL, 1)
        Cols = UBound(VL, 2)
        ' A grid whose upper bounds give no cells returns 0 before any division.
        If Rows * Cols <= 0 Then Return 0
        For i = 1 To Rows
            For j = 1 To Cols
                ' Each cell contributes 10^(-|VL|/10), so negative and positive levels of the same
                ' size count equally.
                sngSumAntiLog = sngSumAntiLog + 10 ^ (-0.1 * Abs(VL(i, j)))
            Next j
        Next i
        sngAvgSTV = sngSumAntiLog / (Rows * Cols)
        ' Worked example: cells of 10 and 20 give terms 0.1 and 0.01, averaging 0.055, and
        ' -10·log10(0.055) ≈ 12.6. The smaller level dominates the result. A uniform grid of 10
        ' returns exactly 10.
        If sngAvgSTV <> 0 Then Return -10 * (Log(sngAvgSTV) / Log(10))
        Return 0

    End Function

    ''' <summary>
    ''' Computes the visibility level of a target: its luminance contrast against the background
    ''' divided by a threshold contrast. The threshold depends on luminance, target angular size,
    ''' fixation time and observer age.
    ''' </summary>
    Public Function CalcVL(ByRef TargetSize As Single, ByRef DistToTarget As Double, ByRef BGLum1 As Single, ByRef BGLum2 As Single, ByRef VLum As Single, ByRef TargetLum As Single, ByRef ObsAge As Single, ByRef FixTime As Single) As Single

        Dim paramk As Double
        Dim a As Double
        Dim dblAngle As Double
        Dim x As Double
        Dim y As Double
        Dim z As Double
        Dim aa As Double
        Dim bb As Double
        Dim e As Double
        Dim d As Double
        Dim E2 As Double
        Dim d2 As Double
        Dim a2 As Double
        Dim f As Double

        Dim meanlum As Double
        Dim sumlum As Double
        Dim x1 As Double
        Dim x2 As Double, x3 As Double
        Dim b As Double
        Dim sngCalcVL As Single
        ' The two background luminances are averaged. VLum is then added, and that sum drives
        ' every luminance-dependent term below.
        meanlum = (BGLum1 + BGLum2) / 2
        sumlum = meanlum + VLum
        ' Returning 0 here avoids taking the log of zero.
        If sumlum = 0 Then
            sngCalcVL = 0
            Return sngCalcVL
        End If
        ' a2 is the base-10 log of the summed luminance, written as a ratio of natural logs.
        a2 = Log(sumlum) / Log(10)
        ' A zero distance would divide by zero in the angle formula, so it returns 0.
        If DistToTarget = 0 Then
            sngCalcVL = 0
            Return sngCalcVL
        End If
        ' Angular size in arc minutes. Example: size 0.18 at distance 83 gives atan(0.00217) ≈
        ' 0.124°, which is about 7.46′. Size and distance only need to share the same unit.
        dblAngle = Atan(TargetSize / DistToTarget) * 180 / 3.14159 * 60
        ' Three luminance bands choose the formulas for paramk and d. The bands are tested in
        ' order, so 0.6 and above takes the first, 0.00418 and below the second, and anything
        ' between the third.
        Select Case sumlum
            Case Is >= 0.6
                a = 4.2841 * sumlum ^ 0.1556
                paramk = (Log(a) / Log(10) + 0.1684 * sumlum ^ 0.5867) * (Log(a) / Log(10) + 0.1684 * sumlum ^ 0.5867)
                a = 0.05946 * sumlum ^ 0.466
                d = a * a
            Case Is <= 0.00418
                paramk = 10 ^ (0.346 * a2 + 0.056)
                d = 10 ^ (0.0454 * a2 * a2 + 1.055 * a2 - 1.782)
            Case Else
                paramk = 10 ^ (2 * (0.0866 * a2 * a2 + 0.3372 * a2 - 0.072))
                d = 10 ^ (2 * (0.319 * a2 - 1.256))
        End Select
        ' x and y are the log angle and the log luminance, each shifted by a constant. They feed
        ' the two rational terms x1 and x2, whose combined magnitude scaled by 1/2.1 gives x3.
        x = Log(dblAngle) / Log(10) + 0.523
        y = a2 + 6
        x1 = 0.36 - 0.0972 * (x * x) / (x * x - 2.513 * x + 2.789)
        x2 = 0.355 - 0.1217 * ((y * y) / (y * y - 10.4 * y + 52.28))
        x3 = Sqrt(x1 * x1 + x2 * x2) / 2.1
        ' Base threshold contrast: a = √paramk / angle + √d, then E2 = 2.6·a². Larger targets
        ' reduce the first term.
        a = Sqrt(paramk) / dblAngle + Sqrt(d)
        E2 = 2.6 * (a * a)
        ' b is a factor applied to the threshold only for targets darker than the background. It
        ' is fixed at 0.5 when log luminance is -2.4 or below, and above that it uses an exponent
        ' coefficient of 0.125 or 0.075 depending on the band.
        Select Case a2
            Case Is >= -1
                a = a2 + 1
                z = 10 ^ (-(10 ^ (-(0.125 * (a * a) + 0.0245))))
                aa = -0.6 * sumlum ^ (-0.1488)
                bb = 2.4 * E2 * (x3 + 2) / 2
                b = 1 - z * dblAngle ^ aa / bb
            Case Is <= -2.4
                b = 0.5
            Case Else
                a = a2 + 1
                z = 10 ^ (-(10 ^ (-(0.075 * (a * a) + 0.0245))))
                aa = -0.6 * sumlum ^ (-0.1488)
                bb = 2.4 * E2 * (x3 + 2) / 2
                b = 1 - z * dblAngle ^ aa / bb
        End Select
        ' The fixation-time factor is (x3 + FixTime) / FixTime, so a longer fixation brings it
        ' closer to 1.
        e = E2 * ((x3 + FixTime) / FixTime)
        ' Age multiplier examples: age 19 gives 0.99, and age 60 gives 41²/2160 + 0.99 ≈ 1.77.
        ' From 65 a steeper curve applies, e.g. age 65 gives 8.5²/116.3 + 1.43 ≈ 2.05.
        If ObsAge <= 64 Then
            a = ObsAge - 19
            f = a * a / 2160 + 0.99
        Else
            a = ObsAge - 56.5
            f = a * a / 116.3 + 1.43
        End If
        d2 = e * f
        ' Negative contrast (target darker than the mean background) scales the threshold by b.
        ' Positive contrast uses it unchanged.
        If TargetLum < meanlum Then
            E2 = d2 * b
        Else
            E2 = d2
        End If
        If E2 <> 0 Then
            ' The result keeps the contrast sign, so a target darker than the background gives a
            ' negative visibility level.
            sngCalcVL = (TargetLum - meanlum) / E2
        Else
            sngCalcVL = 0
        End If
        Return sngCalcVL
    End Function


    ''' <summary>
    ''' Forwards to the module routine. The ByRef outputs (percentages, direct ratio, zone lumens,
    ''' CIE type, total) are filled by that routine and seen by the caller.
    ''' </summary>
    Public Sub CalcZonalLumens(ByRef RCR As Single, ByRef PercentUp As Single, ByRef PercentDown As Single,
           ByRef TotalPercentDown As Single, ByRef DirectRatio As Double, ByRef LumensZone As Single(),
           ByRef CIEType As String, ByRef TotalLumens As Single)
        gsbCalcZonalLumens(RCR, PercentUp, PercentDown, TotalPercentDown, DirectRatio, LumensZone, CIEType, TotalLumens)
    End Sub

    ''' <summary>
    ''' Pass-through whose spacing outputs come back through the ByRef arguments.
    ''' </summary>
    Public Sub CalcSpcCriteria(ByRef TotalPercentDown As Single, ByRef SpcCriteriaX As Single, ByRef SpcCriteriaY As Single, ByRef SpcCriteriaDia As Single)
        gsbCalcSpcCriteria(TotalPercentDown, SpcCriteriaX, SpcCriteriaY, SpcCriteriaDia)
    End Sub


    ''' <summary>
    ''' Returns the module routine's success flag. The offset line arrays come back through the
    ''' ByRef Rtn arguments.
    ''' </summary>
    Public Function CalcOffsetLine(ByRef LineX As Double(), ByRef LineY As Double(), ByRef LineZ As Double(), ByRef LineX2 As Double(), ByRef LineY2 As Double(), ByRef LineZ2 As Double(), ByRef NoOffset As Short, ByRef Offset As Single, ByRef OffsetDirection As Short, ByRef RtnLineX As Double(,), ByRef RtnLineY As Double(,), ByRef RtnLineZ As Double(,), ByRef RtnLineX2 As Double(,), ByRef RtnLineY2 As Double(,), ByRef RtnLineZ2 As Double(,)) As Boolean
        Dim bFValue As Boolean
        bFValue = gfnCalcOffsetLine(LineX, LineY, LineZ, LineX2, LineY2, LineZ2, NoOffset, Offset, OffsetDirection, RtnLineX, RtnLineY, RtnLineZ, RtnLineX2, RtnLineY2, RtnLineZ2)
        Return bFValue
    End Function

    ''' <summary>
    ''' Returns the number of points the module routine placed along the indexed line. Their
    ''' coordinates, orientations and tilts come back through the Pt arrays.
    ''' </summary>
    Public Function CalcPtsOnLineArray(ByRef LineX As Double(,), ByRef LineY As Double(,), ByRef LineZ As Double(,), ByRef LineX2 As Double(,), ByRef LineY2 As Double(,), ByRef LineZ2 As Double(,), ByRef LineIndex As Integer, ByRef OrientType As Short, ByRef OrientVal1 As Single, ByRef OrientVal2 As Single, ByRef OrientVal3 As Single, ByRef HtType As Short, ByRef HtValue As Single, ByRef ArrayType As Short, ByRef ArrayValue As Single, ByRef FirstPtOffset As Double, ByRef PtX As Double(), ByRef PtY As Double(), ByRef PtZ As Double(), ByRef PtOrient As Single(), ByRef PtTilt As Single()) As Integer
        Dim iNumofPts As Integer
        iNumofPts = gfnCalcPtsOnLineArray(LineX, LineY, LineZ, LineX2, LineY2, LineZ2, LineIndex, OrientType, OrientVal1, OrientVal2, OrientVal3, HtType, HtValue, ArrayType, ArrayValue, FirstPtOffset, PtX, PtY, PtZ, PtOrient, PtTilt)
        Return iNumofPts
    End Function


    ''' <summary>
    ''' Pass-through whose zone values (FL through UH) are written by the module routine into the
    ''' caller's variables.
    ''' </summary>
    Public Sub CalcLCSZones(ByRef OrigLampLumens As Single, ByRef CurLampLumens As Single, ByRef NumberLamps As Short, ByRef Multiplier As Single, ByRef Watts As Single, ByRef BallastFactor As Single, ByRef FL As Single, ByRef FM As Single, ByRef FH As Single, ByRef FVH As Single, ByRef BL As Single, ByRef BM As Single, ByRef BH As Single, ByRef BVH As Single, ByRef UL As Single, ByRef UH As Single)
        gsbCalcLCSZones(OrigLampLumens, CurLampLumens, NumberLamps, Multiplier, Watts, BallastFactor, FL, FM, FH, FVH, BL, BM, BH, BVH, UL, UH)
    End Sub

    ''' <summary>
    ''' Given a baseline from point 1 to point 2 and a third point, returns the two remaining
    ''' corners of a box whose sides run along and across the baseline, both at z3. Direction
    ''' reports which side of the baseline the third point is on.
    ''' </summary>
    Public Sub SkewedBoxCoords(ByRef X1 As Double, ByRef Y1 As Double, ByRef Z1 As Double, ByRef X2 As Double, ByRef Y2 As Double, ByRef z2 As Double, ByRef x3 As Double, ByRef Y3 As Double, ByRef z3 As Double, ByRef actX3 As Double, ByRef actY3 As Double, ByRef actZ3 As Double, ByRef actX4 As Double, ByRef actY4 As Double, ByRef actZ4 As Double, ByRef BaselineOrient As Single, Optional ByRef Direction As Short = 0)
        Dim OrientVal As Single, TiltVal As Single
        Dim ZRot As Single
        Dim sngHypotenuse As Double
        Dim sngAngle As Single
        Dim sngDiffY As Double
        Dim sngDiffX As Double
        Dim sngLineLen As Single
        Dim sngRatio As Double
        Dim sngLine2Len As Double
        Dim i As Integer
        Dim MatchFound As Boolean

        ' Direction is always overwritten: it defaults to 1 and is cleared to 0 below for the
        ' opposite side.
        Direction = 1
        Select Case BaselineOrient

            ' Only exact values match these cases. An orientation such as 0.5 falls through to the
            ' general trigonometric case.
            Case 0, 180

                ' For orientation 0 or 180, only the Y difference is kept, so both new corners lie
                ' on the line y = Y3, directly across from points 2 and 1.
                sngDiffY = Y3 - Y2
                actX3 = X2
                actY3 = Y2 + sngDiffY
                actZ3 = z3
                actX4 = X1
                actY4 = Y2 + sngDiffY
                actZ4 = z3
                If BaselineOrient = 0 Then
                    If sngDiffY < 0 Then Direction = 0
                Else
                    If sngDiffY > 0 Then Direction = 0
                End If

            Case 90, 270

                ' For orientation 90 or 270, only the X difference is kept, so both new corners
                ' lie on the line x = x3.
                sngDiffX = x3 - X2
                actX3 = X2 + sngDiffX
                actY3 = Y2
                actZ3 = z3
                actX4 = X2 + sngDiffX
                actY4 = Y1
                actZ4 = z3
                If BaselineOrient = 90 Then
                    If sngDiffX > 0 Then Direction = 0
                Else
                    If sngDiffX < 0 Then Direction = 0
                End If

            Case Else
                ' find vector length from point 2 to 3, orient 2-3, tilt 2-3
                CalcOrientTilt(X1, Y1, Z1, x3, Y3, Z1, OrientVal, TiltVal, ZRot, sngLineLen, False)
                ' find real orientation difference between orient 2-3 and baseline orientation
                sngAngle = OrientVal - BaselineOrient
                'find distance of offset
                sngDiffX = sngLineLen * Sin(sngAngle * agiRadians)
                'find new x3 & y3 values
                actX3 = X2 - Sin(BaselineOrient * agiRadians) * sngDiffX
                ' sngDiffX is the perpendicular distance of the third point from the baseline; the
                ' orientation and length are measured from point 1 to point 3 at Z1. Both corners
                ' move by that distance along (-sin, cos) of the baseline. Example: baseline 45°,
                ' length 10 at 75° gives 10·sin30° = 5, so corner 3 is X2 − 3.54, Y2 + 3.54.
                actY3 = Y2 + Cos(BaselineOrient * agiRadians) * sngDiffX
                actZ3 = z3
                actX4 = X1 - Sin(BaselineOrient * agiRadians) * sngDiffX
                actY4 = Y1 + Cos(BaselineOrient * agiRadians) * sngDiffX
                actZ4 = z3
                ' A positive perpendicular distance sets Direction to 1, and zero or negative sets
                ' 0.
                If sngDiffX > 0 Then
                    Direction = 1
                Else
                    Direction = 0
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Reflects a luminaire position, aim point and orientation in the first one or two mirror
    ''' lines. With two mirrors it also produces the image of the first reflection in the second
    ''' mirror. NoMirVal ends at 1 or 3, and the output arrays are 1-based.
    ''' </summary>
    Public Sub ParaMirror(ByRef NoParaMirrors As Short, ByRef ParaMirrorX1 As Double(), ByRef ParaMirrorY1 As Double(), ByRef ParaMirrorX2 As Double(), ByRef ParaMirrorY2 As Double(), ByRef LumX1 As Double, ByRef LumY1 As Double, ByRef LumOrient As Single, ByRef AimX1 As Double, ByRef AimY1 As Double, ByRef NoMirVal As Short, ByRef MirLumX1 As Double(), ByRef MirLumY1 As Double(), ByRef MirOrient As Single(), ByRef MirAimX1 As Double(), ByRef MirAimY1 As Double())
        ' The outputs are redimensioned on every call, so earlier results are discarded. Bound 3
        ' covers the two direct images and the double reflection.
        ReDim MirLumX1(3), MirLumY1(3), MirAimX1(3), MirAimY1(3), MirOrient(3)
        NoMirVal = 0
        ' Mirror inputs are read from index 1. Mirrors after the second match no case below and
        ' add no image.
        For i As Short = 1 To NoParaMirrors
            Dim MirX1 As Double = ParaMirrorX1(i)
            Dim MirY1 As Double = ParaMirrorY1(i)
            Dim MirX2 As Double = ParaMirrorX2(i)
            Dim MirY2 As Double = ParaMirrorY2(i)
            Dim MirorAngle As Single
            ' The mirror line's angle comes from its slope. Vertical and horizontal lines are set
            ' directly to avoid dividing by zero.
            If MirX1 = MirX2 Then
                MirorAngle = 90
            ElseIf MirY1 = MirY2 Then
                MirorAngle = 0
            Else
                MirorAngle = Atan((MirY2 - MirY1) / (MirX2 - MirX1)) * agiDegrees
            End If
            ' Negative slopes are shifted by 180 so the angle lies in 0 to 180.
            If MirorAngle < 0 Then
                MirorAngle = MirorAngle + 180
            End If
            Dim dblXAdj As Double
            Dim dblYAdj As Double
            Dim NewX As Double
            Dim NewY As Double
            Dim dblSlope1 As Double
            Dim dblSlope2 As Double
            Dim X As Double
            Dim Y As Double
            Dim X1 As Double
            Dim Y1 As Double
            Dim MirOrientVal As Single
            ' The angle is stored as 360 plus twice the angle, so a horizontal mirror gives 360
            ' and a vertical mirror gives 540. Those values select the shortcuts below.
            MirorAngle = 360 + (MirorAngle * 2)
            Select Case i
                Case 1
                    NoMirVal = 1
                    X = LumX1
                    Y = LumY1
                    X1 = AimX1
                    Y1 = AimY1
                    MirOrientVal = LumOrient
                    ' Reflected orientation is twice the mirror angle minus the luminaire
                    ' orientation, wrapped once. Example: mirror 45° gives 450, and orientation 30
                    ' gives 420, which wraps to 60.
                    MirOrientVal = MirorAngle - MirOrientVal
                    If MirOrientVal >= 360 Then MirOrientVal = MirOrientVal - 360
                    MirOrient(NoMirVal) = MirOrientVal
                    ' Horizontal and vertical mirrors flip one coordinate about the mirror line. A
                    ' horizontal mirror at y = 2 sends y = 5 to −1.
                    If MirorAngle = 360 Then
                        MirLumX1(NoMirVal) = X
                        MirAimX1(NoMirVal) = X1
                        MirLumY1(NoMirVal) = MirY1 - (Y - MirY1)
                        MirAimY1(NoMirVal) = MirY1 - (Y1 - MirY1)
                    ElseIf MirorAngle = 540 Then
                        MirLumX1(NoMirVal) = MirX1 - (X - MirX1)
                        MirAimX1(NoMirVal) = MirX1 - (X1 - MirX1)
                        MirLumY1(NoMirVal) = Y
                        MirAimY1(NoMirVal) = Y1
                    Else
                        ' Otherwise the foot of the perpendicular from the point to the mirror is
                        ' found, and the point is moved twice that distance. Example: mirror y = x
                        ' and point (2, 0) gives foot (1, 1) and image (0, 2).
                        dblSlope1 = (MirY2 - MirY1) / (MirX2 - MirX1)
                        dblSlope2 = -1 / dblSlope1
                        NewX = (-dblSlope2 * X + dblSlope1 * MirX1 - MirY1 + Y) / (dblSlope1 - dblSlope2)
                        NewY = dblSlope1 * NewX - dblSlope1 * MirX1 + MirY1
                        dblXAdj = NewX - X
                        dblYAdj = NewY - Y
                        MirLumX1(NoMirVal) = NewX + dblXAdj
                        MirLumY1(NoMirVal) = NewY + dblYAdj
                        NewX = (-dblSlope2 * X1 + dblSlope1 * MirX1 - MirY1 + Y1) / (dblSlope1 - dblSlope2)
                        NewY = dblSlope1 * NewX - dblSlope1 * MirX1 + MirY1
                        dblXAdj = NewX - X1
                        dblYAdj = NewY - Y1
                        MirAimX1(NoMirVal) = NewX + dblXAdj
                        MirAimY1(NoMirVal) = NewY + dblYAdj
                    End If
                    ' Image coordinates and orientation are rounded to the system resolution
                    ' before being returned.
                    MirLumX1(NoMirVal) = gfnRoundSysResOverloadD(MirLumX1(NoMirVal))
                    MirLumY1(NoMirVal) = gfnRoundSysResOverloadD(MirLumY1(NoMirVal))
                    MirAimX1(NoMirVal) = gfnRoundSysResOverloadD(MirAimX1(NoMirVal))
                    MirAimY1(NoMirVal) = gfnRoundSysResOverloadD(MirAimY1(NoMirVal))
                    MirOrient(NoMirVal) = gfnRoundSysResOverloadS(MirOrient(NoMirVal))
                ' With a second mirror, its own direct image goes into slot 2, computed from the
                ' original luminaire exactly as in case 1.
                Case 2
                    NoMirVal = 2
                    X = LumX1
                    Y = LumY1
                    X1 = AimX1
                    Y1 = AimY1
                    MirOrientVal = LumOrient
                    MirOrientVal = MirorAngle - MirOrientVal
                    If MirOrientVal >= 360 Then MirOrientVal = MirOrientVal - 360
                    MirOrient(NoMirVal) = MirOrientVal
                    If MirorAngle = 360 Then
                        MirLumX1(NoMirVal) = X
                        MirAimX1(NoMirVal) = X1
                        MirLumY1(NoMirVal) = MirY1 - (Y - MirY1)
                        MirAimY1(NoMirVal) = MirY1 - (Y1 - MirY1)
                    ElseIf MirorAngle = 540 Then
                        MirLumX1(NoMirVal) = MirX1 - (X - MirX1)
                        MirAimX1(NoMirVal) = MirX1 - (X1 - MirX1)
                        MirLumY1(NoMirVal) = Y
                        MirAimY1(NoMirVal) = Y1
                    Else
                        dblSlope1 = (MirY2 - MirY1) / (MirX2 - MirX1)
                        dblSlope2 = -1 / dblSlope1
                        NewX = (-dblSlope2 * X + dblSlope1 * MirX1 - MirY1 + Y) / (dblSlope1 - dblSlope2)
                        NewY = dblSlope1 * NewX - dblSlope1 * MirX1 + MirY1
                        dblXAdj = NewX - X
                        dblYAdj = NewY - Y
                        MirLumX1(NoMirVal) = NewX + dblXAdj
                        MirLumY1(NoMirVal) = NewY + dblYAdj
                        NewX = (-dblSlope2 * X1 + dblSlope1 * MirX1 - MirY1 + Y1) / (dblSlope1 - dblSlope2)
                        NewY = dblSlope1 * NewX - dblSlope1 * MirX1 + MirY1
                        dblXAdj = NewX - X1
                        dblYAdj = NewY - Y1
                        MirAimX1(NoMirVal) = NewX + dblXAdj
                        MirAimY1(NoMirVal) = NewY + dblYAdj
                    End If
                    MirLumX1(NoMirVal) = gfnRoundSysResOverloadD(MirLumX1(NoMirVal))
                    MirLumY1(NoMirVal) = gfnRoundSysResOverloadD(MirLumY1(NoMirVal))
                    MirAimX1(NoMirVal) = gfnRoundSysResOverloadD(MirAimX1(NoMirVal))
                    MirAimY1(NoMirVal) = gfnRoundSysResOverloadD(MirAimY1(NoMirVal))
                    MirOrient(NoMirVal) = gfnRoundSysResOverloadS(MirOrient(NoMirVal))

                    ' Slot 3 reflects the rounded slot-1 image (position, aim and orientation) in
                    ' the second mirror, whose values are still in the Mir variables. This
                    ' ordering depends on slot 1 being filled on the previous iteration.
                    NoMirVal = 3
                    X = MirLumX1(1)
                    Y = MirLumY1(1)
                    X1 = MirAimX1(1)
                    Y1 = MirAimY1(1)
                    MirOrientVal = MirOrient(1)
                    MirOrientVal = MirorAngle - MirOrientVal
                    If MirOrientVal >= 360 Then MirOrientVal = MirOrientVal - 360
                    MirOrient(NoMirVal) = MirOrientVal
                    If MirorAngle = 360 Then
                        MirLumX1(NoMirVal) = X
                        MirAimX1(NoMirVal) = X1
                        MirLumY1(NoMirVal) = MirY1 - (Y - MirY1)
                        MirAimY1(NoMirVal) = MirY1 - (Y1 - MirY1)
                    ElseIf MirorAngle = 540 Then
                        MirLumX1(NoMirVal) = MirX1 - (X - MirX1)
                        MirAimX1(NoMirVal) = MirX1 - (X1 - MirX1)
                        MirLumY1(NoMirVal) = Y
                        MirAimY1(NoMirVal) = Y1
                    Else
                        dblSlope1 = (MirY2 - MirY1) / (MirX2 - MirX1)
                        dblSlope2 = -1 / dblSlope1
                        NewX = (-dblSlope2 * X + dblSlope1 * MirX1 - MirY1 + Y) / (dblSlope1 - dblSlope2)
                        NewY = dblSlope1 * NewX - dblSlope1 * MirX1 + MirY1
                        dblXAdj = NewX - X
                        dblYAdj = NewY - Y
                        MirLumX1(NoMirVal) = NewX + dblXAdj
                        MirLumY1(NoMirVal) = NewY + dblYAdj
                        NewX = (-dblSlope2 * X1 + dblSlope1 * MirX1 - MirY1 + Y1) / (dblSlope1 - dblSlope2)
                        NewY = dblSlope1 * NewX - dblSlope1 * MirX1 + MirY1
                        dblXAdj = NewX - X1
                        dblYAdj = NewY - Y1
                        MirAimX1(NoMirVal) = NewX + dblXAdj
                        MirAimY1(NoMirVal) = NewY + dblYAdj
                    End If
                    MirLumX1(NoMirVal) = gfnRoundSysResOverloadD(MirLumX1(NoMirVal))
                    MirLumY1(NoMirVal) = gfnRoundSysResOverloadD(MirLumY1(NoMirVal))
                    MirAimX1(NoMirVal) = gfnRoundSysResOverloadD(MirAimX1(NoMirVal))
                    MirAimY1(NoMirVal) = gfnRoundSysResOverloadD(MirAimY1(NoMirVal))
                    MirOrient(NoMirVal) = gfnRoundSysResOverloadS(MirOrient(NoMirVal))
            End Select
        Next i
    End Sub

    ''' <summary>
    ''' Reflects one luminaire position, aim point and orientation in a single mirror line, with the
    ''' same math as ParaMirror. Results are not rounded.
    ''' </summary>
    Public Sub MirrorValues(ByRef MirX1 As Double, ByRef MirY1 As Double, ByRef MirX2 As Double, ByRef MirY2 As Double, ByRef LumX1 As Double, ByRef LumY1 As Double, ByRef LumOrient As Single, ByRef AimX1 As Double, ByRef AimY1 As Double, ByRef MirLumX1 As Double, ByRef MirLumY1 As Double, ByRef MirOrient As Single, ByRef MirAimX1 As Double, ByRef MirAimY1 As Double)
        '
        Dim dblXAdj As Double
        Dim dblYAdj As Double
        Dim NewX As Double
        Dim NewY As Double
        Dim dblSlope1 As Double
        Dim dblSlope2 As Double
        Dim X As Double
        Dim Y As Double
        Dim X1 As Double
        Dim Y1 As Double
        Dim MirorAngle As Single
        Dim MirOrientVal As Single

        If MirX1 = MirX2 Then
            MirorAngle = 90
        ElseIf MirY1 = MirY2 Then
            MirorAngle = 0
        Else
            MirorAngle = Atan((MirY2 - MirY1) / (MirX2 - MirX1)) * agiDegrees
        End If
        If MirorAngle < 0 Then
            MirorAngle = MirorAngle + 180
        End If
        MirorAngle = 360 + (MirorAngle * 2)
        X = LumX1
        Y = LumY1
        X1 = AimX1
        Y1 = AimY1
        MirOrientVal = LumOrient
        MirOrientVal = MirorAngle - MirOrientVal
        If MirOrientVal >= 360 Then MirOrientVal = MirOrientVal - 360
        MirOrient = MirOrientVal
        ' 360 marks a horizontal mirror, where only Y is flipped. 540 marks a vertical mirror,
        ' where only X is flipped. Any other angle uses the perpendicular-foot construction.
        If MirorAngle = 360 Then
            MirLumX1 = X
            MirAimX1 = X1
            MirLumY1 = MirY1 - (Y - MirY1)
            MirAimY1 = MirY1 - (Y1 - MirY1)
        ElseIf MirorAngle = 540 Then
            MirLumX1 = MirX1 - (X - MirX1)
            MirAimX1 = MirX1 - (X1 - MirX1)
            MirLumY1 = Y
            MirAimY1 = Y1
        Else
            dblSlope1 = (MirY2 - MirY1) / (MirX2 - MirX1)
            dblSlope2 = -1 / dblSlope1
            NewX = (-dblSlope2 * X + dblSlope1 * MirX1 - MirY1 + Y) / (dblSlope1 - dblSlope2)
            NewY = dblSlope1 * NewX - dblSlope1 * MirX1 + MirY1
            dblXAdj = NewX - X
            dblYAdj = NewY - Y
            MirLumX1 = NewX + dblXAdj
            MirLumY1 = NewY + dblYAdj
            NewX = (-dblSlope2 * X1 + dblSlope1 * MirX1 - MirY1 + Y1) / (dblSlope1 - dblSlope2)
            NewY = dblSlope1 * NewX - dblSlope1 * MirX1 + MirY1
            dblXAdj = NewX - X1
            dblYAdj = NewY - Y1
            MirAimX1 = NewX + dblXAdj
            MirAimY1 = NewY + dblYAdj
        End If
    End Sub

    ''' <summary>
    ''' Converts luminaire dimensions into a box centred on the origin and a shape code in LDType. X
    ''' spans the length and Y the width. Negative values mark round shapes. The ElseIf tests are
    ''' checked in order, and the first match wins.
    ''' </summary>
    Public Sub LuminousBox(ByRef ActLumWidth As Single, ByRef ActLumLength As Single, ByRef ActLumHeight As Single, ByRef LumBoxX1 As Single, ByRef LumBoxY1 As Single, ByRef LumBoxZ1 As Single, ByRef LumBoxX2 As Single, ByRef LumBoxY2 As Single, ByRef LumBoxZ2 As Single, ByRef LDType As Short)
        Dim width As Single
        Dim height As Single
        Dim length As Single

        width = ActLumWidth
        height = ActLumHeight
        length = ActLumLength
        ' Branches that set no code leave LDType at 0.
        LDType = 0
        ' All-zero dimensions are treated as a point, given a small 0.2-unit cube with code 1.
        If width = 0 And height = 0 And length = 0 Then
            LDType = 1
            LumBoxX1 = -0.1
            LumBoxY1 = -0.1
            LumBoxZ1 = -0.1
            LumBoxX2 = 0.1
            LumBoxY2 = 0.1
            LumBoxZ2 = 0.1

        ElseIf width > 0 And length > 0 Then
            'Rectangular Luminary
            If height > 0 Then
                LDType = 3
            Else
                LDType = 2
            End If
            ' xside
            LumBoxX1 = -length / 2 'x1
            ' Rectangular case: width 2, length 4 gives X ±2 and Y ±1. Z is ±height/2, and the
            ' code is 3 when there is a height and 2 when height is 0.
            LumBoxY1 = -width / 2
            LumBoxZ1 = -height / 2
            LumBoxX2 = length / 2 'x2
            LumBoxY2 = width / 2
            LumBoxZ2 = height / 2
        ElseIf width > 0 And length = 0 And height > 0 Then
            'Vertical Luminaire   'Yside
            LDType = 9
            ' With zero length the X extent is 0, leaving a flat Y–Z box with code 9.
            LumBoxX1 = -length / 2
            LumBoxY1 = -width / 2
            LumBoxZ1 = -height / 2
            LumBoxX2 = length / 2
            LumBoxY2 = width / 2
            LumBoxZ2 = height / 2
            'Circular luminaire horizontal or vertical
        ElseIf width < 0 And (length = 0 Or length = width) And height = 0 Then
            ' horizontal circle
            LDType = 4
            ' Negative width with no height is a flat disk of diameter |width|, code 4. Example:
            ' width −3 gives ±1.5 in X and Y, with Z at 0.
            width = Abs(width)
            LumBoxX1 = -width / 2
            LumBoxY1 = -width / 2
            LumBoxZ1 = 0
            LumBoxX2 = width / 2
            LumBoxY2 = width / 2
            LumBoxZ2 = 0
        ElseIf width < 0 And (length = width Or (length = 0 And height <> width)) And height < 0 Then
            'sphere; zero length with the height equal to the width is the vertical circle below
            LDType = 6
            ' Sphere, code 6: a cube of side |width|, e.g. width −2 gives ±1 on every axis. Zero
            ' length with height equal to width fails this test and reaches the code 7 case below.
            width = Abs(width)
            LumBoxX1 = -width / 2
            LumBoxY1 = -width / 2
            LumBoxZ1 = -width / 2
            LumBoxX2 = width / 2
            LumBoxY2 = width / 2
            LumBoxZ2 = width / 2
        ElseIf width < 0 And (length = 0 Or length = width) And height > 0 Then
            ' cylinders - vertical
            LDType = 5
            ' Vertical cylinder, code 5: diameter |width| in X and Y, and positive height along Z.
            width = Abs(width)
            LumBoxX1 = -width / 2
            LumBoxY1 = -width / 2
            LumBoxZ1 = -height / 2
            LumBoxX2 = width / 2
            LumBoxY2 = width / 2
            LumBoxZ2 = height / 2
        ElseIf (width = 0 Or width = height) And length > 0 And height < 0 Then
            'Xside
            LDType = 8
            ' Code 8: length along X, with |height| as the cross-section in Y and Z. Example:
            ' length 5, height −1 gives X ±2.5 and Y, Z ±0.5.
            height = Abs(height)
            LumBoxX1 = -length / 2
            LumBoxY1 = -height / 2
            LumBoxZ1 = -height / 2
            LumBoxX2 = length / 2
            LumBoxY2 = height / 2
            LumBoxZ2 = height / 2

        ElseIf width > 0 And (length = 0 Or length = height) And height < 0 Then  'Yside
            ' Width along Y, with |height| as the extent in both X and Z. No code is assigned
            ' here.
            height = Abs(height)
            LumBoxX1 = -height / 2
            LumBoxY1 = -width / 2
            LumBoxZ1 = -height / 2
            LumBoxX2 = height / 2
            LumBoxY2 = width / 2
            LumBoxZ2 = height / 2
        ElseIf width < 0 And length > 0 Then
            ' Negative width with positive length: absolute values are used on each axis, with
            ' length along X. No code is assigned.
            width = Abs(width)
            height = Abs(height)
            LumBoxX1 = -length / 2
            LumBoxY1 = -width / 2
            LumBoxZ1 = -height / 2
            LumBoxX2 = length / 2
            LumBoxY2 = width / 2
            LumBoxZ2 = height / 2
        ElseIf width > 0 And length < 0 Then
            ' Negative length swaps the axes, putting width along X and |length| along Y. No code
            ' is assigned.
            length = Abs(length)
            height = Abs(height)
            LumBoxX1 = -width / 2
            LumBoxY1 = -length / 2
            LumBoxZ1 = -height / 2
            LumBoxX2 = width / 2
            LumBoxY2 = length / 2
            LumBoxZ2 = height / 2
        ElseIf width < 0 And length > 0 And height < 0 Then
            ' Absolute values are used, with length along X and width along Y. No code is
            ' assigned.
            width = Abs(width)
            height = Abs(height)
            LumBoxX1 = -length / 2
            LumBoxY1 = -width / 2
            LumBoxZ1 = -height / 2
            LumBoxX2 = length / 2
            LumBoxY2 = width / 2
            LumBoxZ2 = height / 2
        ElseIf width > 0 And length < 0 And height < 0 Then
            ' Same axis swap as the negative-length case above, with |length| along Y. No code is
            ' assigned.
            length = Abs(length)
            height = Abs(height)
            LumBoxX1 = -width / 2
            LumBoxY1 = -length / 2
            LumBoxZ1 = -height / 2
            LumBoxX2 = width / 2
            LumBoxY2 = length / 2
            LumBoxZ2 = height / 2

        ElseIf width < 0 And length = 0 And height = width Then 'Yside
            LDType = 7
            ' Code 7: zero length with equal negative width and height, e.g. −3 and −3, gives X 0
            ' and Y, Z ±1.5.
            width = Abs(width)
            height = Abs(height)
            LumBoxX1 = -length / 2
            LumBoxY1 = -width / 2
            LumBoxZ1 = -height / 2
            LumBoxX2 = length / 2
            LumBoxY2 = width / 2
            LumBoxZ2 = height / 2
        End If
    End Sub

    ''' <summary>
    ''' Disposal flag for the IDisposable pattern the class declares.
    ''' </summary>
    Private disposedValue As Boolean

End Class
