' Works over the photometric grid shared through module state: gsnHorAngles and gsnVertAngles hold
' the lateral and vertical angles, ginNumberofHorAngles and ginNumberofVertAngles hold their
' counts, and gdbCandela(lateral, vertical) holds the intensities. One routine reads that grid to
' test whether intensity at or past a cutoff angle reaches a threshold, using
' gsbInterpolateOverloadDS to interpolate between planes and between vertical angles. Another
' routine can rescale gdbCandela for a new lamp, resample the grid so 30, 60, 80, 90 and 100
' degrees are sample angles, and sum lumens into ten front, back and up zones. It then restores
' the grid and gsnTotalLumens. The remaining code turns a zone value into plot segments and splits
' a path string into its parts.
Partial Module Module1

    ''' <summary>
    ''' Returns True as soon as a candela value reaches HalfMaxCd at or beyond the computed vertical
    ''' angle, and no higher than 90 degrees, in any sampled lateral angle; otherwise it stays
    ''' False, the default. LongL and LongH set the range of lateral angles, and DistCutoff sets
    ''' both that range and the vertical angle tested in each plane.
    ''' </summary>
    Public Function gfnIESClass(ByRef LongL As Single, ByRef LongH As Single, ByRef DistCutoff As Single, ByRef HalfMaxCd As Double, ByRef AsyChk As Boolean) As Boolean
        Dim snInterpVerts As Single
        Dim CandelaToFind As Double
        Dim snTempCandela() As Double
        Dim db1, db2 As Double
        Dim sn1, sn2, sn4 As Single
        '/* given distance to the cutoff, (and observer height if specified),
        '             determine the vertical angle subtended at the luminaire
        '             use arctache of both the H and L distance meas
        Dim TempAngV1 As Single
        ' The ratio LongL/DistCutoff becomes an angle in degrees: LongL = 10 and DistCutoff = 10
        ' give 45, and LongH = 20 below gives about 63.43. These angles are later matched against
        ' gsnHorAngles, so they act as lateral angles.
        TempAngV1 = System.Math.Atan(LongL / DistCutoff) * agiDegrees
        ' Atan returns -90 to 90 degrees, so a negative ratio is moved into the 90 to 180 range;
        ' -45 becomes 135.
        If TempAngV1 < 0 Then TempAngV1 = 180 + TempAngV1
        Dim TempAngV2 As Single
        TempAngV2 = System.Math.Atan(LongH / DistCutoff) * agiDegrees
        If TempAngV2 < 0 Then TempAngV2 = 180 + TempAngV2
        ' With AsyChk set, the angles are mirrored about 360, so 45 and 63.43 become 315 and
        ' 296.57, which reverses their order.
        If AsyChk Then
            TempAngV1 = 360 - TempAngV1
            TempAngV2 = 360 - TempAngV2
        End If
        ' The step loop below needs the lower angle first, so after mirroring 315 and 296.57 are
        ' swapped into ascending order.
        If TempAngV2 < TempAngV1 Then
            Dim sntemp As Single
            sntemp = TempAngV1
            TempAngV1 = TempAngV2
            TempAngV2 = sntemp
        End If
        '/************ now determine the photometry in that plane, and check
        '            to see if Cd at that angle >= CutoffCandela ****
        Dim i9 As Single
        ' Ten equal steps give eleven sampled angles; 45 to 63.43 gives a step of about 1.843.
        i9 = (TempAngV2 - TempAngV1) / 10
        ' Equal angles take the one sample, since a zero step would never end the loop.
        If i9 = 0 Then i9 = 1
        ' The extra half step keeps the last angle in the loop when Single rounding makes the
        ' running value land just past TempAngV2.
        For iA As Single = TempAngV1 To TempAngV2 + i9 / 2 Step i9
            'iA = Angles to check
            For i1 As Integer = 1 To ginNumberofHorAngles
                'i1 = Hor Angle Position
                If gsnHorAngles(i1) = iA Then
                    'We have an interp
                    ReDim snTempCandela(ginNumberofVertAngles)
                    For i2 As Integer = 1 To (ginNumberofVertAngles)
                        'snTempCandela = Array of candela vals with one Findtheta
                        snTempCandela(i2) = gdbCandela(i1, i2)
                    Next i2
                    ' The vertical angle tested in this plane is Atan(DistCutoff / cos(lateral)).
                    ' With DistCutoff = 1 it is 45 degrees at lateral 0 and about 63.43 at lateral
                    ' 60, so the tested angle rises as the plane turns away.
                    snInterpVerts = System.Math.Atan(DistCutoff / System.Math.Cos(gsnHorAngles(i1) * agiRadians)) * agiDegrees
                    For J1 As Integer = 1 To (ginNumberofVertAngles)
                        'J1 = Vert Angle Position
                        If gsnVertAngles(J1) <= 90 Then
                            ' When snInterpVerts falls between this vertical angle and the one
                            ' before it, the candela at exactly snInterpVerts is interpolated from
                            ' that pair.
                            If gsnVertAngles(J1) >= snInterpVerts And gsnVertAngles(J1 - 1) <= snInterpVerts Then
                                sn1 = gsnVertAngles(J1 - 1)
                                db1 = snTempCandela(J1 - 1)
                                sn2 = gsnVertAngles(J1)
                                db2 = snTempCandela(J1)
                                sn4 = snInterpVerts
                                ' The value left in CandelaToFind after the call is taken as the
                                ' candela at sn4 and compared with HalfMaxCd.
                                gsbInterpolateOverloadDS(db1, sn1, db2, sn2, CandelaToFind, sn4)
                                If CandelaToFind >= HalfMaxCd Then
                                    gfnIESClass = True
                                    Exit For
                                Else
                                    ' A miss at the interpolated point does not end the search;
                                    ' the ElseIf branch still checks later vertical angles up to
                                    ' 90.
                                    Continue For
                                End If
                            ElseIf gsnVertAngles(J1) >= snInterpVerts AndAlso snTempCandela(J1) >= HalfMaxCd Then
                                gfnIESClass = True
                                Exit For
                            End If
                        End If
                    Next J1
                    ' Leaving the lateral loop stops only the scan for this angle; the outer loop
                    ' goes on, but nothing ever sets the result back to False.
                    If gfnIESClass Then
                        Exit For
                    End If
                ElseIf gsnHorAngles(i1) > iA And gsnHorAngles(i1 - 1) < iA Then
                    'We have to interpolate the angle
                    ReDim snTempCandela(ginNumberofVertAngles)
                    For i2 As Integer = 1 To (ginNumberofVertAngles)
                        'first get vert angles
                        sn1 = gsnHorAngles(i1 - 1)
                        db1 = gdbCandela(i1 - 1, i2)
                        sn2 = gsnHorAngles(i1)
                        db2 = gdbCandela(i1, i2)
                        sn4 = iA
                        gsbInterpolateOverloadDS(db1, sn1, db2, sn2, CandelaToFind, sn4)
                        snTempCandela(i2) = CandelaToFind
                    Next i2
                    ' Uses the same vertical-angle formula as the exact-match branch, applied to
                    ' the interpolated lateral angle iA.
                    snInterpVerts = System.Math.Atan(DistCutoff / System.Math.Cos(iA * agiRadians)) * agiDegrees
                    ' Runs the same search as for an exact match, on the interpolated column.
                    For i3 As Integer = 1 To (ginNumberofVertAngles)
                        If gsnVertAngles(i3) <= 90 Then
                            If gsnVertAngles(i3) >= snInterpVerts And gsnVertAngles(i3 - 1) <= snInterpVerts Then
                                sn1 = gsnVertAngles(i3 - 1)
                                db1 = snTempCandela(i3 - 1)
                                sn2 = gsnVertAngles(i3)
                                db2 = snTempCandela(i3)
                                sn4 = snInterpVerts
                                gsbInterpolateOverloadDS(db1, sn1, db2, sn2, CandelaToFind, sn4)
                                If CandelaToFind >= HalfMaxCd Then
                                    gfnIESClass = True
                                    Exit For
                                Else
                                    Continue For
                                End If
                            ElseIf gsnVertAngles(i3) >= snInterpVerts AndAlso snTempCandela(i3) >= HalfMaxCd Then
                                gfnIESClass = True
                                Exit For
                            End If
                        End If
                    Next i3
                    If gfnIESClass Then
                        Exit For
                    End If
                End If
            Next i1
        Next iA
        Exit Function
    End Function


    ''' <summary>
    ''' Fills the ten zone outputs with lumens computed from the shared candela grid, scaled for
    ''' CurLampLumens when it differs from OrigLampLumens. The grid and gsnTotalLumens are put back
    ''' before returning, so callers see the file values unchanged.
    ''' </summary>
    Public Sub gsbCalcLCSZones(ByRef OrigLampLumens As Single, ByRef CurLampLumens As Single, ByRef NumberLamps As Short, ByRef Multiplier As Single, ByRef Watts As Single, ByRef BallastFactor As Single, ByRef FL As Single, ByRef FM As Single, ByRef FH As Single, ByRef FVH As Single, ByRef BL As Single, ByRef BM As Single, ByRef BH As Single, ByRef BVH As Single, ByRef UL As Single, ByRef UH As Single)

        'Intensity files or files without lumen information
        If ginPhotoType = 2 Or gsnTotalLumens = -1 Then
            'Set LCS Zone numbers to zero
            FL = 0 : FM = 0 : FH = 0 : FVH = 0
            BL = 0 : BM = 0 : BH = 0 : BVH = 0
            UL = 0 : UH = 0
            ' Leaving here returns all zones as zero and leaves gdbCandela and gsnTotalLumens
            ' untouched.
            Exit Sub

        End If

        Dim lnZone90, lnZone30, lnZone60, lnZone80, lnZone100 As Boolean
        Dim lnLampChange, lnAllowNewVal As Boolean
        Dim snNewVertAngles(), snNewHorAngles(), snZoneLumens() As Single
        Dim snPercentFloodRemaining, snMultiplier As Single
        Dim dbCurHorAngles(,), dbNewCandela(,) As Double
        Dim dbSectionArea, dbTempCand As Double
        Dim lnIndex, lnCountVertAngles, lnCountHorAngles As Integer
        Dim lnCtr, lnCtr2, lnCtr3, lnCtr4, lnCtrHor, lnCtrVert As Integer
        Dim sn4, sn5, sn7, sn8, sn9, snSysRes, sn14, sn17 As Single
        Dim lnZone1, lnZone2 As Short
        Dim lnPlotHorAngles, lnPlotVertAngles As String

        'First Check for a Lamp Change
        If CurLampLumens <> OrigLampLumens Then
            'Adjustment for change in lamp
            lnLampChange = True
            sn4 = OrigLampLumens
            sn5 = Multiplier
            sn7 = Watts
            ' Lamp ratio: 8000 current lumens over 10000 original lumens gives 0.8.
            snPercentFloodRemaining = CurLampLumens / OrigLampLumens
            ' Multiplying and dividing by sn5 cancels whenever Multiplier is nonzero, so each
            ' candela is scaled by the lamp ratio alone.
            snMultiplier = (sn5 * snPercentFloodRemaining) / sn5
            ' gsnTotalLumens is shared state; it is set to the new lamp total here and reset to
            ' OrigLampLumens * NumberLamps at the end.
            If OrigLampLumens > 0 Then gsnTotalLumens = CurLampLumens * NumberLamps
            '/**** Store orig vals, and convert file to new ones to Lamp Lumens **
            ReDim dbCurHorAngles(ginNumberofHorAngles, ginNumberofVertAngles)
            For i1 As Integer = 1 To ginNumberofHorAngles
                For i2 As Integer = 1 To ginNumberofVertAngles
                    'Save original Values
                    dbCurHorAngles(i1, i2) = gdbCandela(i1, i2)
                    'Calculate New Values with snMultiplier
                    gdbCandela(i1, i2) = gdbCandela(i1, i2) * snMultiplier
                Next i2
            Next i1
        End If
        lnIndex = ginNumberofVertAngles
        '/*** Check to see if 90 degree entire profile has been entered ***
        If gsnVertAngles(lnIndex) = 90 Then
            lnZone100 = True
        End If
        ' Each flag records whether a zone boundary is itself a stored vertical angle; the values
        ' must match exactly.
        For lnCtr3 = 1 To lnIndex
            Select Case gsnVertAngles(lnCtr3)
                'SETS UP 30, 60, 80, 90, (CAN ONLY SET LOWER ZONE IF NO 100 ZONES) and 100
                Case 30
                    lnZone30 = True
                Case 60
                    lnZone60 = True
                Case 80
                    lnZone80 = True
                Case 90
                    lnZone90 = True
                Case 100
                    lnZone100 = True
            End Select
        Next lnCtr3
        ' If any boundary is missing, the grid is resampled so that each boundary becomes a sample
        ' angle; otherwise the grid is copied unchanged.
        If lnZone30 = False Or lnZone60 = False Or lnZone80 = False Or lnZone90 = False Or lnZone100 = False Then
            '*** Create new arrays with 30, 60, 80, and 90
            sn9 = 0
            gsbInitPTxPt(0, 0, sn9)
            If ginNumberofHorAngles = 1 Then
                ' A single plane is written as one start, end and step triple, with step 1.
                lnPlotHorAngles = Str(gsnHorAngles(1)) & "," & Str(gsnHorAngles(1)) & ", 1"
            Else
                lnPlotHorAngles = "" 'Starts the ""
                sn5 = gsnHorAngles(1)
                sn4 = gsnHorAngles(2)
                ' Angles are encoded as runs of start, end and step. The first run's step is the
                ' gap between the first two angles, rounded by gfnRoundSysResOverloadS.
                sn8 = sn4 - sn5
                snSysRes = gfnRoundSysResOverloadS(sn8)
                For lnCtr = 3 To ginNumberofHorAngles
                    sn8 = gsnHorAngles(lnCtr) - gsnHorAngles(lnCtr - 1)
                    ' A gap that rounds to the current step extends the run, and sn4 then moves to
                    ' this angle.
                    If gfnRoundSysResOverloadS(sn8) = snSysRes Then
                    Else
                        If lnPlotHorAngles <> "" Then lnPlotHorAngles = lnPlotHorAngles & ","
                        ' A changed gap closes the run. For angles 0, 10, 20, 30, 45, 60 this
                        ' writes 0, 30, 10 and starts a run at 45 with step 15; the final flush
                        ' then adds 45, 60, 15. Str puts a leading space before each positive
                        ' number.
                        lnPlotHorAngles = lnPlotHorAngles & Str(sn5) & "," & Str(sn4) & "," & Str(snSysRes)
                        If (lnCtr + 1) <= ginNumberofHorAngles Then
                            sn5 = gsnHorAngles(lnCtr)
                            sn8 = gsnHorAngles(lnCtr + 1) - gsnHorAngles(lnCtr)
                            snSysRes = gfnRoundSysResOverloadS(sn8)
                            Continue For
                        Else
                            ' If the changed gap is at the last angle, that angle is written as
                            ' its own one-point run, and snSysRes is zeroed so no final flush
                            ' follows. For example, 0, 10, 20, 35 gives 0, 20, 10, 35, 35, 1.
                            lnPlotHorAngles = lnPlotHorAngles & "," & Str(gsnHorAngles(lnCtr)) & "," & Str(gsnHorAngles(lnCtr)) & "," & Str(1)
                            snSysRes = 0
                            Exit For
                        End If
                    End If
                    sn4 = gsnHorAngles(lnCtr)
                Next lnCtr
                ' Writes the run still open when the loop ends; with only two angles the loop
                ' never runs, and this writes the single run.
                If snSysRes <> 0 Then
                    If lnPlotHorAngles <> "" Then lnPlotHorAngles = lnPlotHorAngles & ","
                    lnPlotHorAngles = lnPlotHorAngles & Str(sn5) & "," & Str(sn4) & "," & Str(snSysRes)
                End If
            End If
            '/*** START LAMP ZONE SPECIFIED CODE ****
            lnCountVertAngles = 0
            ReDim snNewVertAngles(0)
            ' Each gap that strictly crosses a boundary gets that boundary inserted after its
            ' lower angle; for 25 and 35, both 25 and 30 are added. Only the first matching
            ' boundary in the list is inserted per gap, so a gap from 25 to 65 gains 30 but not
            ' 60.
            For lnCtr = 1 To ginNumberofVertAngles - 1
                If gsnVertAngles(lnCtr) < 30 And gsnVertAngles(lnCtr + 1) > 30 Then
                    lnCountVertAngles = lnCountVertAngles + 2
                    ReDim Preserve snNewVertAngles(lnCountVertAngles)
                    snNewVertAngles(lnCountVertAngles - 1) = gsnVertAngles(lnCtr) : snNewVertAngles(lnCountVertAngles) = 30
                ElseIf gsnVertAngles(lnCtr) < 60 And gsnVertAngles(lnCtr + 1) > 60 Then
                    lnCountVertAngles = lnCountVertAngles + 2
                    ReDim Preserve snNewVertAngles(lnCountVertAngles)
                    snNewVertAngles(lnCountVertAngles - 1) = gsnVertAngles(lnCtr) : snNewVertAngles(lnCountVertAngles) = 60
                ElseIf gsnVertAngles(lnCtr) < 80 And gsnVertAngles(lnCtr + 1) > 80 Then
                    lnCountVertAngles = lnCountVertAngles + 2
                    ReDim Preserve snNewVertAngles(lnCountVertAngles)
                    snNewVertAngles(lnCountVertAngles - 1) = gsnVertAngles(lnCtr) : snNewVertAngles(lnCountVertAngles) = 80
                ElseIf gsnVertAngles(lnCtr) < 90 And gsnVertAngles(lnCtr + 1) > 90 Then
                    lnCountVertAngles = lnCountVertAngles + 2
                    ReDim Preserve snNewVertAngles(lnCountVertAngles)
                    snNewVertAngles(lnCountVertAngles - 1) = gsnVertAngles(lnCtr) : snNewVertAngles(lnCountVertAngles) = 90
                ElseIf gsnVertAngles(lnCtr) < 100 And gsnVertAngles(lnCtr + 1) > 100 Then
                    lnCountVertAngles = lnCountVertAngles + 2
                    ReDim Preserve snNewVertAngles(lnCountVertAngles)
                    snNewVertAngles(lnCountVertAngles - 1) = gsnVertAngles(lnCtr) : snNewVertAngles(lnCountVertAngles) = 100
                Else
                    lnCountVertAngles = lnCountVertAngles + 1
                    ReDim Preserve snNewVertAngles(lnCountVertAngles)
                    snNewVertAngles(lnCountVertAngles) = gsnVertAngles(lnCtr)
                End If
            Next
            ' The last stored vertical angle is added separately because the loop stops one short
            ' in order to look at pairs.
            lnCountVertAngles = lnCountVertAngles + 1
            ReDim Preserve snNewVertAngles(lnCountVertAngles)
            snNewVertAngles(lnCountVertAngles) = gsnVertAngles(ginNumberofVertAngles)
            ' The extended vertical list is encoded into runs the same way as the lateral angles.
            lnPlotVertAngles = ""
            sn5 = snNewVertAngles(1)
            sn4 = snNewVertAngles(2)
            sn8 = sn4 - sn5
            snSysRes = gfnRoundSysResOverloadS(sn8)
            For lnCtr = 3 To lnCountVertAngles
                sn8 = snNewVertAngles(lnCtr) - snNewVertAngles(lnCtr - 1)
                If gfnRoundSysResOverloadS(sn8) = snSysRes Then
                Else
                    If lnPlotVertAngles <> "" Then lnPlotVertAngles = lnPlotVertAngles & ","
                    lnPlotVertAngles = lnPlotVertAngles & Str(sn5) & "," & Str(sn4) & "," & Str(snSysRes)
                    If (lnCtr + 1) <= lnCountVertAngles Then
                        sn5 = snNewVertAngles(lnCtr)
                        sn8 = snNewVertAngles(lnCtr + 1) - snNewVertAngles(lnCtr)
                        snSysRes = gfnRoundSysResOverloadS(sn8)
                        Continue For
                    Else
                        lnPlotVertAngles = lnPlotVertAngles & "," & Str(snNewVertAngles(lnCtr)) & "," & Str(snNewVertAngles(lnCtr)) & "," & Str(1)
                        snSysRes = 0
                        Exit For
                    End If
                End If
                sn4 = snNewVertAngles(lnCtr)
            Next lnCtr
            If snSysRes <> 0 Then
                If lnPlotVertAngles <> "" Then lnPlotVertAngles = lnPlotVertAngles & ","
                lnPlotVertAngles = lnPlotVertAngles & Str(sn5) & "," & Str(sn4) & "," & Str(snSysRes)
            End If
            ' Later steps read the resampled grid from the counts, snNewVertAngles, snNewHorAngles
            ' and dbNewCandela passed here.
            gsbConvertPhotoFileTemp(lnPlotHorAngles, lnPlotVertAngles, 0, lnCountVertAngles, lnCountHorAngles, snNewVertAngles, snNewHorAngles, dbNewCandela)
        Else
            ' All boundaries already exist, so the working grid is a plain copy of the shared one.
            lnCountVertAngles = ginNumberofVertAngles
            lnCountHorAngles = ginNumberofHorAngles
            ReDim snNewVertAngles(lnCountVertAngles)
            ReDim snNewHorAngles(lnCountHorAngles)
            ReDim dbNewCandela(lnCountHorAngles, lnCountVertAngles)
            For lnCtr2 = 1 To lnCountHorAngles
                snNewHorAngles(lnCtr2) = gsnHorAngles(lnCtr2)
                For lnCtr3 = 1 To lnCountVertAngles
                    snNewVertAngles(lnCtr3) = gsnVertAngles(lnCtr3)
                    dbNewCandela(lnCtr2, lnCtr3) = gdbCandela(lnCtr2, lnCtr3)
                Next lnCtr3
            Next lnCtr2
        End If
        '/*** CHECKS FOR AZIMUTH %FLOOD INPUT OF 1 = 180, .5 = 90, & .75 = 135 DEGREES AZIMUTH****
        'See if pattern is C0-C180
        If lnCountHorAngles = 1 Then
            sn14 = 2
            lnAllowNewVal = True
        ElseIf snNewHorAngles(1) = 0 Then
            If snNewHorAngles(lnCountHorAngles) = 90 Then 'Is a C0-C90 Fixture
                sn14 = 2
                lnAllowNewVal = True
            ElseIf snNewHorAngles(lnCountHorAngles) = 180 Then 'Is a C0-C180 Fixture
                sn14 = 1
                lnAllowNewVal = False
            Else 'Is An Odd Ball Fixture  '
                sn14 = 1
                lnAllowNewVal = False
            End If
        Else 'Is C90-C270 or C180-C180 Or C270-C450
            sn14 = 1.333
            lnAllowNewVal = True
        End If
        ' Indexes 1 to 4 are front low, medium, high and very high, 5 to 8 are the same zones at
        ' the back, and 9 and 10 are up low and up high. Index 0 collects contributions that are
        ' not mirrored and is never read.
        ReDim snZoneLumens(10)
        If lnCountHorAngles = 1 Then
            lnIndex = lnCountVertAngles - 1
            For lnCtr3 = 1 To lnIndex
                ' 2π times the cosine difference is the solid angle of the band between two
                ' vertical angles; 0 to 30 degrees gives about 0.842.
                dbSectionArea = Math.Abs(6.283185308 * (Math.Cos(snNewVertAngles(lnCtr3 + 1) * agiRadians) - Math.Cos(snNewVertAngles(lnCtr3) * agiRadians))) 'Gets the surface area of the section
                dbTempCand = (dbNewCandela(1, lnCtr3) + dbNewCandela(1, lnCtr3 + 1)) / 2 'Gets the symetrically creates an average candela for the two end
                ' For a single plane the band is treated as symmetric: half of it (sn14 = 2) goes
                ' to a front zone and half to the matching back zone.
                sn17 = (dbSectionArea * dbTempCand) / sn14
                If snNewVertAngles(lnCtr3 + 1) <= 90 Then
                    If snNewVertAngles(lnCtr3 + 1) <= 30 Then
                        lnZone1 = 1
                        lnZone2 = 5
                    ElseIf snNewVertAngles(lnCtr3 + 1) <= 60 Then
                        lnZone1 = 2
                        lnZone2 = 6
                    ElseIf snNewVertAngles(lnCtr3 + 1) <= 80 Then
                        lnZone1 = 3
                        lnZone2 = 7
                    ElseIf snNewVertAngles(lnCtr3 + 1) <= 90 Then
                        lnZone1 = 4
                        lnZone2 = 8
                    End If
                    snZoneLumens(lnZone1) = snZoneLumens(lnZone1) + sn17
                    snZoneLumens(lnZone2) = snZoneLumens(lnZone2) + sn17
                Else
                    If snNewVertAngles(lnCtr3 + 1) <= 100 Then
                        lnZone1 = 9
                    Else
                        lnZone1 = 10
                    End If
                    ' Bands above 90 degrees put the whole band, as twice the half value, into one
                    ' up zone: 9 up to 100 degrees, 10 beyond.
                    snZoneLumens(lnZone1) = snZoneLumens(lnZone1) + (sn17 * 2)
                End If
            Next lnCtr3
        Else
            lnCtr4 = lnCountHorAngles - 1
            For lnCtr2 = 1 To lnCtr4
                lnIndex = lnCountVertAngles - 1
                For lnCtr3 = 1 To lnIndex
                    '1st find area of the section
                    dbSectionArea = Math.Abs(6.283185308 * (Math.Cos(snNewVertAngles(lnCtr3 + 1) * agiRadians) - Math.Cos(snNewVertAngles(lnCtr3) * agiRadians)))
                    '2nd divide by the number of times it goes around the sphere.
                    dbSectionArea = dbSectionArea / (snNewHorAngles(lnCountHorAngles) / (snNewHorAngles(lnCtr2 + 1) - snNewHorAngles(lnCtr2)))
                    '3rd Get an average candlepower for this section.
                    dbTempCand = (dbNewCandela(lnCtr2, lnCtr3) + dbNewCandela(lnCtr2, lnCtr3 + 1) + dbNewCandela(lnCtr2 + 1, lnCtr3) + dbNewCandela(lnCtr2 + 1, lnCtr3 + 1)) / 4
                    '4th Multiply the average candlepower by the area and divide by the lumens to go around the sphere(either 2 or 1.333)
                    sn17 = (dbSectionArea * dbTempCand) / sn14
                    '-----LCS
                    'We need to see here which zones to plot sn17 to
                    If snNewVertAngles(lnCtr3 + 1) <= 90 Then 'One Main Axis 0 to 90
                        ' Wedges that end at or before 90 degrees lateral, or start at 270 or
                        ' beyond, count as front; all others count as back. For a C90 to C270 grid
                        ' every wedge is back, the fractions sum to 180/270, and dividing by 1.333
                        ' leaves about half the band in the back zones and half mirrored to the
                        ' front.
                        If snNewHorAngles(lnCtr2 + 1) <= 90 Or snNewHorAngles(lnCtr2) >= 270 Then 'OK to plot on angle
                            If snNewVertAngles(lnCtr3 + 1) <= 30 Then 'In the 0 to 30 Zone
                                lnZone1 = 1 'Front Low
                                If lnAllowNewVal = True Then
                                    lnZone2 = 5 'Back Low
                                Else
                                    lnZone2 = 0
                                End If
                            ElseIf snNewVertAngles(lnCtr3 + 1) <= 60 Then 'In the 30 to 60 Zone
                                lnZone1 = 2 'Front Med
                                If lnAllowNewVal = True Then
                                    lnZone2 = 6 'Back Med
                                Else
                                    lnZone2 = 0
                                End If
                            ElseIf snNewVertAngles(lnCtr3 + 1) <= 80 Then 'In the 60 to 80 Zone
                                lnZone1 = 3 'Front High
                                If lnAllowNewVal = True Then
                                    lnZone2 = 7 'Back High
                                Else
                                    lnZone2 = 0
                                End If
                            ElseIf snNewVertAngles(lnCtr3 + 1) <= 90 Then 'In the 80 to 90 Zone
                                lnZone1 = 4 'Front VHigh
                                If lnAllowNewVal = True Then
                                    lnZone2 = 8 'Back VHigh
                                Else
                                    lnZone2 = 0
                                End If
                            End If
                            snZoneLumens(lnZone1) = snZoneLumens(lnZone1) + sn17
                            ' When mirroring is off, lnZone2 is 0, so this adds to the unread
                            ' slot.
                            snZoneLumens(lnZone2) = snZoneLumens(lnZone2) + sn17
                        Else 'Need to plot on the next box back (180 - 270 degree plane) (The 180 to 270)
                            If snNewVertAngles(lnCtr3 + 1) <= 30 Then 'In the 0 to 30 Zone
                                lnZone1 = 5 'Back Low
                                If lnAllowNewVal = True Then
                                    lnZone2 = 1 'Front Low
                                Else
                                    lnZone2 = 0
                                End If
                            ElseIf snNewVertAngles(lnCtr3 + 1) <= 60 Then 'In the 30 to 60 Zone
                                lnZone1 = 6 'Back Med
                                If lnAllowNewVal = True Then
                                    lnZone2 = 2 'Front Med
                                Else
                                    lnZone2 = 0
                                End If
                            ElseIf snNewVertAngles(lnCtr3 + 1) <= 80 Then
                                lnZone1 = 7 'Back High
                                If lnAllowNewVal = True Then
                                    lnZone2 = 3 'Front High
                                Else
                                    lnZone2 = 0
                                End If
                            ElseIf snNewVertAngles(lnCtr3 + 1) <= 90 Then
                                lnZone1 = 8 'Back VHigh
                                If lnAllowNewVal = True Then
                                    lnZone2 = 4 'Front VHigh
                                Else
                                    lnZone2 = 0
                                End If
                            End If
                            snZoneLumens(lnZone1) = snZoneLumens(lnZone1) + sn17
                            snZoneLumens(lnZone2) = snZoneLumens(lnZone2) + sn17 'Both go in this circular max.cd. wedge
                        End If
                    Else 'Above 90 degrees goes to the up zones
                        If snNewVertAngles(lnCtr3 + 1) <= 100 Then
                            lnZone1 = 9
                            If lnAllowNewVal = True Then
                                ' Up zones mirror onto themselves, so an allowed mirror counts
                                ' each up wedge twice in the same zone.
                                lnZone2 = 9
                            Else
                                lnZone2 = 0
                            End If
                        Else
                            lnZone1 = 10
                            If lnAllowNewVal = True Then
                                lnZone2 = 10
                            Else
                                lnZone2 = 0
                            End If
                        End If
                        snZoneLumens(lnZone1) = snZoneLumens(lnZone1) + sn17
                        snZoneLumens(lnZone2) = snZoneLumens(lnZone2) + sn17
                    End If
                Next lnCtr3
            Next lnCtr2
        End If
        ' Only indexes 1 to 10 reach the outputs.
        FL = snZoneLumens(1)
        FM = snZoneLumens(2)
        FH = snZoneLumens(3)
        FVH = snZoneLumens(4)
        BL = snZoneLumens(5)
        BM = snZoneLumens(6)
        BH = snZoneLumens(7)
        BVH = snZoneLumens(8)
        UL = snZoneLumens(9)
        UH = snZoneLumens(10)
        '/**** put back original candela values (if changed for a
        '    lamp change) **********************************
        If lnLampChange Then 'First put back Original Lamp Lumens
            ' Restoring both the total and each candela value keeps the lamp scaling local to this
            ' call.
            gsnTotalLumens = OrigLampLumens * NumberLamps
            For lnCtrHor = 1 To ginNumberofHorAngles
                For lnCtrVert = 1 To ginNumberofVertAngles
                    gdbCandela(lnCtrHor, lnCtrVert) = dbCurHorAngles(lnCtrHor, lnCtrVert)
                Next lnCtrVert
            Next lnCtrHor
        End If
    End Sub
    ''' <summary>
    ''' Adds a wedge for one zone value to the plot arrays: a fan of spokes filling the wedge, an
    ''' arc from Angle1 to Angle2 and two radial edges. The arc radius is LCSValue times
    ''' CenterXOffset / MaxLCSValue, so a value equal to MaxLCSValue reaches CenterXOffset from the
    ''' centre.
    ''' </summary>
    Public Sub gsbAddLCSLines(ByRef Angle1 As Single, ByRef Angle2 As Single, ByRef CenterX As Single, ByRef CenterY As Single, ByRef CenterXOffset As Single, ByRef MaxLCSValue As Single, ByRef LCSValue As Single, ByRef LCSColor As Integer, ByRef PlotX1() As Single, ByRef PlotY1() As Single, ByRef PlotX2() As Single, ByRef PlotY2() As Single, ByRef PlotColor() As Integer)
        'Add LCS lines
        Dim dRadAngle, dIncr, dAngle, SingLen, CurX, NewX, CurY, NewY As Single
        ' Spokes every 0.3 degrees fill the wedge densely.
        dIncr = 0.3
        dAngle = Angle1
        CurX = CenterX
        CurY = CenterY
        'Line at angles within 0.05 from LCS
        Do
            dRadAngle = agiRadians * dAngle
            ' Spokes stop 0.05 value units short of the arc. With CenterXOffset 200 and
            ' MaxLCSValue 1, a value of 0.5 gives an arc radius of 100 and spokes of 90.
            SingLen = (LCSValue - 0.05) * (CenterXOffset / MaxLCSValue)
            ' Angles run clockwise from straight up: x grows with the sine and y shrinks with the
            ' cosine because screen y points down. CurX and CurY stay at the centre in this loop,
            ' so every segment is a spoke.
            NewX = CenterX + Math.Sin(dRadAngle) * SingLen
            NewY = CenterY - Math.Cos(dRadAngle) * SingLen
            gsbAddPlotLine(LCSColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, CurX, CurY, NewX, NewY)
            dAngle = dAngle + dIncr
        Loop Until dAngle >= Angle2
        dAngle = Angle1
        ' The arc is drawn as chords between points 5 degrees apart.
        Do
            dRadAngle = agiRadians * dAngle
            SingLen = (LCSValue * (CenterXOffset / MaxLCSValue))
            NewX = CenterX + Math.Sin(dRadAngle) * SingLen
            NewY = CenterY - Math.Cos(dRadAngle) * SingLen
            ' The first point only sets where the first chord starts, since CurX and CurY still
            ' hold the centre.
            If dAngle > Angle1 Then
                gsbAddPlotLine(LCSColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, CurX, CurY, NewX, NewY)
            End If
            If dAngle = Angle2 Then
                Exit Do
            Else
                CurX = NewX : CurY = NewY
                dAngle = dAngle + 5
                ' Clamping makes the last point land exactly on Angle2, which the equality test
                ' needs in order to end the loop; 0 to 12 gives points at 0, 5, 10 and 12.
                If dAngle > Angle2 Then dAngle = Angle2
            End If
        Loop
        dAngle = Angle1
        Do
            dRadAngle = agiRadians * dAngle
            SingLen = (LCSValue * (CenterXOffset / MaxLCSValue))
            NewX = CenterX + Math.Sin(dRadAngle) * SingLen
            NewY = CenterY - Math.Cos(dRadAngle) * SingLen
            If dAngle > Angle1 Then
                gsbAddPlotLine(LCSColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, CurX, CurY, NewX, NewY)
            End If
            If dAngle = Angle2 Then
                Exit Do
            Else
                CurX = NewX : CurY = NewY
                dAngle = dAngle + 5
                If dAngle > Angle2 Then dAngle = Angle2
            End If
        Loop
        'Line from center at the first angle
        CurX = CenterX
        CurY = CenterY
        ' The two radial edges close the wedge, running from the centre out to the arc.
        dRadAngle = agiRadians * Angle1
        SingLen = (LCSValue * (CenterXOffset / MaxLCSValue))
        NewX = CenterX + Math.Sin(dRadAngle) * SingLen
        NewY = CenterY - Math.Cos(dRadAngle) * SingLen
        gsbAddPlotLine(LCSColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, CurX, CurY, NewX, NewY)
        'Line from center at the second angle
        CurX = CenterX
        CurY = CenterY
        dRadAngle = agiRadians * Angle2
        SingLen = (LCSValue * (CenterXOffset / MaxLCSValue))
        NewX = CenterX + Math.Sin(dRadAngle) * SingLen
        NewY = CenterY - Math.Cos(dRadAngle) * SingLen
        gsbAddPlotLine(LCSColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, CurX, CurY, NewX, NewY)
    End Sub

    ''' <summary>
    ''' Splits a backslash-separated path held in lstFileName. lstDrivePath gets everything up to
    ''' and including the last backslash, lstExt gets the text from the last dot on, and lstFileName
    ''' itself is overwritten with the bare name.
    ''' </summary>
    Public Sub gsbSplitFilename(ByRef lstFileName As String, ByRef lstDrivePath As String, ByRef lstExt As String)
        Dim lnCtr, lnCtr2 As Integer

        lstDrivePath = ""
        ' Scanning backwards finds the last backslash; if there is none, the For loop leaves lnCtr
        ' at 0 and lstDrivePath stays empty.
        For lnCtr = Len(lstFileName) To 1 Step -1
            If Mid(lstFileName, lnCtr, 1) = "\" Then
                lstDrivePath = Left(lstFileName, lnCtr)
                Exit For
            End If
        Next

        lstExt = ""
        ' Scanning backwards finds the last dot, and the extension keeps that dot; with no dot,
        ' lnCtr2 ends at 0.
        For lnCtr2 = Len(lstFileName) To 1 Step -1
            If Mid(lstFileName, lnCtr2, 1) = "." Then
                lstExt = Mid(lstFileName, lnCtr2, Len(lstFileName))
                Exit For
            End If
        Next lnCtr2

        ' A dot after the last backslash ends the name; otherwise the name runs to the end of the
        ' string. For C:\data\lamp.ies the backslash is at 8 and the dot at 13, so the name is the
        ' 4 characters from position 9, lamp.
        If lnCtr2 > lnCtr Then
            lstFileName = Mid(lstFileName, lnCtr + 1, lnCtr2 - 1 - lnCtr)
        Else
            lstFileName = Mid(lstFileName, lnCtr + 1, Len(lstFileName))
        End If
    End Sub

End Module
