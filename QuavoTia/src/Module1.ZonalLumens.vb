' Computes photometric summaries from the shared candela table: gdbCandela indexed by horizontal
' plane and vertical angle, read against gsnHorAngles, gsnVertAngles, their counts and the rated
' gsnTotalLumens. Each zonal routine turns an angular cell into lumens as the cell's solid angle
' times the mean of its corner candelas. From that, interior results (ten-degree zones, direct
' ratio, CIE type), roadway street-side/house-side lumens and CU, and floodlight beam/field totals
' are built. The spacing criteria and the type B illuminance grid instead place a luminaire with
' gsbLuminaireLocation and sample points with gfnCalcPtxPt. gsbCalcSpcCriteria takes the
' TotalPercentDown that gsbCalcZonalLumens returns, and several routines add into ByRef totals, so
' callers pass them zeroed.
Option Strict Off
Option Explicit On
Partial Module Module1

    '**********************THESE ARE THE DEGREES/RADIANS DECLARES FOR TRIG FUNCTIONS***************

    '**************THE FOLLOWING ARE THE GENERAL CONVERTPOINT VALUES USED IN CONVERT.BAS*********
    'These values should be in increasing numerical order
    '(note that in this array of values - to be consistent - all values should
    'be written with a decimal place)
    '

    ''' <summary>
    ''' Leaves all three criteria at 0 unless TotalPercentDown is at least 0.6, the same bound at
    ''' which gsbCalcZonalLumens starts calling a fixture Semi-Direct. Otherwise the value sampled
    ''' at the origin with location (0, 0, 1) is the reference, and each criterion steps outward
    ''' until the samples fall to the share of it stated below.
    ''' </summary>
    Public Sub gsbCalcSpcCriteria(ByRef TotalPercentDown As Single, ByRef SpcCriteriaX As Single, ByRef SpcCriteriaY As Single, ByRef SpcCriteriaDia As Single)
        Dim snfirstlumens As Single
        Dim dbLumLocX As Double
        Dim dbLumLocY As Double
        Dim dbLumLocZ As Double
        Dim nsinput As Double

        Dim snilumens As Single
        Dim uvect1L As Double
        Dim uvect2L As Double
        Dim uvect3L As Double
        Dim snDiameter As Single
        Dim fsnlumfact As Single
        If TotalPercentDown >= 0.6 Then '60% or more of TotalLumens must go down for criteria to be used.
            '************FIRST DETERMINE THE MANUFACTURERS 100% DOWN DISTANCE
            fsnlumfact = 0
            ' Passes the zero fsnlumfact as the third argument before any sampling, so the
            ' point-by-point routine starts from a known state.
            Call gsbInitPTxPt(0, 0, fsnlumfact)
            dbLumLocX = 0 : dbLumLocY = 0 : dbLumLocZ = 1
            Call gsbLuminaireLocation(dbLumLocX, dbLumLocY, dbLumLocZ, 0, 0, 0, 0, 1)
            uvect1L = 0 : uvect2L = 0 : uvect3L = 0
            nsinput = 0
            Dim CdValSet As Boolean
            Dim NoRounding As Boolean
            CdValSet = False
            NoRounding = False
            ' The function's return value is the reference sample; every later search compares
            ' against it, halving it for the X and Y widths and using it whole for the diameter.
            snfirstlumens = gfnCalcPtxPt(uvect1L, uvect2L, uvect3L, 0, 0, nsinput, CdValSet, NoRounding)
            ' With nothing straight below there is no half value to look for.
            If snfirstlumens <= 0 Then
                SpcCriteriaX = 0
                SpcCriteriaY = 0
                SpcCriteriaDia = 0
                Exit Sub
            End If

            '****************THIS IS TO GET X DISTANCE************************************
            uvect1L = 0.01 : dbLumLocY = 0 : dbLumLocZ = 1
            Do
                ' nsinput and both flags are reset before every sample so each call starts
                ' from the same inputs.
                nsinput = 0
                CdValSet = False
                NoRounding = False
                snilumens = gfnCalcPtxPt(uvect1L, uvect2L, uvect3L, 0, 0, nsinput, CdValSet, NoRounding)
                ' The loop ends at the first sample that is at most half the reference. Example:
                ' reference 100, samples 80, 62, 49 at 0.01, 0.02, 0.03, so it exits at 0.03 and
                ' SpcCriteriaX becomes 0.06.
                If snilumens * 2 <= snfirstlumens Then
                    Exit Do
                End If
                uvect1L += 0.01
            Loop
            ' Doubling the one-sided distance gives a width spanning both sides of the axis.
            SpcCriteriaX = uvect1L * 2
            '***************THIS IS TO GET Y DISTANCE**************************************
            uvect1L = 0 : dbLumLocY = 0.01 : dbLumLocZ = 1
            Do
                nsinput = 0
                CdValSet = False
                NoRounding = False
                snilumens = gfnCalcPtxPt(uvect1L, uvect2L, uvect3L, 0, 0, nsinput, CdValSet, NoRounding)
                If snilumens * 2 <= snfirstlumens Then
                    Exit Do
                End If
                uvect2L += 0.01
            Loop
            SpcCriteriaY = uvect2L * 2
            '*****************NOW FIND THE DIAMETER ***********************
            snDiameter = 0.02
            Do
                ' Reset on each pass so the four corner samples are summed fresh for the current
                ' square size.
                snilumens = 0
                uvect1L = snDiameter / 2 : uvect2L = snDiameter / 2
                dbLumLocX = 0 : dbLumLocY = 0 : dbLumLocZ = 1
                Call gsbLuminaireLocation(dbLumLocX, dbLumLocY, dbLumLocZ, 0, 0, 0, 0, 1)
                nsinput = 0
                CdValSet = False
                NoRounding = False
                snilumens = snilumens + gfnCalcPtxPt(uvect1L, uvect2L, uvect3L, 0, 0, nsinput, CdValSet, NoRounding)
                dbLumLocX = snDiameter : dbLumLocY = 0 : dbLumLocZ = 1
                Call gsbLuminaireLocation(dbLumLocX, dbLumLocY, dbLumLocZ, 0, 0, 0, 0, 1)
                nsinput = 0
                CdValSet = False
                NoRounding = False
                snilumens = snilumens + gfnCalcPtxPt(uvect1L, uvect2L, uvect3L, 0, 0, nsinput, CdValSet, NoRounding)
                dbLumLocX = snDiameter : dbLumLocY = snDiameter : dbLumLocZ = 1
                Call gsbLuminaireLocation(dbLumLocX, dbLumLocY, dbLumLocZ, 0, 0, 0, 0, 1)
                nsinput = 0
                CdValSet = False
                NoRounding = False
                snilumens = snilumens + gfnCalcPtxPt(uvect1L, uvect2L, uvect3L, 0, 0, nsinput, CdValSet, NoRounding)
                dbLumLocX = 0 : dbLumLocY = snDiameter : dbLumLocZ = 1
                Call gsbLuminaireLocation(dbLumLocX, dbLumLocY, dbLumLocZ, 0, 0, 0, 0, 1)
                nsinput = 0
                CdValSet = False
                NoRounding = False
                snilumens = snilumens + gfnCalcPtxPt(uvect1L, uvect2L, uvect3L, 0, 0, nsinput, CdValSet, NoRounding)
                ' The four-luminaire sum is compared with the single-luminaire reference, so the
                ' loop stops once the average contribution per luminaire is at most a quarter.
                ' Example: reference 100 and corner samples of 24 each give a sum of 96, which
                ' ends the search.
                If snilumens <= snfirstlumens Then
                    Exit Do
                End If
                snDiameter = snDiameter + 0.02
            Loop
            SpcCriteriaDia = snDiameter
            '*******************************************************************
        Else
            SpcCriteriaX = 0
            SpcCriteriaY = 0
            SpcCriteriaDia = 0
        End If
    End Sub

    ''' <summary>
    ''' Adds lumens into street-side (SS) and house-side (HS) down and up totals from the candela
    ''' table, then fills CUSS and CUHS for each CUIncr entry. The CU pass works on a regridded copy
    ''' of the table. All seven outputs are accumulated onto their incoming values, never reset.
    ''' </summary>
    Public Sub gsbCalcZonalLumensRoad(ByRef CUHS() As Single, ByRef CUSS() As Single, ByRef CUIncr() As Single, ByRef TotalLumensSSDown As Single, ByRef TotalLumensSSUp As Single, ByRef TotalLumensHSDown As Single, ByRef TotalLumensHSUp As Single)
        Dim SymmetryDivisor As Single
        Dim ignore180 As Boolean

        '*********************THIS ROUTINE IS FOR ROADWAY CALCULATIONS
        '*****************************************************************************************************
        '*****************DETERMINE IF 180 PLANE IS SUPPLIED**************************************************
        If ginNumberofHorAngles = 1 Then
            ' SymmetryDivisor divides every zone's lumens. It is 2 for one plane or a 0-90 set, 1 for
            ' sets from 0 ending anywhere else, and 1.333 when the first plane is not 0. ignore180
            ' sends each zone to both sides' totals.
            SymmetryDivisor = 2 : ignore180 = True
        ElseIf gsnHorAngles(1) = 0 Then
            If gsnHorAngles(ginNumberofHorAngles) = 90 Then
                SymmetryDivisor = 2 : ignore180 = True
            ElseIf gsnHorAngles(ginNumberofHorAngles) = 180 Then
                SymmetryDivisor = 1 : ignore180 = False
            Else
                '****************NOT SUPPLIED BUT WE ASSUME SYMMETRICAL
                SymmetryDivisor = 1 : ignore180 = False
            End If
        Else
            '**************IS NOT SUPPLIED, BUT ALL THE OTHER PLANES ARE 360 PLANES
            SymmetryDivisor = 1.333 : ignore180 = True
        End If
        '************************************************************************************************************
        Dim RectDistance As Double
        Dim AverageLum As Double
        Dim LumensThisZone As Single

        'Set the total lumens equal to the test lumens (in case calculating MaxCandlePerLumens)
        Dim TotalLumensTest As Single
        TotalLumensTest = gsnTotalLumens
        '********************************************************************************************************
        If ginNumberofHorAngles = 1 Then
            Dim i As Integer

            For i = 1 To ginNumberofVertAngles - 1  'Loop vertically thru each zone
                ' The absolute value of 2π times the cosine difference is the solid angle of the
                ' band between two vertical angles. Example: 0° to 10° gives 2π(1 − 0.98481) ≈
                ' 0.0954 sr.
                RectDistance = Math.Abs(2 * agiPI * (Math.Cos(gsnVertAngles(i + 1) * agiRadians) - Math.Cos(gsnVertAngles(i) * agiRadians)))
                AverageLum = (gdbCandela(1, i) + gdbCandela(1, i + 1)) / 2
                ' Example: 0.0954 sr with a mean of 1000 cd and SymmetryDivisor 2 gives about 47.7
                ' lm for this band.
                LumensThisZone = RectDistance * AverageLum / SymmetryDivisor
                ' A band goes to the down totals when its upper vertical angle is at most 90, so
                ' the 85–90 band is down and 90–95 is up.
                If gsnVertAngles(i + 1) <= 90 Then
                    TotalLumensSSDown = TotalLumensSSDown + LumensThisZone
                    TotalLumensHSDown = TotalLumensHSDown + LumensThisZone
                Else
                    TotalLumensSSUp = TotalLumensSSUp + LumensThisZone
                    TotalLumensHSUp = TotalLumensHSUp + LumensThisZone
                End If
            Next i
        Else
            Dim aa As Integer

            For aa = 1 To ginNumberofHorAngles - 1
                Dim i As Integer

                For i = 1 To ginNumberofVertAngles - 1  'Loop vertically thru each zone
                    RectDistance = Math.Abs(2 * agiPI * (Math.Cos(gsnVertAngles(i + 1) * agiRadians) - Math.Cos(gsnVertAngles(i) * agiRadians)))
                    ' Takes the plane pair's share of the full sweep. Example: a last angle of 180
                    ' and planes 5° apart divide by 36, so each cell keeps 1/36 of the band.
                    RectDistance = RectDistance / (gsnHorAngles(ginNumberofHorAngles) / (gsnHorAngles(aa + 1) - gsnHorAngles(aa)))
                    ' Mean of the cell's four corner candelas: two adjacent planes at two adjacent
                    ' vertical angles.
                    AverageLum = (gdbCandela(aa, i) + gdbCandela(aa, i + 1) + gdbCandela(aa + 1, i) + gdbCandela(aa + 1, i + 1)) / 4
                    LumensThisZone = RectDistance * AverageLum / SymmetryDivisor
                    If ignore180 Then
                        'Do the standard stuff
                        If gsnVertAngles(i + 1) <= 90 Then
                            TotalLumensSSDown = TotalLumensSSDown + LumensThisZone
                            TotalLumensHSDown = TotalLumensHSDown + LumensThisZone
                        Else
                            TotalLumensSSUp = TotalLumensSSUp + LumensThisZone
                            TotalLumensHSUp = TotalLumensHSUp + LumensThisZone
                        End If
                    Else
                        ' A cell counts as street side when its upper plane is at most 90 or its
                        ' lower plane at least 270. Example: 0–5 and 270–275 are street side,
                        ' while 90–95 is house side.
                        If gsnHorAngles(aa + 1) <= 90 Or gsnHorAngles(aa) >= 270 Then
                            '************SAME SIDE OF ROAD - SINGLE SIDE******************
                            If gsnVertAngles(i + 1) <= 90 Then
                                TotalLumensSSDown = TotalLumensSSDown + LumensThisZone
                            Else
                                TotalLumensSSUp = TotalLumensSSUp + LumensThisZone
                            End If
                        Else
                            '*****OPPOSITE SIDES OF THE ROAD - BOTH HALF BEAMS ARE DELIVERED***
                            If gsnVertAngles(i + 1) <= 90 Then
                                TotalLumensHSDown = TotalLumensHSDown + LumensThisZone
                            Else
                                TotalLumensHSUp = TotalLumensHSUp + LumensThisZone
                            End If

                        End If
                    End If
                Next i
            Next aa
        End If
        Dim LatConvert As String
        Dim VertConvert As String
        Dim lnNumVertAngles As Integer
        Dim lnNumHorAngles As Integer
        Dim lsnNewVertAngles() As Single
        Dim lsnNewHorAngles() As Single
        Dim dbCandelaPerLumen(,) As Double
        Dim ConvertType As Short
        ' SymmetryDivisor and ignore180 are set again here for the CU pass. A single plane or a 0-90 set
        ' goes through gsbConvertPhotoFileTemp with 0-180 grids in steps of 5. A set starting at
        ' 90 uses 0-360 and 0-180.
        If ginNumberofHorAngles = 1 Or gsnHorAngles(ginNumberofHorAngles) = 90 Then

            'Make sure it's an 180 plane file for results to be right

            SymmetryDivisor = 1 : ignore180 = False : LatConvert = "0,180,5" : VertConvert = "0,180,5"
            ConvertType = 0
            Call gsbConvertPhotoFileTemp(LatConvert, VertConvert, ConvertType, lnNumVertAngles, lnNumHorAngles, lsnNewVertAngles, lsnNewHorAngles, dbCandelaPerLumen)
        ElseIf gsnHorAngles(1) = 90 Then

            SymmetryDivisor = 2 : ignore180 = True : LatConvert = "0,360,5" : VertConvert = "0,180,5"
            ConvertType = 0
            Call gsbConvertPhotoFileTemp(LatConvert, VertConvert, ConvertType, lnNumVertAngles, lnNumHorAngles, lsnNewVertAngles, lsnNewHorAngles, dbCandelaPerLumen)

        Else
            ' Any other set is copied unchanged into the local grid. SymmetryDivisor and ignore180
            ' keep the values chosen for the first pass.
            lnNumVertAngles = ginNumberofVertAngles
            lnNumHorAngles = ginNumberofHorAngles
            ReDim lsnNewVertAngles(lnNumVertAngles)
            ReDim lsnNewHorAngles(lnNumHorAngles)
            ReDim dbCandelaPerLumen(lnNumHorAngles, lnNumVertAngles)
            Dim c As Integer
            Dim R As Integer
            For c = 1 To lnNumHorAngles
                lsnNewHorAngles(c) = gsnHorAngles(c)
                For R = 1 To lnNumVertAngles
                    lsnNewVertAngles(R) = gsnVertAngles(R)
                    dbCandelaPerLumen(c, R) = gdbCandela(c, R)

                Next
            Next

        End If

        TotalLumensTest = gsnTotalLumens

        Dim lnLumenZone As Short
        Dim lnTheta As Integer
        Dim lnVert As Integer
        ' One pass per CUIncr entry from index 1. Each pass reruns the full cell sum and adds the
        ' qualifying cells into that entry's CU slots.
        For lnLumenZone = 1 To UBound(CUIncr)
            For lnTheta = 1 To lnNumHorAngles - 1
                For lnVert = 1 To lnNumVertAngles - 1
                    RectDistance = Math.Abs(2 * agiPI * (Math.Cos(lsnNewVertAngles(lnVert + 1) * agiRadians) - Math.Cos(lsnNewVertAngles(lnVert) * agiRadians)))
                    RectDistance = RectDistance / (lsnNewHorAngles(lnNumHorAngles) / (lsnNewHorAngles(lnTheta + 1) - lsnNewHorAngles(lnTheta)))
                    'Get the average intensity for this zone
                    AverageLum = (dbCandelaPerLumen(lnTheta, lnVert) + dbCandelaPerLumen(lnTheta, lnVert + 1) + dbCandelaPerLumen(lnTheta + 1, lnVert) + dbCandelaPerLumen(lnTheta + 1, lnVert + 1)) / 4
                    'Figure up lumens in this zone at axial spot
                    LumensThisZone = RectDistance * AverageLum / SymmetryDivisor
                    Dim phiangle As Single 'Holds this arc angle in degrees
                    ' The cut-off angle comes from the arctangent of the increment over the cosine
                    ' of the cell's mid-plane angle. Example: CUIncr 1 on mid-plane 0° gives 45°;
                    ' on mid-plane 60° the cosine is 0.5 and atan(2) ≈ 63.4°.
                    phiangle = Math.Abs(Math.Atan(CUIncr(lnLumenZone) / Math.Cos(((lsnNewHorAngles(lnTheta) * agiRadians) + (lsnNewHorAngles(lnTheta + 1) * agiRadians)) / 2)) * agiDegrees)
                    If ignore180 Then
                        'Do the standard stuff
                        If (lsnNewVertAngles(lnVert) + lsnNewVertAngles(lnVert + 1)) / 2 <= phiangle Then
                            ' Dividing by the rated lumens makes each CU entry a fraction of
                            ' gsnTotalLumens, not of the lumens summed here.
                            CUHS(lnLumenZone) = CUHS(lnLumenZone) + LumensThisZone / TotalLumensTest
                            CUSS(lnLumenZone) = CUSS(lnLumenZone) + LumensThisZone / TotalLumensTest
                        End If
                    Else
                        If lsnNewHorAngles(lnTheta + 1) <= 90 Or lsnNewHorAngles(lnTheta) >= 270 Then
                            '************SAME SIDE OF ROAD - SINGLE SIDE******************
                            If (lsnNewVertAngles(lnVert) + lsnNewVertAngles(lnVert + 1)) / 2 <= phiangle Then
                                CUSS(lnLumenZone) = CUSS(lnLumenZone) + LumensThisZone / TotalLumensTest
                            End If
                        Else
                            '*****OPPOSITE SIDES OF THE ROAD - BOTH HALF BEAMS ARE DELIVERED***
                            If (lsnNewVertAngles(lnVert) + lsnNewVertAngles(lnVert + 1)) / 2 <= phiangle Then
                                CUHS(lnLumenZone) = CUHS(lnLumenZone) + LumensThisZone / TotalLumensTest
                            End If

                        End If
                    End If


                Next lnVert
            Next lnTheta
        Next

    End Sub

    '*************END ROAD ROUTINE *********************************************************
    Public Sub gsbCalcZonalLumens(ByRef RCR As Single, ByRef PercentUp As Single, ByRef PercentDown As Single, ByRef TotalPercentDown As Single, ByRef DirectRatio As Double, ByRef LumensZone() As Single, ByRef CIEType As String, ByRef TotalLumens As Single)
        ' Sums the candela table into eighteen ten-degree zones, down and up totals, percentages,
        ' a direct ratio for the given RCR and a CIE type. The zone sums feed those results
        ' directly.
        Dim i As Integer
        Dim lumenzone As Short
        Dim lnVert As Integer
        Dim AverageLum As Double
        Dim LumensThisZone As Single
        Dim RectDistance As Double
        Dim total As Double
        Dim CurrentDirectRatio As Double
        Dim TotalLumensUp As Single
        Dim TotalLumensDown As Single
        Dim TotalLumensAll As Single

        ' Row i of both tables belongs to downward zone i (0–10° up to 80–90°). Each zone's direct
        ' share is exp(−TotalDownRCR·RCR^DirectK).
        Dim TotalDownRCR(9) As Single
        Dim DirectK(9) As Single

        TotalDownRCR(1) = 0
        DirectK(1) = 0
        TotalDownRCR(2) = 0.041 : DirectK(2) = 0.98
        TotalDownRCR(3) = 0.07 : DirectK(3) = 1.05
        TotalDownRCR(4) = 0.1 : DirectK(4) = 1.12
        TotalDownRCR(5) = 0.136 : DirectK(5) = 1.16
        TotalDownRCR(6) = 0.19 : DirectK(6) = 1.25
        TotalDownRCR(7) = 0.315 : DirectK(7) = 1.25
        TotalDownRCR(8) = 0.64 : DirectK(8) = 1.25
        TotalDownRCR(9) = 2.1 : DirectK(9) = 0.8
        '***********************************************************************
        Dim SymmetryDivisor As Single
        ' SymmetryDivisor is 1 in every case except a set not starting at 0, where dividing by 0.6667
        ' raises each zone by half.
        If ginNumberofHorAngles = 1 Then
            SymmetryDivisor = 1
        ElseIf gsnHorAngles(1) = 0 Then
            If gsnHorAngles(ginNumberofHorAngles) = 90 Then

                SymmetryDivisor = 1
            ElseIf gsnHorAngles(ginNumberofHorAngles) = 180 Then
                SymmetryDivisor = 1
            Else
                '****************NOT SUPPLIED BUT WE ASSUME SYMMETRICAL
                SymmetryDivisor = 1
            End If
        Else
            '**************IS NOT SUPPLIED, BUT ALL THE OTHER PLANES ARE 360 PLANES
            SymmetryDivisor = 0.6667
        End If
        '***********************************************************************
        Dim InZoneLumens(9) As Single
        ' ReDim discards anything the caller passed in. Slots 1–18 hold the zones and slot 0 stays
        ' unused.
        ReDim LumensZone(18)
        'Set the total lumens equal to the test lumens (in case calculating MaxCandlePerLumens)
        Dim TotalLumensTest As Single
        TotalLumensTest = gsnTotalLumens
        '********************************************************************************************************
        If ginNumberofHorAngles = 1 Then
            For i = 1 To ginNumberofVertAngles - 1  'Loop vertically thru each zone
                RectDistance = Math.Abs(2 * agiPI * (Math.Cos(gsnVertAngles(i + 1) * agiRadians) - Math.Cos(gsnVertAngles(i) * agiRadians)))
                AverageLum = (gdbCandela(1, i) + gdbCandela(1, i + 1)) / 2
                LumensThisZone = RectDistance * AverageLum / SymmetryDivisor
                If gsnVertAngles(i + 1) <= 90 Then
                    TotalLumensDown = TotalLumensDown + LumensThisZone
                    ' The zone is picked by the band's upper angle. Example: 25–30 lands in zone
                    ' 3, 30–35 in zone 4, and any band ending above 170 lands in zone 18.
                    Select Case gsnVertAngles(i + 1)
                        Case Is <= 10 : lumenzone = 1
                        Case Is <= 20 : lumenzone = 2
                        Case Is <= 30 : lumenzone = 3
                        Case Is <= 40 : lumenzone = 4
                        Case Is <= 50 : lumenzone = 5
                        Case Is <= 60 : lumenzone = 6
                        Case Is <= 70 : lumenzone = 7
                        Case Is <= 80 : lumenzone = 8
                        Case Is <= 90 : lumenzone = 9
                    End Select
                    LumensZone(lumenzone) = LumensZone(lumenzone) + LumensThisZone
                    ' Only downward lumens are copied into InZoneLumens, which feeds the
                    ' direct-ratio sum.
                    InZoneLumens(lumenzone) = InZoneLumens(lumenzone) + LumensThisZone
                Else
                    TotalLumensUp = TotalLumensUp + LumensThisZone
                    Select Case gsnVertAngles(i + 1)
                        Case Is <= 100 : lumenzone = 10
                        Case Is <= 110 : lumenzone = 11
                        Case Is <= 120 : lumenzone = 12
                        Case Is <= 130 : lumenzone = 13
                        Case Is <= 140 : lumenzone = 14
                        Case Is <= 150 : lumenzone = 15
                        Case Is <= 160 : lumenzone = 16
                        Case Is <= 170 : lumenzone = 17
                        Case Else : lumenzone = 18
                    End Select
                    LumensZone(lumenzone) = LumensZone(lumenzone) + LumensThisZone
                End If
            Next i
        Else
            Dim aa As Integer

            For aa = 1 To ginNumberofHorAngles - 1
                For lnVert = 1 To ginNumberofVertAngles - 1  'Loop vertically thru each zone
                    RectDistance = Math.Abs(2 * agiPI * (Math.Cos(gsnVertAngles(lnVert + 1) * agiRadians) - Math.Cos(gsnVertAngles(lnVert) * agiRadians)))
                    ' Same cell solid-angle share as the roadway routine. Example: with a last
                    ' plane of 90 and a 10° plane gap, each cell keeps 1/9 of its band.
                    RectDistance = RectDistance / (gsnHorAngles(ginNumberofHorAngles) / (gsnHorAngles(aa + 1) - gsnHorAngles(aa)))
                    AverageLum = (gdbCandela(aa, lnVert) + gdbCandela(aa, lnVert + 1) + gdbCandela(aa + 1, lnVert) + gdbCandela(aa + 1, lnVert + 1)) / 4
                    LumensThisZone = RectDistance * AverageLum / SymmetryDivisor
                    If gsnVertAngles(lnVert + 1) <= 90 Then
                        TotalLumensDown = TotalLumensDown + LumensThisZone
                        Select Case gsnVertAngles(lnVert + 1)
                            Case Is <= 10 : lumenzone = 1
                            Case Is <= 20 : lumenzone = 2
                            Case Is <= 30 : lumenzone = 3
                            Case Is <= 40 : lumenzone = 4
                            Case Is <= 50 : lumenzone = 5
                            Case Is <= 60 : lumenzone = 6
                            Case Is <= 70 : lumenzone = 7
                            Case Is <= 80 : lumenzone = 8
                            Case Is <= 90 : lumenzone = 9
                        End Select
                        LumensZone(lumenzone) = LumensZone(lumenzone) + LumensThisZone
                        InZoneLumens(lumenzone) = InZoneLumens(lumenzone) + LumensThisZone
                    Else
                        TotalLumensUp = TotalLumensUp + LumensThisZone
                        Select Case gsnVertAngles(lnVert + 1)
                            Case Is <= 100 : lumenzone = 10
                            Case Is <= 110 : lumenzone = 11
                            Case Is <= 120 : lumenzone = 12
                            Case Is <= 130 : lumenzone = 13
                            Case Is <= 140 : lumenzone = 14
                            Case Is <= 150 : lumenzone = 15
                            Case Is <= 160 : lumenzone = 16
                            Case Is <= 170 : lumenzone = 17
                            Case Else : lumenzone = 18
                        End Select
                        LumensZone(lumenzone) = LumensZone(lumenzone) + LumensThisZone

                    End If
                Next lnVert
            Next aa
        End If
        ' TotalLumens returns the summed lumens, which can differ from the rated gsnTotalLumens
        ' used for the percentages below.
        TotalLumensAll = TotalLumensUp + TotalLumensDown : TotalLumens = TotalLumensAll

        'Compute Direct Ratio using the "Direct" zones
        'Use the lookup table to find the minimum RCR used to calculate
        TotalLumensTest = gsnTotalLumens
        ' PercentUp and PercentDown are against the rated lumens; TotalPercentDown and
        ' PercentDownAll are against the summed lumens. When nothing is summed, 0/0 gives NaN,
        ' every CIE comparison below fails, and the type falls to Indirect.
        PercentUp = TotalLumensUp / TotalLumensTest
        PercentDown = TotalLumensDown / TotalLumensTest
        Dim TotalPercentUp As Single
        TotalPercentUp = TotalLumensUp / TotalLumensAll
        Dim PercentDownAll As Single
        PercentDownAll = TotalLumensDown / TotalLumensAll
        TotalPercentDown = TotalLumensDown / TotalLumensAll

        DirectRatio = 0
        total = 0
        For i = 1 To 9
            ' Each downward zone's lumens are weighted by its decay factor. At RCR 0 every factor
            ' is exp(0) = 1, so DirectRatio is 1. At RCR 1, zone 2 keeps exp(−0.041) ≈ 0.960 and
            ' zone 9 keeps exp(−2.1) ≈ 0.122.
            CurrentDirectRatio = Math.Exp(-(TotalDownRCR(i) * RCR ^ DirectK(i)))
            total = total + CurrentDirectRatio * InZoneLumens(i)
        Next i
        ' With no downward lumens, DirectRatio stays at 0 rather than dividing by zero.
        If TotalLumensDown > 0 Then
            DirectRatio = (1 / TotalLumensDown) * total
        End If
        'Compute the CIE type from the Percent lumens going down
        If PercentDownAll >= 0.9 Then
            ' Example: 75% of summed lumens going down selects Semi-Direct, the same 0.6 bound
            ' gsbCalcSpcCriteria requires.
            CIEType = agiCIETypeDirect
        ElseIf PercentDownAll >= 0.6 Then
            CIEType = agiCIETypeSemiDirect
        ElseIf PercentDownAll >= 0.4 Then
            CIEType = agiCIETypeGeneralDiffuse
        ElseIf PercentDownAll >= 0.1 Then
            CIEType = agiCIETypeSemiIndirect
        Else
            CIEType = agiCIETypeIndirect
        End If

    End Sub

    ''' <summary>
    ''' Builds per-cell lumen grids for a floodlight table, then totals all, beam (cells at least
    ''' half of gdbLumMaxCd) and field (cells at least a tenth) lumens. It works from the horizontal
    ''' plane at 0 outward. Results are added onto the incoming BeamLumens, FieldLumens and
    ''' TotalLumens.
    ''' </summary>
    Public Sub gsbCalcZonalLumensFlood(ByRef BeamLumens As Single, ByRef FieldLumens As Single, ByRef TotalLumens As Single, ByRef TotalLumensArray(,) As Single, ByRef TotalLumensArrayField(,) As Boolean, ByRef AxialHorAngleNo As Short, ByRef AxialVertAngleNo As Short)
        Dim AverageLum As Double
        Dim CandelaLimited As Double
        Dim RectDistance As Double
        Dim Ascale As Single
        Dim HLumensArray(,) As Single
        Dim AADistance As Double
        Dim zz As Integer
        Dim aa As Integer
        Dim bb As Integer
        Dim AxialHor As Short
        Dim AxialVert As Short
        Dim MirrorHor As Short
        Dim NewHor As Short
        Dim NewVert As Short
        Dim VertZonalFac As Single
        Dim VFStructLins(,) As Single
        Dim VFStuctPhase(,) As Single
        Dim VFPerpStructLins(,) As Single

        If gsnVertAngles(1) = 0 Then
            ' The outward sum covers one side of the table. The factor scales it up: by 4 when
            ' vertical angles start at 0, by 2 otherwise.
            VertZonalFac = 4
        Else
            VertZonalFac = 2
        End If
        'Find phi=0 for both - store as AxialHorAngleNo or AxialVertAngleNo
        For aa = 1 To ginNumberofHorAngles
            ' If no horizontal angle is exactly 0, 0 is reported and the loops below start at
            ' plane 1. AxialVert is only reported back.
            If gsnHorAngles(aa) = 0 Then
                AxialHor = aa : Exit For
            End If
        Next aa
        AxialHorAngleNo = AxialHor
        If AxialHor = 0 Then AxialHor = 1
        For bb = 1 To ginNumberofVertAngles
            If gsnVertAngles(bb) = 0 Then
                AxialVert = bb : Exit For
            End If
        Next bb
        AxialVertAngleNo = AxialVert
        Ascale = gsnTotalLumens
        'Loop thru all of these calculate the zonal lumens
        ReDim VFStructLins(ginNumberofHorAngles, ginNumberofVertAngles)
        ReDim VFStuctPhase(ginNumberofHorAngles, ginNumberofVertAngles)
        ReDim VFPerpStructLins(ginNumberofHorAngles, ginNumberofVertAngles)
        ReDim HLumensArray(ginNumberofHorAngles, ginNumberofVertAngles)
        For zz = 1 To ginNumberofHorAngles - 1
            'Calculate the change in theta for this zone
            RectDistance = (Math.Sin(gsnHorAngles(zz + 1) * agiRadians) - Math.Sin(gsnHorAngles(zz) * agiRadians)) / 180
            For aa = 1 To ginNumberofVertAngles - 1  'Loop vertically thru each zone
                'Calculate the change in arc for this zone and multiply by the change in theta
                'to get the AREA of this zone
                AADistance = agiPI * RectDistance * (gsnVertAngles(aa + 1) - gsnVertAngles(aa))
                'Get the average intensity for this zone
                AverageLum = (gdbCandela(zz, aa) + gdbCandela(zz, aa + 1) + gdbCandela(zz + 1, aa) + gdbCandela(zz + 1, aa + 1)) / 4
                ' Keeps the mean candela per cell; the field flags below test it.
                HLumensArray(zz, aa) = AverageLum
                VFStructLins(zz, aa) = AADistance * AverageLum
                ' Beam lumens keep only cells whose mean reaches half of gdbLumMaxCd. Cells below
                ' that contribute 0.
                If AverageLum < gdbLumMaxCd * 0.5 Then
                    CandelaLimited = 0
                Else
                    CandelaLimited = AverageLum
                End If
                VFStuctPhase(zz, aa) = AADistance * CandelaLimited
                ' Field lumens use the same rule at one tenth of gdbLumMaxCd.
                If AverageLum < gdbLumMaxCd * 0.1 Then
                    CandelaLimited = 0
                Else
                    CandelaLimited = AverageLum
                End If
                VFPerpStructLins(zz, aa) = AADistance * CandelaLimited
            Next aa
        Next zz
        NewHor = ginNumberofHorAngles
        ' Mirroring runs only when planes start at −90 and as many planes lie before the 0 plane
        ' as after it. Example: −90 to 90 in 10° steps gives 19 planes with the axis at index 10
        ' and nine on each side.
        If gsnHorAngles(1) = -90 AndAlso AxialHor - 1 = ginNumberofHorAngles - AxialHor Then
            'Average each plane with its mirror plane on the other side of the axis
            MirrorHor = AxialHor
            ' Cell zz (from the axis outward) is averaged with the cell the same distance below
            ' it: AxialHor with AxialHor−1, then AxialHor+1 with AxialHor−2, and so on.
            For zz = AxialHor To ginNumberofHorAngles
                MirrorHor = MirrorHor - 1
                For aa = 1 To ginNumberofVertAngles
                    VFStructLins(zz, aa) = (VFStructLins(zz, aa) + VFStructLins(MirrorHor, aa)) / 2
                    VFStuctPhase(zz, aa) = (VFStuctPhase(zz, aa) + VFStuctPhase(MirrorHor, aa)) / 2
                    VFPerpStructLins(zz, aa) = (VFPerpStructLins(zz, aa) + VFPerpStructLins(MirrorHor, aa)) / 2
                Next aa
            Next zz
        End If
        ' Sized to the full plane count, but filled only from row 1 for the axis plane outward.
        ' Later rows stay zero.
        ReDim TotalLumensArray(NewHor, ginNumberofVertAngles)
        ReDim TotalLumensArrayField(NewHor, ginNumberofVertAngles)
        NewHor = 1
        For zz = AxialHor To ginNumberofHorAngles
            NewVert = 1
            For aa = 1 To ginNumberofVertAngles
                ' The field flag uses a strict greater-than on the mean candela, while the field
                ' lumens above keep cells equal to the tenth.
                If HLumensArray(zz, aa) > gdbLumMaxCd * 0.1 Then
                    TotalLumensArrayField(NewHor, NewVert) = True
                End If
                TotalLumensArray(NewHor, NewVert) = VFStructLins(zz, aa)
                NewVert = NewVert + 1
            Next aa
            NewHor = NewHor + 1
        Next zz
        'Figure up the total zonal lumens for each zone (for street classification)
        For zz = AxialHor To ginNumberofHorAngles
            For aa = 1 To ginNumberofVertAngles
                TotalLumens = TotalLumens + VFStructLins(zz, aa)
                BeamLumens = BeamLumens + VFStuctPhase(zz, aa)
                FieldLumens = FieldLumens + VFPerpStructLins(zz, aa)
            Next
        Next


        ' Example: an outward sum of 500 lm with vertical angles starting at 0 becomes 2000 lm.
        TotalLumens = TotalLumens * VertZonalFac
        BeamLumens = BeamLumens * VertZonalFac
        FieldLumens = FieldLumens * VertZonalFac

    End Sub

    ''' <summary>
    ''' Samples illuminance on the z = 0 plane below a luminaire at height 1, one point per
    ''' (vertical, horizontal) type B angle pair. The result is returned in IllVal with vertical
    ''' index first.
    ''' </summary>
    Public Sub gsbIsoContourTypeB(ByRef IllVal(,) As Single)
        Dim dbIllumPoint As Double
        Dim dbIllum() As Double
        Dim dbX As Double
        Dim dbY As Double
        Dim dbZ As Double
        Dim dbPointX() As Double
        Dim dbPointY() As Double
        Dim dbPointZ() As Double
        Dim inValueCount As Short
        Dim inIndex As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim inNumHorAngles As Integer
        Dim inNumVertAngles As Integer
        Dim inNumPoints As Integer
        Dim inNumGroups As Integer
        Dim inPoint As Integer
        Dim lsnAngleTemp() As Single
        Dim snAngle As Single
        Dim snHorStart() As Single
        Dim snHorEnd() As Single
        Dim snHorStep() As Single
        Dim snVertStart() As Single
        Dim snVertEnd() As Single
        Dim snVertStep() As Single
        Dim snHorAngles() As Single
        Dim snVertAngles() As Single
        Dim snHorAngle As Single
        Dim snVertAngle As Single
        Dim snlumtilt As Single
        Dim snlumorient As Single

        ' One group: 0 to 90 in 2.5° steps, which gives (90 − 0)/2.5 + 1 = 37 horizontal angles.
        Dim GridHorizSpacingTemp As String = "0,90,2.5"
        ' The vertical angle groups come from agiConvertCBFull in the same start,end,step form.
        Dim FirstAngleBaseAndGridTemp As String = agiConvertCBFull
        inNumHorAngles = 0
        '******TRANSLATE THE GRIDS INTO ACCESSIBLE ARRAYS
        'Convert the GridHorizSpacing string into groups of three usable numbers
        Call gsbBreakup(GridHorizSpacingTemp, lsnAngleTemp, inValueCount)

        ' gsbBreakup yields a flat list of numbers, read three at a time as start, end and step.
        inNumGroups = inValueCount / 3
        ReDim snHorStart(inNumGroups)
        ReDim snHorEnd(inNumGroups)
        ReDim snHorStep(inNumGroups)
        inIndex = 0
        For i = 1 To inValueCount Step 3
            inIndex = inIndex + 1
            snHorStart(inIndex) = lsnAngleTemp(i)
            snHorEnd(inIndex) = lsnAngleTemp(i + 1)
            snHorStep(inIndex) = lsnAngleTemp(i + 2)
            ' Each group adds (end − start)/step + 1 angles. For the horizontal grid that is 37,
            ' which sizes snHorAngles.
            inNumHorAngles = inNumHorAngles + ((snHorEnd(inIndex) - snHorStart(inIndex)) / snHorStep(inIndex) + 1)
        Next
        ReDim snHorAngles(inNumHorAngles)
        inIndex = 0
        For i = 1 To inNumGroups
            For snAngle = snHorStart(i) To snHorEnd(i) Step snHorStep(i)
                inIndex = inIndex + 1
                snHorAngles(inIndex) = snAngle
            Next snAngle
        Next i

        '***********THIS IS FOR THE VERTICAL ANGLES
        Call gsbBreakup(FirstAngleBaseAndGridTemp, lsnAngleTemp, inValueCount)

        inNumGroups = inValueCount / 3
        ReDim snVertStart(inNumGroups)
        ReDim snVertEnd(inNumGroups)
        ReDim snVertStep(inNumGroups)
        inIndex = 0
        For i = 1 To inValueCount Step 3
            inIndex = inIndex + 1
            snVertStart(inIndex) = lsnAngleTemp(i)
            snVertEnd(inIndex) = lsnAngleTemp(i + 1)
            snVertStep(inIndex) = lsnAngleTemp(i + 2)
            inNumVertAngles = inNumVertAngles + ((snVertEnd(inIndex) - snVertStart(inIndex)) / snVertStep(inIndex) + 1)
        Next
        ReDim snVertAngles(inNumVertAngles)
        inIndex = 0
        For i = 1 To inNumGroups
            For snAngle = snVertStart(i) To snVertEnd(i) Step snVertStep(i)
                inIndex = inIndex + 1
                snVertAngles(inIndex) = snAngle
            Next snAngle
        Next i
        '*****************ARRAYS ARE NOW FULLY BUILT***************************************************

        inNumPoints = inNumVertAngles * inNumHorAngles
        ReDim dbPointX(inNumPoints)
        ReDim dbPointY(inNumPoints)
        ReDim dbPointZ(inNumPoints)
        ReDim dbIllum(inNumPoints)

        inPoint = 1
        For i = 1 To inNumVertAngles
            For i2 = 1 To inNumHorAngles
                snHorAngle = snHorAngles(i2)
                snVertAngle = snVertAngles(i)
                ' Exact ±90 angles are pulled in to ±89.99 so the tangents and the cosine divisor
                ' below stay finite.
                If snVertAngle = 90 Then
                    snVertAngle = 89.99
                ElseIf snVertAngle = -90 Then
                    snVertAngle = -89.99
                End If
                If snHorAngle = 90 Then
                    snHorAngle = 89.99
                ElseIf snHorAngle = -90 Then
                    snHorAngle = -89.99
                End If
                snVertAngle = snVertAngle * agiRadians : snHorAngle = snHorAngle * agiRadians
                ' Projects the angle pair onto the plane one unit below: x = tan(vertical), y =
                ' −tan(horizontal)/cos(vertical). Example: vertical 45°, horizontal 0° gives (1,
                ' 0).
                dbPointX(inPoint) = Math.Tan(snVertAngle)
                dbPointY(inPoint) = -Math.Tan(snHorAngle) / Math.Cos(snVertAngle)
                dbPointZ(inPoint) = 0
                inPoint = inPoint + 1
            Next i2
        Next i

        'then do the calculations
        gsnLuminaireFactor = 1
        gsnTiltFactor = 1
        gsnUnitsFactor = 1

        ' One luminaire at (0, 0, 1) serves every point in the loop.
        Call gsbLuminaireLocation(0, 0, 1, 0, 0, 0, 0, 1)

        For inPoint = 1 To inNumPoints
            dbX = dbPointX(inPoint)
            dbY = dbPointY(inPoint)
            dbZ = dbPointZ(inPoint)
            ' Every point here has z = 0, so tilt and orientation are 0 for each sample.
            If dbZ = 0 Then
                snlumtilt = 0
                snlumorient = 0
            Else
                snlumtilt = 0
                snlumorient = 180
            End If
            dbIllumPoint = 0
            ' The illuminance comes back through the ByRef sixth argument; the function's return
            ' value is not used here.
            Call gfnCalcPtxPt(dbX, dbY, dbZ, snlumtilt, snlumorient, dbIllumPoint, False, False)
            dbIllum(inPoint) = dbIllum(inPoint) + dbIllumPoint
        Next

        'Now output ILLVAL()
        ReDim IllVal(inNumVertAngles, inNumHorAngles)
        inIndex = 1
        For i = 1 To inNumVertAngles
            For i2 = 1 To inNumHorAngles
                IllVal(i, i2) = dbIllum(inIndex)
                inIndex = inIndex + 1
            Next i2
        Next i
    End Sub

End Module
