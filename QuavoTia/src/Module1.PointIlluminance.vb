Option Strict Off
Option Explicit On

Imports System.Math

Partial Module Module1

    '-----------------------------------------------------------------------------------
    '
    ' NAME: Module-level general lighting declarations
    '
    ' DESCRIPTION:  Global and local declarations used to support the general
    '               lighting design calculation algorithms.
    '
    '-----------------------------------------------------------------------------------

    'the location of the luminaire
    'the current orientation of the luminaire
    'the current tilt of the luminaire
    'the x direction cosine of the lum. light path
    'the y direction cosine of the lum. light path
    'the z direction cosine of the lum. light path

    '
    '-------------------------------------------------------------------------------
    '
    '  NAME: gsbConvertPhotoFileTemp
    '
    ' PURPOSE: This procedure reconfigures photometric files that are stored in
    '          ellipsoidal format into the conventional polar format.
    '
    ' RECEIVES:   LatConvert    Horizontal Angle parameters - types SEP 2 is for
    '                           a step option, 3 Fin values and 3 Fin Steps
    '             VertConvert   Vertical Angle parameters - types SEP 2 is for
    '                           a step option, 3 Fin values and 3 Fin Steps
    '             ConvertType   Statement if it is an ellipsoidal type photometric
    '                           file = 1, NOT = 0
    '
    ' RETURNS:    Standard conventional Photometric
    '
    '-------------------------------------------------------------------------------
    '
    Public Sub gsbConvertPhotoFileTemp(ByRef LatConvert As String, _
                                           ByRef VertConvert As String, _
                                           ByRef ConvertType As Short, _
                                           ByRef NumberofVertAngles As Integer, _
                                           ByRef NumberofHorAngles As Integer, _
                                           ByRef VertAngles() As Single, _
                                           ByRef HorAngles() As Single, _
                                           ByRef Candela(,) As Double)

        ' Reads the source table from the module fields (ginNumberofHorAngles,
        ' ginNumberofVertAngles, gdbCandela), not from the Candela argument. The new table is
        ' returned through the ByRef arguments.
        Dim dbIntensity As Double

        Dim dbCandelaNew() As Double
        Dim dbX_y_z() As Double
        Dim dbZ_a() As Double
        Dim dbY_b() As Double
        Dim PointY As Double
        Dim PointZ As Double
        Dim PointX As Double

        Dim nStepX0() As Single
        Dim NumbCntX As Short
        Dim nStepY() As Single
        Dim nStepX() As Single
        Dim nUnExpY() As Single
        Dim nUnExpX() As Single
        Dim nExpY() As Single
        Dim nExpX() As Single
        Dim nHorAngles() As Single
        Dim nVertAngles() As Single

        Dim TempCount As Short
        Dim iRoundnew As Integer
        TempCount = 0

        Dim nBanksh As Short
        Dim nBanksv As Short
        Dim nAngStp As Single

        ' Finds the most decimal places shown by any source value, capped at 7, so converted
        ' values are rounded to the same precision at the end. Example: 12.5 and 3.125 give 3.
        For nBanksh = 1 To ginNumberofHorAngles

            For nBanksv = 1 To ginNumberofVertAngles
                Dim tempstriCenv As String
                tempstriCenv = ToInvariantString(gdbCandela(nBanksh, nBanksv), "R")
                Dim istrLen As Short
                istrLen = InStr(tempstriCenv, ".")
                Dim iRound As Short
                If istrLen > 0 Then
                    iRound = Len(tempstriCenv) - istrLen
                Else
                    iRound = 0
                End If
                If iRound > TempCount Then
                    TempCount = iRound
                End If

            Next 'nBnks

        Next nBanksh

        If TempCount > 7 Then
            TempCount = 7
        End If

        '-------- Manipulate each row in the matrix or band --------

        Dim NumberHorSteps As Integer
        NumberHorSteps = 0
        Dim NumberVerSteps As Integer

        Dim I As Integer
        Dim j As Integer
        Dim NStepY0 As Integer

        ' Each range arrives as a triple of start, end and step.
        gsbBreakup(LatConvert, nStepX0, NumbCntX)
        NStepY0 = NumbCntX / 3 '3 positions for each point


        ReDim nUnExpX(NStepY0)
        ReDim nExpX(NStepY0)
        ReDim nStepX(NStepY0)

        I = 0
        For j = 1 To NumbCntX Step 3
            I = I + 1
            nUnExpX(I) = nStepX0(j)
            nExpX(I) = nStepX0(j + 1)
            nStepX(I) = nStepX0(j + 2)
            ' The angle count per range is (end - start)/step + 1, e.g. 0 to 90 by 10 gives 10.
            ' The generating loop below must produce the same count, so end - start should be a
            ' whole number of steps. A range that starts where the previous one ended repeats that
            ' angle: 0 to 90 and 90 to 180 by 10 give 20 entries with 90 twice.
            NumberHorSteps = NumberHorSteps + ((nExpX(I) - nUnExpX(I)) / nStepX(I) + 1)
        Next j

        ReDim nHorAngles(NumberHorSteps)

        '------------------------- build array and store values ----------------------------
        I = 0
        For j = 1 To NStepY0

            nAngStp = gfnRoundSysResOverloadS(nUnExpX(j))
            Do

                I = I + 1
                nHorAngles(I) = nAngStp
                ' The running angle passes through gfnRoundSysResOverloadS after each step, so the
                ' end test compares the rounded sum. The Do loop always stores the start angle,
                ' even when it is beyond the end.
                nAngStp = gfnRoundSysResOverloadS((nAngStp + nStepX(j)))

            Loop Until nAngStp > nExpX(j)
            '------------------------- build array and store values ----------------------------

        Next 'j


        '******************************************************************************************
        '                         Create Angle Range for the Photo File                               *
        '******************************************************************************************

        '------- Manipulate angle terms.  Create array of values
        gsbBreakup(VertConvert, nStepX0, NumbCntX)
        NStepY0 = NumbCntX / 3 '3 positions for each point

        ReDim nUnExpY(NStepY0)
        ReDim nExpY(NStepY0)
        ReDim nStepY(NStepY0)
        I = 0
        For j = 1 To NumbCntX Step 3
            I = I + 1
            nUnExpY(I) = nStepX0(j)
            nExpY(I) = nStepX0(j + 1)
            nStepY(I) = nStepX0(j + 2)
            NumberVerSteps = NumberVerSteps + ((nExpY(I) - nUnExpY(I)) / nStepY(I) + 1)


        Next j

        ReDim nVertAngles(NumberVerSteps)

        'put into nVertAngles array
        I = 0
        For j = 1 To NStepY0
            nAngStp = gfnRoundSysResOverloadS(nUnExpY(j))
            Do
                I = I + 1
                nVertAngles(I) = nAngStp
                nAngStp = gfnRoundSysResOverloadS((nAngStp + nStepY(j)))
            Loop Until nAngStp > nExpY(j)
        Next j

        '*******************************************************************

        ' for the above value is calculate the candela input at the test
        ' location

        Dim N As Integer
        ' One entry per (horizontal, vertical) pair, with horizontal outer and vertical inner, so
        ' the entry index is (I - 1)·NumberVerSteps + j. The unpacking at the end walks the same
        ' order. Index 0 is unused.
        N = NumberVerSteps * NumberHorSteps
        ReDim dbY_b(N)
        ReDim dbZ_a(N)
        ReDim dbX_y_z(N)
        ReDim dbCandelaNew(N)

        Dim cntr As Integer
        cntr = 1

        For I = 1 To NumberHorSteps
            For j = 1 To NumberVerSteps
                '--- take each possible point
                Dim tanx As Single
                Dim tany As Single
                tanx = nHorAngles(I)
                tany = nVertAngles(j)

                ' For ellipsoidal input, -90 and 90 are nudged to -89.99 and 89.99 because tan 90
                ' is unbounded. The point is then (tan v, -tan h/cos v, 0). Example: h = 0, v = 45
                ' gives (1, 0, 0).
                If ConvertType = 1 Then
                    'if the type is Ellipsoidal then handle the degree of direction in the 
                    'convert file is manipulated to put it back into polar form
                    If tany = 90 Then
                        tany = 89.99
                    ElseIf tany = -90 Then
                        tany = -89.99
                    End If
                    If tanx = 90 Then
                        tanx = 89.99
                    ElseIf tanx = -90 Then
                        tanx = -89.99
                    End If

                    tany = tany * agiRadians
                    tanx = tanx * agiRadians

                    dbY_b(cntr) = Math.Tan(tany)
                    dbZ_a(cntr) = -Math.Tan(tanx) / Math.Cos(tany)
                    dbX_y_z(cntr) = 0

                Else 'for photometric
                    ' For polar input below 90 the point is (cos h·tan v, sin h·tan v, 0), one
                    ' unit below the luminaire placed at z = 1, so it lies v from straight down.
                    ' Example: h = 0, v = 45 gives (1, 0, 0). At exactly 90 the direction itself
                    ' is used with third value 1. Above 90 the signs flip and the third value is
                    ' 2.
                    Select Case tany
                        Case 90
                            tanx = tanx * agiRadians

                            dbY_b(cntr) = Math.Cos(tanx)
                            dbZ_a(cntr) = Math.Sin(tanx)
                            dbX_y_z(cntr) = 1
                        Case Is > 90
                            tany = tany * agiRadians
                            tanx = tanx * agiRadians

                            dbY_b(cntr) = -(Math.Cos(tanx) * Math.Tan(tany))
                            dbZ_a(cntr) = -(Math.Sin(tanx) * Math.Tan(tany))
                            dbX_y_z(cntr) = 2
                        Case Else
                            tany = tany * agiRadians
                            tanx = tanx * agiRadians

                            dbY_b(cntr) = Math.Cos(tanx) * Math.Tan(tany)
                            dbZ_a(cntr) = Math.Sin(tanx) * Math.Tan(tany)
                            dbX_y_z(cntr) = 0
                    End Select
                    'create x_y_z which is point in space employing the
                    'dbY_b divisor for the point description ie, y = ZXD/Db to
                End If
                cntr = cntr + 1
            Next
        Next


        ' Unit factors, so the lookup returns raw table intensity.
        gsnLuminaireFactor = 1
        gsnTiltFactor = 1
        gsnUnitsFactor = 1

        Dim LumX As Double
        LumX = 0.0#
        Dim LumY As Double
        LumY = 0.0#
        Dim LumZ As Double
        ' The luminaire sits at (0, 0, 1) and is unaimed. The points built above assume this
        ' height of one.
        LumZ = 1.0#

        Dim MtrOrint As Single
        MtrOrint = 0
        Dim MrtTilt As Single
        MrtTilt = 0
        Dim MrtOrintOld As Single
        MrtOrintOld = 0
        Dim MrtTiltOld As Single
        MrtTiltOld = 0

        gsbLuminaireLocation(LumX, LumY, LumZ, MtrOrint, MrtTilt, MrtOrintOld, MrtTiltOld, 1)


        For cntr = 1 To N

            PointX = dbY_b(cntr)
            PointY = dbZ_a(cntr)
            PointZ = dbX_y_z(cntr)

            Dim CalcPtnTilth As Single
            Dim CalcPtnTiltv As Single
            Dim Revtilt As Boolean
            Dim RevTiltOld As Boolean


            ' The third value doubles as a flag. 0 aims straight down (orient 0, tilt 0), 2 aims
            ' at tilt 180, and anything else passes -99 for both, the non-directional marker used
            ' by the point routines.
            If PointZ = 0 Then
                CalcPtnTilth = 0
                CalcPtnTiltv = 0
            ElseIf PointZ = 2 Then
                CalcPtnTilth = 0
                CalcPtnTiltv = 180
            Else
                CalcPtnTilth = -99
                CalcPtnTiltv = -99
            End If


            'dbIntensity gathers the uncorrected luminaire
            'intensity for this one polar point
            dbIntensity = 0
            Revtilt = False
            RevTiltOld = False
            gfnCalcPtxPt(PointX, PointY, PointZ, CalcPtnTilth, CalcPtnTiltv, _
                              dbIntensity, Revtilt, RevTiltOld)
            dbCandelaNew(cntr) = dbCandelaNew(cntr) + dbIntensity
        Next

        NumberofVertAngles = NumberVerSteps
        NumberofHorAngles = NumberHorSteps


        ReDim VertAngles(NumberofVertAngles)
        ReDim HorAngles(NumberofHorAngles)
        ' The output arrays are rebuilt 1-based with index 0 unused. Candela keeps the
        ' (horizontal, vertical) order of gdbCandela.
        ReDim Candela(NumberofHorAngles, NumberofVertAngles)

        For j = 1 To NumberofVertAngles
            VertAngles(j) = nVertAngles(j)
        Next j

        For I = 1 To NumberofHorAngles
            HorAngles(I) = nHorAngles(I)
        Next I

        iRoundnew = 1
        For I = 1 To NumberofHorAngles
            For j = 1 To NumberofVertAngles
                ' Rounded to the decimal count found in the source table.
                Candela(I, j) = gfnRoundOverloadD(dbCandelaNew(iRoundnew), TempCount)
                iRoundnew = iRoundnew + 1
            Next
        Next


    End Sub

    ''' <summary>
    ''' Sets the units, the distance limit and the cut-off factor for the point routines. Feet
    ''' coordinates give footcandles and metres give lux, so gsnUnitsFactor converts to the wanted
    ''' unit.
    ''' </summary>
    Public Sub gsbInitPTxPt(ByRef DisplayUnits As Short, ByRef NumericUnits As Short, ByRef LimitVal As Single)
        ginDisplayUnits = DisplayUnits
        ginNumericUnits = NumericUnits
        gsnLimitVal = LimitVal
        If DisplayUnits = agiFeet Or DisplayUnits = agiFeetInches Then
            If NumericUnits = agiLux Then gsnUnitsFactor = 10.76 Else gsnUnitsFactor = 1
        Else
            If NumericUnits = agiFc Then gsnUnitsFactor = 1 / 10.76 Else gsnUnitsFactor = 1
        End If
        gsnCurMtrOrient = -999
        gsnCurMtrTilt = -999
        gdbLumLimitFactor = gdbLumMaxCd * gsnLuminaireFactor * gsnTiltFactor * gsnUnitsFactor
    End Sub

    ''' <summary>
    ''' Places the luminaire and builds its photometric axes in global coordinates: Xp is C0, Yp is
    ''' C90 and Zp is up, so -Zp is nadir. The axes are turned by Rz(Orient)·R(Tilt)·Rx(Roll)·
    ''' Rz(Spin), where Tilt tips the nadir toward the Orient azimuth.
    ''' </summary>
    Public Sub gsbLuminaireLocation(ByRef LumX As Double, ByRef LumY As Double, ByRef LumZ As Double, ByRef Orient As Single, ByRef Tilt As Single, ByRef Roll As Single, ByRef Spin As Single, ByRef TiltFactor As Single)
        Dim Axis(3, 3) As Double
        Dim I, J As Short
        Dim X, Y, Z, T As Double
        Dim CosS, SinS, CosR, SinR, CosT, SinT, CosO, SinO As Double

        gdbLumX = LumX
        gdbLumY = LumY
        gdbLumZ = LumZ
        gsnTiltFactor = TiltFactor
        CosS = Cos(Spin * agiRadians) : SinS = Sin(Spin * agiRadians)
        CosR = Cos(Roll * agiRadians) : SinR = Sin(Roll * agiRadians)
        CosT = Cos(Tilt * agiRadians) : SinT = Sin(Tilt * agiRadians)
        CosO = Cos(Orient * agiRadians) : SinO = Sin(Orient * agiRadians)
        For I = 1 To 3
            X = 0 : Y = 0 : Z = 0
            If I = 1 Then X = 1 Else If I = 2 Then Y = 1 Else Z = 1
            T = X * CosS - Y * SinS : Y = X * SinS + Y * CosS : X = T      'spin about own vertical
            T = Y * CosR - Z * SinR : Z = Y * SinR + Z * CosR : Y = T      'roll about own X axis
            T = X * CosT - Z * SinT : Z = X * SinT + Z * CosT : X = T      'tilt nadir toward +X
            T = X * CosO - Y * SinO : Y = X * SinO + Y * CosO : X = T      'orient about global Z
            Axis(I, 1) = X : Axis(I, 2) = Y : Axis(I, 3) = Z
            ' agiRadians is truncated, so cos 90 is not exactly 0.
            For J = 1 To 3
                If Abs(Axis(I, J)) < 0.000000001 Then Axis(I, J) = 0
            Next J
        Next I
        gdbXpXc = Axis(1, 1) : gdbXpYc = Axis(1, 2) : gdbXpZc = Axis(1, 3)
        gdbYpXc = Axis(2, 1) : gdbYpYc = Axis(2, 2) : gdbYpZc = Axis(2, 3)
        gdbZpXc = Axis(3, 1) : gdbZpYc = Axis(3, 2) : gdbZpZc = Axis(3, 3)
        gsnCurMtrOrient = -999
        gsnCurMtrTilt = -999
        gdbLumLimitFactor = gdbLumMaxCd * gsnLuminaireFactor * gsnTiltFactor * gsnUnitsFactor
    End Sub

    ''' <summary>
    ''' Returns I·cos/d² at the point, the plain sibling of gfnCalcPtxPtNoCosCorrection, with the
    ''' same arguments and module state. CandelaValue is also an output and is zeroed on every
    ''' early exit.
    ''' </summary>
    Public Function gfnCalcPtxPt(ByRef PtX As Double, _
                                 ByRef PtY As Double, _
                                 ByRef PtZ As Double, _
                                 ByRef MtrOrient As Single, _
                                 ByRef MtrTilt As Single, _
                                 Optional ByRef CandelaValue As Double = 0, _
                                 Optional ByRef CdValSet As Boolean = False, _
                                 Optional ByRef NoRounding As Boolean = False) As Single
        Dim PtntX, PtntY, PtntZ, MvrLngth As Double
        Dim CosineICorrection, candelai, intenc As Double
        Dim VcplanHz, VcplanVl, Zip As Double
        Dim CalcPtnTilth, CalcPtnTiltv As Single

        PtntX = PtX - gdbLumX
        PtntY = PtY - gdbLumY
        PtntZ = PtZ - gdbLumZ
        MvrLngth = Sqrt((PtntX * PtntX) + (PtntY * PtntY) + (PtntZ * PtntZ))
        If MvrLngth = 0# Then
            CandelaValue = 0
            Exit Function
        End If

        ' Meter direction as in gfnCalcPtxPtNoCosCorrection: (cos O·sin T, sin O·sin T, -cos T).
        If (MtrOrient = -99.0#) And (MtrTilt = -99.0#) Then
            CosineICorrection = 1
        Else
            If (MtrOrient <> gsnCurMtrOrient) Or (MtrTilt <> gsnCurMtrTilt) Then
                gdbCurXVect = Sin((450 - MtrOrient) * agiRadians) * Sin(MtrTilt * agiRadians)
                gdbCurYVect = Cos((450 - MtrOrient) * agiRadians) * Sin(MtrTilt * agiRadians)
                gdbCurZVect = Cos(agiPI - MtrTilt * agiRadians)
                gsnCurMtrOrient = MtrOrient
                gsnCurMtrTilt = MtrTilt
            End If
            CosineICorrection = (gdbCurXVect * PtntX + gdbCurYVect * PtntY + gdbCurZVect * PtntZ) / MvrLngth
            If CosineICorrection <= 0.0# Then
                CandelaValue = 0
                Exit Function
            End If
        End If

        If ((gsnLimitVal > 0.0#) AndAlso ((MvrLngth * MvrLngth) > (((gdbLumLimitFactor * CosineICorrection) / gsnLimitVal)))) Then
            CandelaValue = 0
            Exit Function
        End If

        If CdValSet Then
            candelai = CandelaValue
            gsnLuminaireFactor = 1.0#
            gsnTiltFactor = 1.0#
        Else
            ' Horizontal angle counter-clockwise from Xp toward Yp, vertical angle from nadir.
            VcplanHz = PtntX * gdbXpXc + PtntY * gdbXpYc + PtntZ * gdbXpZc
            VcplanVl = PtntX * gdbYpXc + PtntY * gdbYpYc + PtntZ * gdbYpZc
            Zip = PtntX * gdbZpXc + PtntY * gdbZpYc + PtntZ * gdbZpZc
            CalcPtnTilth = Atan2(VcplanVl, VcplanHz) * agiDegrees
            If CalcPtnTilth < 0 Then CalcPtnTilth = CalcPtnTilth + 360
            If CalcPtnTilth >= 360 Then CalcPtnTilth = CalcPtnTilth - 360
            CalcPtnTiltv = Atan2(Sqrt(VcplanHz * VcplanHz + VcplanVl * VcplanVl), -Zip) * agiDegrees
            candelai = gfnCandelaValue(CalcPtnTiltv, CalcPtnTilth)
        End If

        candelai = candelai * gsnLuminaireFactor * gsnTiltFactor * gsnUnitsFactor
        CandelaValue = candelai
        intenc = (candelai * CosineICorrection) / (MvrLngth * MvrLngth)
        If NoRounding = True Then
            gfnCalcPtxPt = intenc
        Else
            gfnCalcPtxPt = gfnRoundSysResCalcPts(intenc)
        End If
    End Function

    ''' <summary>
    ''' Returns I/d² at the point as Single. It uses the module fields for the luminaire position,
    ''' local axes, table and factors. CandelaValue is also an output and is zeroed on every early
    ''' exit.
    ''' </summary>
    Public Function gfnCalcPtxPtNoCosCorrection(ByRef PtX As Double, _
                                                ByRef PtY As Double, _
                                                ByRef PtZ As Double, _
                                                ByRef MtrOrient As Single, _
                                                ByRef MtrTilt As Single, _
                                                Optional ByRef CandelaValue As Double = 0, _
                                                Optional ByRef CdValSet As Boolean = False, _
                                                Optional ByRef NoRounding As Boolean = False) As Single

        '-----------------------------------------------------------------------------------
        '
        ' NAME: gfnCalcPtxPtNoCosCorrection                                   
        '
        ' PURPOSE: Calculates the non-rounded illuminance receiveed at a point by a
        '          directional or nondirectional luminaire. Created for bug 2407 by 
        '          Adding a do not round option to the light path point to point 
        '          calcualtion routine can be used in detector cells calculations 
        '          where the higher precision in needed. This function will return
        '          a number to 4 decimal points of precision inlcuding the value
        '          returned for rounded candela values and the area of a detector
        '          cell.
        '
        ' RECEIVES: PtX, PtY, PtZ  -  Location of point for which to compute the 
        '                             illuminance.
        '           MtrTilt        -  Direction that source is pointing:
        '                             - -90 to 360 = vertical tilt direction in
        '                                            degrees.
        '                             - -99 = the source is not directional.
        '           MtrOrient      -  Direction that source is pointing:
        '                             - -99 = source not directional
        '                             - any other value between 0 and 360 = 
        '                                   horizontal aiming direction in degrees from
        '                                   atan (x/y) in the standard AGl convention.
        '           CandelaValue   -  The intensity of the luminaire.
        '           CdVslSet       -  Does the luminaire table return candelas? This is 
        '                             could be a problem for IES tapes which have 
        '                             candelas split by 1/2 betweeen the flux files (lud
        '                             files). Since the luminaire table returns candelas
        '                             compute a factor to multiply the current ges 
        '                             (or lud) file by.
        '           NoRounding     -  Should the results be rounded to conform be for
        '                             photometric report? This then could not be used 
        '                             for detector cell reports for which we would want
        '                             higher levels of precision. This option is being 
        '                             provided by for us by IES tapes.
        '
        ' RETURNS: The illuminance receivd at the point.
        '
        '-----------------------------------------------------------------------------------
        '

        'Declare variables
        '
        Dim CosineICorrection As Double
        Dim inttilt As Double
        Dim intOrient As Double
        Dim MvrLngth As Double
        Dim candelai As Double
        Dim PtntX As Double
        Dim PtntY As Double
        Dim PtntZ As Double
        Dim Zip As Double
        Dim Xis, Yis, Zis As Double
        Dim Xi3, Yi3, Zi3 As Double
        Dim VcplanHz As Double
        Dim VcplanVl As Double
        Dim CalcPtnTilth As Single
        Dim CalcPtnTiltv As Single
        Dim lrHVal As Single
        Dim lrVVal As Single
        Dim rdbV1 As Double
        Dim rdbV2 As Double
        Dim intenc As Double

        '
        ' Calculate vector for a point that is in a plane perpendicular to (orthogonal to)
        '   the current point. Since gdbZpXc, gdbZpYc, and gdbZpZc are all quantities that
        '   are set for this point by gsbCalcSetupDependent, the numbers below are N, O, and P.
        '   (l, m, and n in Cartesian equation for a plane: Ax + By + Cz + D = 0)
        '
        PtntX = PtX - gdbLumX
        PtntY = PtY - gdbLumY
        PtntZ = PtZ - gdbLumZ
        MvrLngth = System.Math.Sqrt((PtntX * PtntX) + (PtntY * PtntY) + (PtntZ * PtntZ))


        '******************************************************************************
        '******************************************************************************
        '
        '       Step 1:  Can we skip this point entirely?
        '
        '******************************************************************************
        '******************************************************************************
        '----------------------------------------------------------------------------
        '  If a point being evaluated is at the exact location of the luminaire, we
        '  won't be able to calculate anything for it.
        '----------------------------------------------------------------------------
        '
        If MvrLngth = 0# Then
            ' A point at the luminaire has no direction, and the normalising below would divide by
            ' zero.
            gfnCalcPtxPtNoCosCorrection = 0
            CandelaValue = 0
            Exit Function
        End If


        '----------------------------------------------------------------------------
        ' If the vector from the luminaire to the calculation point is directed
        ' at more than 90 degrees away from the direction that the luminaire is
        ' pointed in, then we can skip this point. The cosine of the angle between 
        ' the two vectors would be negative, so any luminous intensity in the direction
        ' of the point would also have to be negative. No luminaire can produce negative
        ' intensity.
        '----------------------------------------------------------------------------
        '
        If Not ((MtrOrient = -99.0#) And (MtrTilt = -99.0#)) Then
            '
            ' Find x, y, and z coordinates of point vector
            '
            If (MtrOrient = gsnCurMtrOrient) And (MtrTilt = gsnCurMtrTilt) Then
                Xis = gdbCurXVect
                Yis = gdbCurYVect
                Zis = gdbCurZVect
            Else
                ' inttilt holds the orientation and intOrient the tilt. Since sin(450° - O) = cos
                ' O and cos(450° - O) = sin O, the aim vector is (cos O·sin T, sin O·sin T, -cos
                ' T), so tilt 0 points straight down. Example: O = 0, T = 90 gives (1, 0, 0).
                inttilt = (450 - MtrOrient) * agiRadians
                intOrient = MtrTilt * agiRadians
                Xis = System.Math.Sin(inttilt) * System.Math.Sin(intOrient)
                Yis = System.Math.Cos(inttilt) * System.Math.Sin(intOrient)
                Zis = System.Math.Cos(agiPI - intOrient)
                gsnCurMtrOrient = MtrOrient
                gsnCurMtrTilt = MtrTilt
                gdbCurXVect = Xis
                gdbCurYVect = Yis
                gdbCurZVect = Zis
            End If
            '
            ' Calculate Cosine of angle of incidence
            '
            Xi3 = PtntX / MvrLngth
            Yi3 = PtntY / MvrLngth
            Zi3 = PtntZ / MvrLngth
            CosineICorrection = (Xis * Xi3) + (Yis * Yi3) + (Zis * Zi3)
            ' Zero or less means the point is on or behind the plane facing the aim, so it gets no
            ' light. CandelaValue is cleared too, since it is an output.
            If CosineICorrection <= 0.0# Then
                CandelaValue = 0
                gfnCalcPtxPtNoCosCorrection = 0
                Exit Function
            End If
        Else
            CosineICorrection = 1
        End If

        ' The cosine computed above is used only to reject points behind the aim. Forcing it to 1
        ' here means the distance limit below ignores the aim, and the result is plain I/d² with
        ' no incidence factor.
        CosineICorrection = 1


        '******************************************************************************
        '******************************************************************************
        '
        '       Step 2:  Does the calculation point lie beyond the limited
        '                distance value for the luminaire?
        '
        '******************************************************************************
        '******************************************************************************
        '
        If ((gsnLimitVal > 0.0#) AndAlso ((MvrLngth * MvrLngth) > (((gdbLumLimitFactor * CosineICorrection) / gsnLimitVal)))) Then
            CandelaValue = 0
            gfnCalcPtxPtNoCosCorrection = 0
            Exit Function
        End If

        '******************************************************************************
        '******************************************************************************
        '
        '       Step 3:  Compute the Intensity value
        '
        '******************************************************************************
        '******************************************************************************
        '
        '------------------------------------------
        ' Is the luminaire emitting light at all?
        '------------------------------------------
        '
        If CdValSet Then
            '
            ' the luminaire table sets the candela value
            '
            candelai = CandelaValue
            gsnLuminaireFactor = 1.0#
            gsnTiltFactor = 1.0#
        Else
            '
            ' candelaValues are not in the luminaire table
            ' Calculate V plane horizontal and vertical point
            '
            VcplanHz = PtntX * gdbXpXc + PtntY * gdbXpYc + PtntZ * gdbXpZc
            VcplanVl = PtntX * gdbYpXc + PtntY * gdbYpYc + PtntZ * gdbYpZc
            Zip = PtntX * gdbZpXc + PtntY * gdbZpYc + PtntZ * gdbZpZc
            '
            ' Use this formula - tan(vh) = opposite / adjacent
            ' to derive the vh = arctan (opposite / adjacent)
            ' that would be:
            ' vh = arctan (vcplanVl / vcplanHz)
            '
            ' Set angular orientation (Use Degrees not Radians)
            '
            If VcplanHz = 0.0# And VcplanVl = 0.0# Then
                If Zip <= 0.0# Then
                    CalcPtnTilth = 0
                    CalcPtnTiltv = 0
                ElseIf Zip > 0.0# Then
                    CalcPtnTilth = 0
                    CalcPtnTiltv = 180
                End If
            Else
                If VcplanHz = 0.0# Then
                    If VcplanVl > 0.0# Then
                        CalcPtnTilth = 90
                    Else
                        CalcPtnTilth = 270
                    End If
                Else
                    '
                    ' HorizontalAngle = Arctangent(VcplanVl / VcplanHz)
                    '
                    CalcPtnTilth = Atan(VcplanVl / VcplanHz) * agiDegrees
                    If VcplanHz < 0.0# And VcplanVl >= 0.0# Then
                        '
                        ' In Quadrant 2
                        '
                        CalcPtnTilth = 180 + CalcPtnTilth
                    ElseIf VcplanHz < 0.0# And VcplanVl < 0.0# Then
                        '
                        ' In Quadrant 3
                        '
                        CalcPtnTilth = 180 + CalcPtnTilth
                    ElseIf VcplanHz >= 0.0# And VcplanVl < 0.0# Then
                        '
                        ' In Quadrant 4
                        '
                        CalcPtnTilth = 360 + CalcPtnTilth
                    End If
                End If

                If Zip = 0.0# Then
                    CalcPtnTiltv = 90
                Else
                    '
                    ' Vertical Angle = Arctangent(lrVPlane/(-Orientation?Point))
                    '
                    CalcPtnTiltv = Atan(System.Math.Sqrt((VcplanHz * VcplanHz) + (VcplanVl * VcplanVl)) / (-Zip)) * agiDegrees
                    If CalcPtnTiltv < 0.0# Then
                        CalcPtnTiltv = 180 + CalcPtnTiltv
                    End If
                End If

            End If

            '
            ' Make sure H angle less than 360 degrees
            '
            If CalcPtnTilth >= 360.0# Then
                CalcPtnTilth = CalcPtnTilth - 360
            End If

            '
            ' Gather the arrays for the current photometry (max and min photometry )
            '
            Select Case ginPhotoType
                Case 1
                    ' The last horizontal angle tells the table's symmetry. Ending at 90 folds
                    ' every quadrant into 0..90 (200 to 20, 300 to 60, 135 to 45). Ending at 180
                    ' mirrors 180..360 onto 0..180 (270 to 90). Ending at 270 maps 0..90 onto
                    ' 90..180 (45 to 135) and 270..360 onto 180..270 (300 to 240).
                    lrHVal = gsnHorAngles(ginNumberofHorAngles)
                    If lrHVal = 90.0# Then
                        If CalcPtnTilth > 90.0# And CalcPtnTilth <= 180.0# Then
                            CalcPtnTilth = 180 - CalcPtnTilth
                        ElseIf CalcPtnTilth > 180.0# And CalcPtnTilth < 270.0# Then
                            CalcPtnTilth = CalcPtnTilth - 180
                        ElseIf CalcPtnTilth >= 270.0# And CalcPtnTilth <= 360.0# Then
                            CalcPtnTilth = 360 - CalcPtnTilth
                        End If
                    ElseIf lrHVal = 180.0# Then
                        If CalcPtnTilth > 180.0# And CalcPtnTilth <= 360.0# Then
                            CalcPtnTilth = 360 - CalcPtnTilth
                        End If
                    ElseIf lrHVal = 270.0# Then
                        If CalcPtnTilth >= 0.0# And CalcPtnTilth < 90.0# Then
                            CalcPtnTilth = 180 - CalcPtnTilth
                        ElseIf CalcPtnTilth > 270.0# And CalcPtnTilth <= 360.0# Then
                            CalcPtnTilth = 270 - (CalcPtnTilth - 270)
                        End If
                    End If
                    'cannot deal with a vertical tilt greater than 90
                    'if there is only 1 angle
                    If CalcPtnTiltv < 90.0# And gsnVertAngles(1) = 90.0# Then
                        CandelaValue = 0
                        gfnCalcPtxPtNoCosCorrection = 0
                        Exit Function
                    End If
                    'deal with vertical tilt angles > 90 but less than 270
                    'if there are one or two angles in the photometric file
                    lrVVal = gsnVertAngles(ginNumberofVertAngles)
                    ' For a table ending at 90, directions between 90 and 270 have no data and
                    ' give zero, and 270..360 is mirrored to 0..90. For a table ending at 180,
                    ' 180..360 is mirrored onto 0..180.
                    If lrVVal = 90.0# Then
                        If CalcPtnTiltv > 90.0# And CalcPtnTiltv < 270.0# Then
                            CandelaValue = 0
                            gfnCalcPtxPtNoCosCorrection = 0
                            Exit Function
                        ElseIf CalcPtnTiltv >= 270.0# And CalcPtnTiltv <= 360.0# Then
                            CalcPtnTiltv = 360 - CalcPtnTiltv
                        End If
                    ElseIf lrVVal = 180.0# Then
                        If CalcPtnTiltv > 180.0# And CalcPtnTiltv <= 360.0# Then
                            CalcPtnTiltv = 360 - CalcPtnTiltv
                        End If
                    End If
                ' Type 2 tables use another angle system, so the pair is converted with V' =
                ' atan(cos H·tan V), then H' = atan(-tan H·sin V'). Example: H = 45, V = 45 gives
                ' V' = 35.26 and H' = -30. Directions with a vertical angle above 90 return zero.
                Case 2
                    'cannot deal with a vertical tilt greater than 90 if there is only 1 angle
                    If CalcPtnTiltv > 90.0# Or CalcPtnTiltv < -90.0# Then
                        CandelaValue = 0
                        gfnCalcPtxPtNoCosCorrection = 0
                        Exit Function
                    ElseIf CalcPtnTiltv = 90.0# Then
                        If CalcPtnTilth = 0.0# Then
                            CalcPtnTiltv = 90.0#
                            CalcPtnTilth = 0.0#
                        ElseIf CalcPtnTilth = 90.0# Then
                            CalcPtnTiltv = 0.0#
                            CalcPtnTilth = -90.0#
                        ElseIf CalcPtnTilth = 180.0# Then
                            CalcPtnTiltv = -90.0#
                            CalcPtnTilth = 0.0#
                        ElseIf CalcPtnTilth = 270.0# Then
                            CalcPtnTiltv = 0.0#
                            CalcPtnTilth = 90.0#
                        Else
                            If CalcPtnTilth > 90.0# And CalcPtnTilth < 270.0# Then
                                CalcPtnTiltv = -90.0#
                            Else
                                CalcPtnTiltv = 90.0#
                            End If
                            CalcPtnTilth = Atan(-Tan(CalcPtnTilth * agiRadians) * Sin(CalcPtnTiltv * agiRadians)) * agiDegrees
                        End If
                    Else
                        CalcPtnTiltv = Atan(Cos(CalcPtnTilth * agiRadians) * Tan(CalcPtnTiltv * agiRadians)) * agiDegrees
                        CalcPtnTilth = Atan(-Tan(CalcPtnTilth * agiRadians) * Sin(CalcPtnTiltv * agiRadians)) * agiDegrees
                    End If

                    ' When the table starts at 0, negative angles are taken as mirror images and
                    ' folded to positive, e.g. -30 becomes 30.
                    If CalcPtnTilth < 0.0# And gsnHorAngles(1) = 0.0# Then
                        CalcPtnTilth = System.Math.Abs(CalcPtnTilth)
                    End If

                    If CalcPtnTiltv < 0.0# And gsnVertAngles(1) = 0.0# Then
                        CalcPtnTiltv = System.Math.Abs(CalcPtnTiltv)
                    End If
            End Select

            '
            ' Find upper and lower photometric vertical angle
            '
            Dim intHtemp2V, intHtemp1V As Short
            Dim intHtemp3V As Short
            intHtemp1V = ginNumberofVertAngles
            intHtemp3V = ginNumberofVertAngles
            ' Finds the first table angle above the target; the entry before it is the lower
            ' bracket. A target within 0.1 of the lower entry uses that entry twice, so no
            ' interpolation happens. A target below the first angle uses entry 1 twice, and one
            ' above the last angle uses the last entry twice, so values clamp at the table edges.
            ' The search assumes the angles ascend.
            For intHtemp2V = 1 To ginNumberofVertAngles
                If gsnVertAngles(intHtemp2V) > CalcPtnTiltv Then
                    ' For type 1, a first greater angle of 0 means the target is negative.
                    ' gdbCandela(1, 1) is then used as is and the horizontal search and
                    ' interpolation are skipped. The scale factors at AfterV still apply.
                    If ginPhotoType = 1 And gsnVertAngles(intHtemp2V) = 0.0# And intHtemp2V = 1 Then
                        candelai = gdbCandela(1, 1)
                        GoTo AfterV
                    Else
                        If intHtemp2V = 1 Then
                            intHtemp1V = 1
                            intHtemp3V = 1
                        Else
                            intHtemp1V = intHtemp2V - 1
                            '
                            ' set second relevent vertical reference point
                            '
                            If System.Math.Abs(gsnVertAngles(intHtemp2V - 1) - CalcPtnTiltv) > 0.1 Then
                                intHtemp3V = intHtemp2V
                            Else
                                intHtemp3V = intHtemp2V - 1
                            End If
                        End If

                        GoTo BeforeV
                    End If
                End If
            Next intHtemp2V
BeforeV:
            '
            ' Find upper and lower photmetric horizontal angle
            '
            Dim intHtemp2H, intHtemp1H As Short
            Dim intHtemp3H As Short
            intHtemp1H = ginNumberofHorAngles
            intHtemp3H = ginNumberofHorAngles
            ' Same bracketing and clamping as the vertical search, applied to the horizontal list.
            For intHtemp2H = 1 To ginNumberofHorAngles
                If gsnHorAngles(intHtemp2H) > CalcPtnTilth Then
                    If intHtemp2H = 1 Then
                        intHtemp1H = 1
                        intHtemp3H = 1
                    Else
                        intHtemp1H = intHtemp2H - 1
                        '
                        ' set second relevent horizontal reference point
                        '
                        If System.Math.Abs(gsnHorAngles(intHtemp2H - 1) - CalcPtnTilth) > 0.1 Then
                            intHtemp3H = intHtemp2H
                        Else
                            intHtemp3H = intHtemp2H - 1
                        End If
                    End If
                    GoTo BeforeH
                End If
            Next intHtemp2H
BeforeH:
            '
            ' Interpolate Inetensity
            '
            gsbInterpolateOverloadDS(gdbCandela(intHtemp1H, intHtemp1V), gsnVertAngles(intHtemp1V), gdbCandela(intHtemp1H, intHtemp3V), gsnVertAngles(intHtemp3V), rdbV1, CalcPtnTiltv)
            gsbInterpolateOverloadDS(gdbCandela(intHtemp3H, intHtemp1V), gsnVertAngles(intHtemp1V), gdbCandela(intHtemp3H, intHtemp3V), gsnVertAngles(intHtemp3V), rdbV2, CalcPtnTiltv)
            gsbInterpolateOverloadDS(rdbV1, gsnHorAngles(intHtemp1H), rdbV2, gsnHorAngles(intHtemp3H), candelai, CalcPtnTilth)
        End If

AfterV:

        ' Applied on both the table path and the supplied-candela path. CandelaValue hands this
        ' scaled intensity back to the caller.
        candelai = candelai * gsnLuminaireFactor * gsnTiltFactor * gsnUnitsFactor
        ' take from cd to Ft-c
        CandelaValue = candelai

        ' E = I·cos/d², with the cosine already forced to 1. Example: 1000 cd at 5 units gives 40.
        intenc = (candelai * CosineICorrection) / (MvrLngth * MvrLngth)

        ' The result is narrowed to Single either way. Only the rounded path goes through
        ' gfnRoundSysResCalcPts.
        If NoRounding = True Then
            gfnCalcPtxPtNoCosCorrection = intenc
        Else
            gfnCalcPtxPtNoCosCorrection = gfnRoundSysResCalcPts(intenc)
        End If

    End Function

    ''' <summary>
    ''' Same lookup as gfnCalcPtxPtNoCosCorrection, but it keeps the incidence cosine and returns
    ''' hemispherical rather than plain illuminance.
    ''' </summary>
    Public Function gfnCalcPtxPtHemiIllum(ByRef PtX As Double, _
                                          ByRef PtY As Double, _
                                          ByRef PtZ As Double, _
                                          ByRef MtrOrient As Single, _
                                          ByRef MtrTilt As Single, _
                                          Optional ByRef CandelaValue As Double = 0, _
                                          Optional ByRef CdValSet As Boolean = False, _
                                          Optional ByRef NoRounding As Boolean = False) As Single

        '-----------------------------------------------------------------------------------
        '
        ' NAME: gfnCalcPtxPtHemiIllum
        '
        ' PURPOSE: Calculates the hemispherical illuminance at a point produced by a
        '          directional or nondirectional luminaire. Created for bug 2361 by 
        '          Adding a hemispherical illuminance option to the light path point to
        '          poiint calcualtion routine. Hemispherical illuminance is used for 
        '          detector cell reports.
        '
        ' RECEIVES: PtX, PtY, PtZ  -  Location of point for which to compute the 
        '                             illuminance.
        '           MtrTilt        -  Direction that source is pointing:
        '                             - -90 to 360 = vertical tilt direction in
        '                                            degrees.
        '                             - -99 = the source is not directional.
        '           MtrOrient      -  Direction that source is pointing:
        '                             - -99 = source not directional
        '                             - any other value between 0 and 360 = 
        '                                   horizontal aiming direction in degrees from
        '                                   atan (x/y) in the standard AGl convention.
        '           CandelaValue   -  The intensity of the luminaire.
        '           CdVslSet       -  Does the luminaire table return candelas? This is 
        '                             could be a problem for IES tapes which have 
        '                             candelas split by 1/2 betweeen the flux files (lud
        '                             files). Since the luminaire table returns candelas
        '                             compute a factor to multiply the current ges 
        '                             (or lud) file by.
        '           NoRounding      - Should the results be rounded to conform be for
        '                             photometric report? This then could not be used 
        '                             for detector cell reports for which we would want
        '                             higher levels of precision. This option is being 
        '                             provided by for us by IES tapes.
        '
        ' RETURNS: The illuminance received at the point.
        '
        '-----------------------------------------------------------------------------------
        '

        'Declare variables
        '
        Dim CosineICorrection As Double
        Dim inttilt As Double
        Dim intOrient As Double
        Dim MvrLngth As Double
        Dim candelai As Double
        Dim PtntX As Double
        Dim PtntY As Double
        Dim PtntZ As Double
        Dim Zip As Double
        Dim Xis, Yis, Zis As Double
        Dim Xi3, Yi3, Zi3 As Double
        Dim VcplanHz As Double
        Dim VcplanVl As Double
        Dim CalcPtnTilth As Single
        Dim CalcPtnTiltv As Single
        Dim lrHVal As Single
        Dim lrVVal As Single
        Dim rdbV1 As Double
        Dim rdbV2 As Double
        Dim intenc As Double

        '
        ' Calculate vector for a point that is in a plane perpendicular to (orthogonal to)
        '   the current point. Since gdbZpXc, gdbZpYc, and gdbZpZc are all quantities that
        '   are set for this point by gsbCalcSetupDependent, the numbers below are N, O, and P.
        '   (l, m, and n in Cartesian equation for a plane: Ax + By + Cz + D = 0)
        '
        PtntX = PtX - gdbLumX
        PtntY = PtY - gdbLumY
        PtntZ = PtZ - gdbLumZ
        MvrLngth = System.Math.Sqrt((PtntX * PtntX) + (PtntY * PtntY) + (PtntZ * PtntZ))


        '******************************************************************************
        '******************************************************************************
        '
        '       Step 1:  Can we skip this point entirely?
        '
        '******************************************************************************
        '******************************************************************************
        '----------------------------------------------------------------------------
        '  If a point being evaluated is at the exact location of the luminaire, we
        '  won't be able to calculate anything for it.
        '----------------------------------------------------------------------------
        '
        If MvrLngth = 0# Then
            gfnCalcPtxPtHemiIllum = 0
            CandelaValue = 0
            Exit Function
        End If


        '----------------------------------------------------------------------------
        ' If the vector from the luminaire to the calculation point is directed
        ' at more than 90 degrees away from the direction that the luminaire is
        ' pointed in, then we can skip this point. The cosine of the angle between 
        ' the two vectors would be negative, so any luminous intensity in the direction
        ' of the point would also have to be negative. No luminaire can produce negative
        ' intensity.
        '----------------------------------------------------------------------------
        '
        If Not ((MtrOrient = -99.0#) And (MtrTilt = -99.0#)) Then
            '
            ' Find x, y, and z coordinates of point vector
            '
            If (MtrOrient = gsnCurMtrOrient) And (MtrTilt = gsnCurMtrTilt) Then
                Xis = gdbCurXVect
                Yis = gdbCurYVect
                Zis = gdbCurZVect
            Else
                inttilt = (450 - MtrOrient) * agiRadians
                intOrient = MtrTilt * agiRadians
                Xis = System.Math.Sin(inttilt) * System.Math.Sin(intOrient)
                Yis = System.Math.Cos(inttilt) * System.Math.Sin(intOrient)
                Zis = System.Math.Cos(agiPI - intOrient)
                gsnCurMtrOrient = MtrOrient
                gsnCurMtrTilt = MtrTilt
                gdbCurXVect = Xis
                gdbCurYVect = Yis
                gdbCurZVect = Zis
            End If
            '
            ' Calculate Cosine of angle of incidence
            '
            Xi3 = PtntX / MvrLngth
            Yi3 = PtntY / MvrLngth
            Zi3 = PtntZ / MvrLngth
            CosineICorrection = (Xis * Xi3) + (Yis * Yi3) + (Zis * Zi3)
            If CosineICorrection <= 0.0# Then
                CandelaValue = 0
                gfnCalcPtxPtHemiIllum = 0
                Exit Function
            End If
        Else
            ' Here the cosine is kept for both the limit test and the final formula. A
            ' non-directional source uses 1.
            CosineICorrection = 1
        End If


        '******************************************************************************
        '******************************************************************************
        '
        '       Step 2:  Does the calculation point lie beyond the limited
        '                distance value for the luminaire?
        '
        '******************************************************************************
        '******************************************************************************
        '
        If ((gsnLimitVal > 0.0#) AndAlso ((MvrLngth * MvrLngth) > (((gdbLumLimitFactor * CosineICorrection) / gsnLimitVal)))) Then
            CandelaValue = 0
            gfnCalcPtxPtHemiIllum = 0
            Exit Function
        End If


        '******************************************************************************
        '******************************************************************************
        '
        '       Step 3:  Compute the Intensity value
        '
        '******************************************************************************
        '******************************************************************************
        '
        '------------------------------------------
        ' Is the luminaire emitting light at all?
        '------------------------------------------
        '
        If CdValSet Then
            '
            ' the luminaire table sets the candela value
            '
            candelai = CandelaValue
            gsnLuminaireFactor = 1.0#
            gsnTiltFactor = 1.0#
        Else
            '
            ' candelaValues are not in the luminaire table
            ' Calculate V plane horizontal and vertical point
            '
            VcplanHz = PtntX * gdbXpXc + PtntY * gdbXpYc + PtntZ * gdbXpZc
            VcplanVl = PtntX * gdbYpXc + PtntY * gdbYpYc + PtntZ * gdbYpZc
            Zip = PtntX * gdbZpXc + PtntY * gdbZpYc + PtntZ * gdbZpZc
            '
            ' Use this formula - tan(vh) = opposite / adjacent
            ' to derive the vh = arctan (opposite / adjacent)
            ' that would be:
            ' vh = arctan (vcplanVl / vcplanHz)
            '
            ' Set angular orientation (Use Degrees not Radians)
            '
            If VcplanHz = 0.0# And VcplanVl = 0.0# Then
                If Zip <= 0.0# Then
                    CalcPtnTilth = 0
                    CalcPtnTiltv = 0
                ElseIf Zip > 0.0# Then
                    CalcPtnTilth = 0
                    CalcPtnTiltv = 180
                End If
            Else
                If VcplanHz = 0.0# Then
                    If VcplanVl > 0.0# Then
                        CalcPtnTilth = 90
                    Else
                        CalcPtnTilth = 270
                    End If
                Else
                    '
                    ' HorizontalAngle = Arctangent(VcplanVl / VcplanHz)
                    '
                    CalcPtnTilth = Atan(VcplanVl / VcplanHz) * agiDegrees
                    If VcplanHz < 0.0# And VcplanVl >= 0.0# Then
                        '
                        ' In Quadrant 2
                        '
                        CalcPtnTilth = 180 + CalcPtnTilth
                    ElseIf VcplanHz < 0.0# And VcplanVl < 0.0# Then
                        '
                        ' In Quadrant 3
                        '
                        CalcPtnTilth = 180 + CalcPtnTilth
                    ElseIf VcplanHz >= 0.0# And VcplanVl < 0.0# Then
                        '
                        ' In Quadrant 4
                        '
                        CalcPtnTilth = 360 + CalcPtnTilth
                    End If
                End If

                If Zip = 0.0# Then
                    CalcPtnTiltv = 90
                Else
                    '
                    ' Vertical Angle = Arctangent(lrVPlane/(-Orientation?Point))
                    '
                    CalcPtnTiltv = Atan(System.Math.Sqrt((VcplanHz * VcplanHz) + (VcplanVl * VcplanVl)) / (-Zip)) * agiDegrees
                    If CalcPtnTiltv < 0.0# Then
                        CalcPtnTiltv = 180 + CalcPtnTiltv
                    End If
                End If

            End If

            '
            ' Make sure H angle less than 360 degrees
            '
            If CalcPtnTilth >= 360.0# Then
                CalcPtnTilth = CalcPtnTilth - 360
            End If

            '
            ' Gather the arrays for the current photometry (max and min photometry )
            '
            Select Case ginPhotoType
                Case 1
                    lrHVal = gsnHorAngles(ginNumberofHorAngles)
                    If lrHVal = 90.0# Then
                        If CalcPtnTilth > 90.0# And CalcPtnTilth <= 180.0# Then
                            CalcPtnTilth = 180 - CalcPtnTilth
                        ElseIf CalcPtnTilth > 180.0# And CalcPtnTilth < 270.0# Then
                            CalcPtnTilth = CalcPtnTilth - 180
                        ElseIf CalcPtnTilth >= 270.0# And CalcPtnTilth <= 360.0# Then
                            CalcPtnTilth = 360 - CalcPtnTilth
                        End If
                    ElseIf lrHVal = 180.0# Then
                        If CalcPtnTilth > 180.0# And CalcPtnTilth <= 360.0# Then
                            CalcPtnTilth = 360 - CalcPtnTilth
                        End If
                    ElseIf lrHVal = 270.0# Then
                        If CalcPtnTilth >= 0.0# And CalcPtnTilth < 90.0# Then
                            CalcPtnTilth = 180 - CalcPtnTilth
                        ElseIf CalcPtnTilth > 270.0# And CalcPtnTilth <= 360.0# Then
                            CalcPtnTilth = 270 - (CalcPtnTilth - 270)
                        End If
                    End If
                    'cannot deal with a vertical tilt greater than 90
                    'if there is only 1 angle
                    If CalcPtnTiltv < 90.0# And gsnVertAngles(1) = 90.0# Then
                        CandelaValue = 0
                        gfnCalcPtxPtHemiIllum = 0
                        Exit Function
                    End If
                    'deal with vertical tilt angles > 90 but less than 270
                    'if there are one or two angles in the photometric file
                    lrVVal = gsnVertAngles(ginNumberofVertAngles)
                    If lrVVal = 90.0# Then
                        If CalcPtnTiltv > 90.0# And CalcPtnTiltv < 270.0# Then
                            CandelaValue = 0
                            gfnCalcPtxPtHemiIllum = 0
                            Exit Function
                        ElseIf CalcPtnTiltv >= 270.0# And CalcPtnTiltv <= 360.0# Then
                            CalcPtnTiltv = 360 - CalcPtnTiltv
                        End If
                    ElseIf lrVVal = 180.0# Then
                        If CalcPtnTiltv > 180.0# And CalcPtnTiltv <= 360.0# Then
                            CalcPtnTiltv = 360 - CalcPtnTiltv
                        End If
                    End If
                Case 2
                    'cannot deal with a vertical tilt greater than 90 if there is only 1 angle
                    If CalcPtnTiltv > 90.0# Or CalcPtnTiltv < -90.0# Then
                        CandelaValue = 0
                        gfnCalcPtxPtHemiIllum = 0
                        Exit Function
                    ElseIf CalcPtnTiltv = 90.0# Then
                        If CalcPtnTilth = 0.0# Then
                            CalcPtnTiltv = 90.0#
                            CalcPtnTilth = 0.0#
                        ElseIf CalcPtnTilth = 90.0# Then
                            CalcPtnTiltv = 0.0#
                            CalcPtnTilth = -90.0#
                        ElseIf CalcPtnTilth = 180.0# Then
                            CalcPtnTiltv = -90.0#
                            CalcPtnTilth = 0.0#
                        ElseIf CalcPtnTilth = 270.0# Then
                            CalcPtnTiltv = 0.0#
                            CalcPtnTilth = 90.0#
                        Else
                            If CalcPtnTilth > 90.0# And CalcPtnTilth < 270.0# Then
                                CalcPtnTiltv = -90.0#
                            Else
                                CalcPtnTiltv = 90.0#
                            End If
                            CalcPtnTilth = Atan(-Tan(CalcPtnTilth * agiRadians) * Sin(CalcPtnTiltv * agiRadians)) * agiDegrees
                        End If
                    Else
                        CalcPtnTiltv = Atan(Cos(CalcPtnTilth * agiRadians) * Tan(CalcPtnTiltv * agiRadians)) * agiDegrees
                        CalcPtnTilth = Atan(-Tan(CalcPtnTilth * agiRadians) * Sin(CalcPtnTiltv * agiRadians)) * agiDegrees
                    End If

                    If CalcPtnTilth < 0.0# And gsnHorAngles(1) = 0.0# Then
                        CalcPtnTilth = System.Math.Abs(CalcPtnTilth)
                    End If

                    If CalcPtnTiltv < 0.0# And gsnVertAngles(1) = 0.0# Then
                        CalcPtnTiltv = System.Math.Abs(CalcPtnTiltv)
                    End If
            End Select

            '
            ' Find upper and lower photometric vertical angle
            '
            Dim intHtemp2V, intHtemp1V As Short
            Dim intHtemp3V As Short
            intHtemp1V = ginNumberofVertAngles
            intHtemp3V = ginNumberofVertAngles
            For intHtemp2V = 1 To ginNumberofVertAngles
                If gsnVertAngles(intHtemp2V) > CalcPtnTiltv Then
                    If ginPhotoType = 1 And gsnVertAngles(intHtemp2V) = 0.0# And intHtemp2V = 1 Then
                        candelai = gdbCandela(1, 1)
                        GoTo AfterV
                    Else
                        If intHtemp2V = 1 Then
                            intHtemp1V = 1
                            intHtemp3V = 1
                        Else
                            intHtemp1V = intHtemp2V - 1
                            '
                            ' set second relevent vertical reference point
                            '
                            If System.Math.Abs(gsnVertAngles(intHtemp2V - 1) - CalcPtnTiltv) > 0.1 Then
                                intHtemp3V = intHtemp2V
                            Else
                                intHtemp3V = intHtemp2V - 1
                            End If
                        End If

                        GoTo BeforeV
                    End If
                End If
            Next intHtemp2V
BeforeV:
            '
            ' Find upper and lower photmetric horizontal angle
            '
            Dim intHtemp2H, intHtemp1H As Short
            Dim intHtemp3H As Short
            intHtemp1H = ginNumberofHorAngles
            intHtemp3H = ginNumberofHorAngles
            For intHtemp2H = 1 To ginNumberofHorAngles
                If gsnHorAngles(intHtemp2H) > CalcPtnTilth Then
                    If intHtemp2H = 1 Then
                        intHtemp1H = 1
                        intHtemp3H = 1
                    Else
                        intHtemp1H = intHtemp2H - 1
                        '
                        ' set second relevent horizontal reference point
                        '
                        If System.Math.Abs(gsnHorAngles(intHtemp2H - 1) - CalcPtnTilth) > 0.1 Then
                            intHtemp3H = intHtemp2H
                        Else
                            intHtemp3H = intHtemp2H - 1
                        End If
                    End If
                    GoTo BeforeH
                End If
            Next intHtemp2H
BeforeH:
            '
            ' Interpolate Inetensity
            '
            gsbInterpolateOverloadDS(gdbCandela(intHtemp1H, intHtemp1V), gsnVertAngles(intHtemp1V), gdbCandela(intHtemp1H, intHtemp3V), gsnVertAngles(intHtemp3V), rdbV1, CalcPtnTiltv)
            gsbInterpolateOverloadDS(gdbCandela(intHtemp3H, intHtemp1V), gsnVertAngles(intHtemp1V), gdbCandela(intHtemp3H, intHtemp3V), gsnVertAngles(intHtemp3V), rdbV2, CalcPtnTiltv)
            gsbInterpolateOverloadDS(rdbV1, gsnHorAngles(intHtemp1H), rdbV2, gsnHorAngles(intHtemp3H), candelai, CalcPtnTilth)
        End If

AfterV:

        candelai = candelai * gsnLuminaireFactor * gsnTiltFactor * gsnUnitsFactor
        ' take from cd to Ft-c
        CandelaValue = candelai

        ' Hemispherical illuminance here is I·(1 + cos)/(4·d²), with d the slant distance, so a
        ' point level with the luminaire stays finite. Example: 1000 cd, cosine 1 and d = 10 give
        ' 1000·2/400 = 5. A non-directional source keeps the cosine at 1, so for it this reduces
        ' to I/(2·d²).
        intenc = (candelai * (1 + CosineICorrection)) / (4.0# * (MvrLngth * MvrLngth))

        If NoRounding = True Then
            gfnCalcPtxPtHemiIllum = intenc
        Else
            gfnCalcPtxPtHemiIllum = gfnRoundSysResCalcPts(intenc)
        End If

    End Function

End Module
