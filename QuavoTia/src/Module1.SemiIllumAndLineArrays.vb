' Computes a light value at a point from one luminaire, tests whether a photometric distribution
' is even across eight 45-degree sectors, and lays out spaced points with orientation and tilt
' along one polyline. The point calculation reads the luminaire position, its axis components, the
' photometric angle and candela tables and several scale factors from module-level globals, so
' those must be set before it is called. It also keeps the last aiming vector in globals between
' calls. The sector test works on a grid that gsbConvertPhotoFileTemp builds, and the line routine
' walks its segments in order, carrying leftover spacing from each segment into the next.
Option Strict Off
Option Explicit On

Partial Module Module1

    ''' <summary>
    ''' Returns a value for one point built from the candela toward that point, combined with the
    ''' angles between the point, the aiming direction and straight down. The candela is
    ''' interpolated from the photometric table, or taken from CandelaValue when CdValSet is True,
    ''' then scaled by the luminaire, tilt and units factors. CandelaValue is written back with the
    ''' scaled candela. The function returns 0, with CandelaValue 0, when the point coincides with
    ''' the luminaire, lies past the limit distance or falls outside the table's covered angles.
    ''' </summary>
    Public Function gfnCalcPtxPtSemiIllum(ByRef PtX As Double, ByRef PtY As Double, ByRef PtZ As Double, ByRef MtrOrient As Single, ByRef MtrTilt As Single, Optional ByRef CandelaValue As Double = 0, Optional ByRef CdValSet As Boolean = False, Optional ByRef NoRounding As Boolean = False) As Single
        Dim dbCalcAngleToLum, hd, vd, bd, cd, CandelaReturn, dbEqDist As Double
        Dim ang1r, ang2r, incoming, BackAngle As Double
        Dim dx, dy, dz, FirstVect, SecVect, ThirdVect, APVX, APVY, APVZ As Double
        Dim LOPx, LOPy, LOPz As Double 'Lumminare Origin Coordinates
        Dim cos_incoming As Double
        Dim TH, TV As Single
        Dim DH, DV As Double
        Dim i As Short
        Dim hl, vl As Short
        Dim hh, vh As Short

        ' Offset from the luminaire to the point; dbEqDist is its length and is used to normalise
        ' it below.
        dx = PtX - gdbLumX
        dy = PtY - gdbLumY
        dz = PtZ - gdbLumZ

        dbEqDist = Math.Sqrt((dx * dx) + (dy * dy) + (dz * dz))
        If dbEqDist = 0 Then
            gfnCalcPtxPtSemiIllum = 0
            CandelaValue = 0
            Exit Function
        End If

        ' The aiming vector depends only on orientation and tilt, so it is recomputed only when
        ' either differs from the cached gsnCurMtrOrient or gsnCurMtrTilt; otherwise the cached
        ' gdbCur*Vect components are reused. Orientation 0 with tilt 90 gives (1, 0, 0),
        ' orientation 90 with tilt 90 gives (0, 1, 0), and any tilt 0 gives (0, 0, -1), straight
        ' down.
        If MtrOrient <> gsnCurMtrOrient Or MtrTilt <> gsnCurMtrTilt Then
            ang1r = (450 - MtrOrient) * agiRadians
            ang2r = MtrTilt * agiRadians
            FirstVect = Math.Sin(ang1r) * Math.Sin(ang2r)
            SecVect = Math.Cos(ang1r) * Math.Sin(ang2r)
            ThirdVect = Math.Cos(agiPI - ang2r)
            gsnCurMtrOrient = MtrOrient
            gsnCurMtrTilt = MtrTilt
            gdbCurXVect = FirstVect
            gdbCurYVect = SecVect
            gdbCurZVect = ThirdVect
        Else
            FirstVect = gdbCurXVect
            SecVect = gdbCurYVect
            ThirdVect = gdbCurZVect
        End If

        ' Unit vector from the luminaire toward the point; dbEqDist is non-zero here because the
        ' zero case has already returned.
        APVX = dx / dbEqDist 'a point (PtX,PtY,PtZ) and the luminaire origin
        APVY = dy / dbEqDist
        APVZ = dz / dbEqDist

        ' Cosine between the aiming direction and the direction to the point; it feeds only the
        ' limit test below.
        dbCalcAngleToLum = FirstVect * APVX + SecVect * APVY + ThirdVect * APVZ

        ' A point one unit from the given point along the aiming vector. This point, the given
        ' point and the luminaire are all passed with Z = 0, so BackAngle depends only on plan
        ' positions and is 180 minus that angle, in radians.
        LOPx = PtX + FirstVect
        LOPy = PtY + SecVect
        LOPz = PtZ + ThirdVect

        'Use gfnAngleBetween for another way of finding the angle of incidence:
        BackAngle = (180 - gfnAngleBetween(PtX, PtY, 0, LOPx, LOPy, 0, gdbLumX, gdbLumY, 0)) * agiRadians

        ' The same formula with tilt 0 always yields (0, 0, -1), so cos_incoming equals -APVZ, the
        ' cosine between straight down and the direction to the point. The acos result times
        ' agiRadians is then used as radians in Math.Sin.
        ang1r = (450 - MtrOrient) * agiRadians
        ang2r = 0 * agiRadians
        FirstVect = Math.Sin(ang1r) * Math.Sin(ang2r)
        SecVect = Math.Cos(ang1r) * Math.Sin(ang2r)
        ThirdVect = Math.Cos(agiPI - ang2r)
        cos_incoming = (FirstVect * APVX) + (SecVect * APVY) + (ThirdVect * APVZ)
        incoming = gfnACos(cos_incoming) * agiRadians
        ' Active only when gsnLimitVal is positive: the point is dropped when its squared distance
        ' exceeds gdbLumLimitFactor times the aiming cosine over gsnLimitVal. With a positive
        ' factor, a point 90 degrees or more off the aim makes the right side zero or negative and
        ' is always dropped.
        If gsnLimitVal > 0 Then
            If (dbEqDist * dbEqDist) > ((gdbLumLimitFactor * dbCalcAngleToLum) / gsnLimitVal) Then
                CandelaValue = 0
                gfnCalcPtxPtSemiIllum = 0
                Exit Function
            End If
        End If

        ' A supplied candela skips the table lookup. The luminaire and tilt factors are reset to 1
        ' in the globals and stay so for later calls until something sets them again; the units
        ' factor is still applied.
        If CdValSet Then
            cd = CandelaValue
            gsnLuminaireFactor = 1
            gsnTiltFactor = 1
        Else
            ' Components of the offset along the luminaire's three axes, as dot products with the
            ' gdbXp*, gdbYp* and gdbZp* globals.
            hd = (dx * gdbXpXc) + (dy * gdbXpYc) + (dz * gdbXpZc)
            vd = (dx * gdbYpXc) + (dy * gdbYpYc) + (dz * gdbYpZc)
            bd = (dx * gdbZpXc) + (dy * gdbZpYc) + (dz * gdbZpZc)
            ' Directly along the third axis: TV is 0 when bd is zero or negative and 180 when bd
            ' is positive, so TV is measured from the negative third axis.
            If hd = 0 And vd = 0 Then
                If bd <= 0 Then
                    TH = 0
                    TV = 0
                ElseIf bd > 0 Then
                    TH = 0
                    TV = 180
                End If
            Else
                If hd = 0 Then
                    If vd > 0 Then
                        TH = 90
                    Else
                        TH = 270
                    End If
                Else
                    ' Atan only covers -90..90, so TH is moved into 0..360 by quadrant. For
                    ' example, hd 1 and vd -1 give -45, which becomes 315; hd -1 and vd 1 give
                    ' -45, which becomes 135.
                    TH = Math.Atan(vd / hd) * agiDegrees
                    If (hd < 0 And vd >= 0) Then
                        TH = 180 + TH
                    ElseIf (hd < 0 And vd < 0) Then
                        TH = 180 + TH
                    ElseIf (hd >= 0 And vd < 0) Then
                        TH = 360 + TH
                    End If
                End If
                If bd = 0 Then
                    TV = 90
                Else
                    ' hd 1, vd 0 and bd -1 give atan(1 / 1) = 45. With bd positive the atan is
                    ' negative and 180 is added, so bd 1 gives -45, then 135.
                    TV = Math.Atan(Math.Sqrt((hd * hd) + (vd * vd)) / -bd) * agiDegrees
                    If TV < 0 Then
                        TV = 180 + TV
                    End If
                End If
            End If
            ' Keeps TH below 360 before the symmetry folding.
            If TH >= 360 Then
                TH = TH - 360
            End If

            ' Folds TH and TV onto the part of the table that is stored, judged by the last
            ' horizontal angle and by the first and last vertical angles.
            Select Case ginPhotoType
                Case 1 'Type C
                    ' A last horizontal angle of 90 means one quadrant is stored, so directions
                    ' are mirrored into 0..90; for example, 200 becomes 20 and 300 becomes 60.
                    If gsnHorAngles(ginNumberofHorAngles) = 90 Then
                        If TH > 90 And TH <= 180 Then
                            TH = 180 - TH
                        ElseIf TH > 180 And TH < 270 Then
                            TH = TH - 180
                        ElseIf TH >= 270 And TH <= 360 Then
                            TH = 360 - TH
                        End If
                    ElseIf gsnHorAngles(ginNumberofHorAngles) = 180 Then
                        If TH > 180 And TH <= 360 Then
                            TH = 360 - TH
                        End If
                    ElseIf gsnHorAngles(ginNumberofHorAngles) = 270 Then
                        If TH >= 0 And TH < 90 Then
                            TH = 180 - TH
                        ElseIf TH > 270 And TH <= 360 Then
                            TH = 270 - (TH - 270)
                        End If
                    End If

                    ' A table whose first vertical angle is 90 has nothing below 90, and one whose
                    ' last is 90 has nothing beyond it, so those directions return zero.
                    If TV < 90 And gsnVertAngles(1) = 90 Then
                        CandelaValue = 0
                        gfnCalcPtxPtSemiIllum = 0
                        Exit Function
                    ElseIf gsnVertAngles(ginNumberofVertAngles) = 90 Then
                        If TV > 90 And TV < 270 Then
                            CandelaValue = 0
                            gfnCalcPtxPtSemiIllum = 0
                            Exit Function
                        ElseIf TV >= 270 And TV <= 360 Then
                            TV = 360 - TV
                        End If
                    ElseIf gsnVertAngles(ginNumberofVertAngles) = 180 Then
                        If TV > 180 And TV <= 360 Then
                            TV = 360 - TV
                        End If
                    End If

                Case 2 'Type A
                    ' A TV above 90 from the negative third axis lies outside a Type A table and
                    ' returns zero. The remaining pair is converted by the atan formulas below
                    ' into values between -90 and 90.
                    If TV > 90 Or TV < -90 Then
                        CandelaValue = 0
                        gfnCalcPtxPtSemiIllum = 0
                        Exit Function
                    End If
                    ' At TV 90 the general formula would need tan 90. The four axis directions are
                    ' therefore mapped directly, and other directions use a TV of plus or minus 90
                    ' before TH is converted.
                    If TV = 90 Then
                        If TH = 0 Then
                            TV = 90
                            TH = 0
                        ElseIf TH = 90 Then
                            TV = 0
                            TH = -90
                        ElseIf TH = 180 Then
                            TV = -90
                            TH = 0
                        ElseIf TH = 270 Then
                            TV = 0
                            TH = 90
                        Else
                            If TH > 90 And TH < 270 Then
                                TV = -agiPI / 2 / agiRadians
                            Else
                                TV = agiPI / 2 / agiRadians
                            End If
                            TH = Math.Atan(-Math.Tan(TH * agiRadians) * Math.Sin(TV * agiRadians)) * agiDegrees
                        End If
                    Else
                        ' The new TV is computed first and then used in the TH formula, so these
                        ' two lines must stay in this order.
                        TV = Math.Atan(Math.Cos(TH * agiRadians) * Math.Tan(TV * agiRadians)) * agiDegrees
                        TH = Math.Atan(-Math.Tan(TH * agiRadians) * Math.Sin(TV * agiRadians)) * agiDegrees
                    End If
                    ' Tables starting at 0 hold one side only, so negative angles are mirrored.
                    If TH < 0 And gsnHorAngles(1) = 0 Then
                        TH = Math.Abs(TH)
                    End If
                    If TV < 0 And gsnVertAngles(1) = 0 Then
                        TV = Math.Abs(TV)
                    End If
            End Select
            ' hl and hh hold vertical indices here, while vl and vh hold horizontal ones. For
            ' angles 0, 10, 20 and TV 15, the first angle above TV is index 3, giving hl 2 and hh
            ' 3. For TV 10.05, the lower angle is within 0.1, so both become 2. If no angle
            ' exceeds TV, both stay at the last index; if the first already does, both are 1.
            hl = ginNumberofVertAngles
            hh = ginNumberofVertAngles
            For i = 1 To ginNumberofVertAngles
                If gsnVertAngles(i) > TV Then
                    ' In Type C with a first vertical angle of 0, this branch is reached only when
                    ' TV is below 0, and the first candela entry is used without interpolation.
                    If ginPhotoType = 1 And gsnVertAngles(i) = 0 And i = 1 Then
                        cd = gdbCandela(1, 1)
                        GoTo DoneCD2
                    End If
                    If i = 1 Then
                        hl = 1
                        hh = 1
                    Else
                        hl = i - 1
                        If Math.Abs(gsnVertAngles(i - 1) - TV) > 0.1 Then
                            hh = i
                        Else
                            hh = i - 1
                        End If
                    End If
                    Exit For
                End If
            Next
            ' Same bracketing for TH over the horizontal angles, with the same 0.1 snap and end
            ' clamping.
            vl = ginNumberofHorAngles
            vh = ginNumberofHorAngles
            For i = 1 To ginNumberofHorAngles
                If gsnHorAngles(i) > TH Then
                    If i = 1 Then
                        vl = 1
                        vh = 1
                    Else
                        vl = i - 1
                        If Math.Abs(gsnHorAngles(i - 1) - TH) > 0.1 Then
                            vh = i
                        Else
                            vh = i - 1
                        End If
                    End If
                    Exit For
                End If
            Next

            ' gdbCandela is indexed horizontal first, vertical second. The first two calls take
            ' the vertical brackets in the vl and vh columns with TV. Their results, DV and DH, go
            ' to the third call with the horizontal brackets and TH, which sets cd.
            Call gsbInterpolateOverloadDS(gdbCandela(vl, hl), gsnVertAngles(hl), gdbCandela(vl, hh), gsnVertAngles(hh), DV, TV)
            Call gsbInterpolateOverloadDS(gdbCandela(vh, hl), gsnVertAngles(hl), gdbCandela(vh, hh), gsnVertAngles(hh), DH, TV)
            Call gsbInterpolateOverloadDS(DV, gsnHorAngles(vl), DH, gsnHorAngles(vh), cd, TH)
DoneCD2:
        End If

        ' Applied on both paths; after a supplied candela only gsnUnitsFactor changes the value,
        ' because the other two factors were set to 1.
        cd = cd * gsnLuminaireFactor * gsnTiltFactor
        cd = cd * gsnUnitsFactor

        CandelaValue = cd

        ' The candela times (1 + cos BackAngle), the squared downward cosine and the sine of the
        ' incoming angle, all over pi times the squared vertical offset dz.
        CandelaReturn = ((cd * (1 + Math.Cos(BackAngle)) * cos_incoming ^ 2 * Math.Sin(incoming)) / (agiPI * dz * dz))

        If NoRounding Then
            gfnCalcPtxPtSemiIllum = CandelaReturn
        Else
            gfnCalcPtxPtSemiIllum = gfnRoundSysResCalcPts(CandelaReturn)
        End If

    End Function

    ''' <summary>
    ''' Returns True only when all eight 45-degree sectors have positive sums and each lies within
    ''' 10 percent of the mean sector sum.
    ''' </summary>
    Public Function gfnTypeVS() As Boolean

        Dim Area, NewPI, AvgPI As Double
        Dim Count1, Count2 As Integer
        Dim HSums(8) As Single
        Dim VSums(,) As Double
        Dim GoodCount, HPosn As Short
        Dim HorCt, VertCt As Integer
        Dim GoodDist, CurPI, TotalGoodPI As Single
        Dim Avg, HighAvg, LowAvg As Single
        Dim HAng(), VAng() As Single

        GoodDist = 0
        ' gsbConvertPhotoFileTemp fills the counts, the HAng and VAng angle arrays and the VSums
        ' grid from the two range strings; the loops below read all of them.
        Call gsbInitPTxPt(0, 0, GoodDist)
        gfnTypeVS = False
        Call gsbConvertPhotoFileTemp("0,360,5", "0,90,10", 0, VertCt, HorCt, HAng, VAng,
         VSums)
        For Count2 = 1 To HorCt - 1
            For Count1 = 1 To VertCt - 1
                ' 6.283185308 is 2 pi, so Area is first the solid angle of the full band between
                ' HAng(Count1) and HAng(Count1 + 1). Dividing by the last VAng over the VAng step
                ' keeps one cell's share, for example 1/72 of the band when the last VAng is 360
                ' and the step is 5.
                Area = Math.Abs(6.283185308 * (Math.Cos(HAng(Count1 + 1) * agiRadians) -
                 Math.Cos(HAng(Count1) * agiRadians)))
                Area = Area / (VAng(HorCt) / (VAng(Count2 + 1) - VAng(Count2)))
                ' The cell value is the mean of its four corner values times that area.
                AvgPI = (VSums(Count2, Count1) + VSums(Count2, Count1 + 1) +
                 VSums(Count2 + 1, Count1) + VSums(Count2 + 1, Count1 + 1)) / 4
                NewPI = Area * AvgPI
                CurPI = NewPI
                ' Cells are binned by their upper VAng edge: up to 45 goes to sector 1, up to 90
                ' to sector 2, and so on. Index 0 of HSums is never used.
                Select Case VAng(Count2 + 1)
                    Case Is <= 45
                        HPosn = 1
                    Case Is <= 90
                        HPosn = 2
                    Case Is <= 135
                        HPosn = 3
                    Case Is <= 180
                        HPosn = 4
                    Case Is <= 225
                        HPosn = 5
                    Case Is <= 270
                        HPosn = 6
                    Case Is <= 315
                        HPosn = 7
                    Case Else
                        HPosn = 8
                End Select
                HSums(HPosn) = HSums(HPosn) + CurPI
                TotalGoodPI = TotalGoodPI + CurPI
            Next
        Next
        ' Avg is the mean over sectors with a positive sum; if none is positive, Avg stays 0 and
        ' the check below fails at sector 1.
        GoodCount = 0
        For Count1 = 1 To 8
            If HSums(Count1) > 0 Then GoodCount = GoodCount + 1
        Next
        If GoodCount > 0 Then Avg = TotalGoodPI / GoodCount
        ' Builds a band of plus or minus 10 percent around Avg; with Avg 100 the band is 90 to
        ' 110.
        HighAvg = Avg * 1.1 - Avg
        LowAvg = Avg - HighAvg
        HighAvg = Avg + HighAvg
        gfnTypeVS = True
        ' Any sector that is not positive, or that lies outside the band, makes the result False
        ' and ends the loop.
        For Count1 = 1 To 8
            If HSums(Count1) > 0 Then
                If HSums(Count1) < LowAvg Or HSums(Count1) > HighAvg Then gfnTypeVS = False : Exit For
            Else
                gfnTypeVS = False : Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Fills PtX..PtTilt from index 1 with points along row LineIndex of the line arrays and
    ''' returns the point count. LineX..LineZ hold each segment's start and LineX2..LineZ2 its end.
    ''' ArrayType 1 treats ArrayValue as a number of points, and other types treat it as the
    ''' spacing. ArrayType 2 also recenters the first point and writes the resulting offset back
    ''' into FirstPtOffset.
    ''' </summary>
    Public Function gfnCalcPtsOnLineArray(ByRef LineX(,) As Double, ByRef LineY(,) As Double, ByRef LineZ(,) As Double, ByRef LineX2(,) As Double, ByRef LineY2(,) As Double, ByRef LineZ2(,) As Double, ByRef LineIndex As Integer, ByRef OrientType As Short, ByRef OrientVal1 As Single, ByRef OrientVal2 As Single, ByRef OrientVal3 As Single, ByRef HtType As Short, ByRef HtValue As Single, ByRef ArrayType As Short, ByRef ArrayValue As Single, ByRef FirstPtOffset As Double, ByRef PtX() As Double, ByRef PtY() As Double, ByRef PtZ() As Double, ByRef PtOrient() As Single, ByRef PtTilt() As Single) As Integer
        Dim TotalLineLen, CurLineLen As Double
        Dim AvgSpacing As Single
        Dim AddPts, PtCt, NumSegs, i, j As Integer
        Dim IsClosed As Boolean
        Dim X1, Y1, Z1, X2, Y2, Z2, DifX, DifY, DifZ, PtMag As Double
        Dim IncX, IncY, IncZ As Double
        Dim PtHeading, SegHeading As Single
        Dim VertexX(3), VertexY(3) As Double
        Dim VertexZ(3) As Double
        Dim ptx10, ptx11, pty10, pty11, ptz10, ptz11 As New Double
        Dim sep As Single
        Dim TH, TV, HDAng As Double
        Dim CurPtX, CurPtY As Single
        Dim TL, V3Ang As Boolean
        Dim HD As Single
        Dim TheBearing As Single

        Dim seg0Az As Single
        Dim seg0Daz As Single

        Dim PtOrA, PtTiA, PtBearA, PtDistA As Single

        Dim fPtOffs As Single

        Dim x10, x11, y10, y11, z10, z11 As New Double
        Dim SpcTb As Single

        NumSegs = UBound(LineX, 2)
        ' The line counts as closed when, after rounding, the first segment's start equals the
        ' last segment's end in all three coordinates.
        If gfnRoundSysResOverloadD(LineX(LineIndex, 1)) = gfnRoundSysResOverloadD(LineX2(LineIndex, NumSegs)) And gfnRoundSysResOverloadD(LineY(LineIndex, 1)) = gfnRoundSysResOverloadD(LineY2(LineIndex, NumSegs)) And gfnRoundSysResOverloadD(LineZ(LineIndex, 1)) = gfnRoundSysResOverloadD(LineZ2(LineIndex, NumSegs)) Then
            IsClosed = True
        End If
        If ArrayType = 1 Then
            For i = 1 To NumSegs
                X1 = LineX(LineIndex, i)
                Y1 = LineY(LineIndex, i)
                Z1 = LineZ(LineIndex, i)
                X2 = LineX2(LineIndex, i)
                Y2 = LineY2(LineIndex, i)
                Z2 = LineZ2(LineIndex, i)
                TotalLineLen = TotalLineLen + Math.Sqrt(((X1 - X2) * (X1 - X2)) + ((Y1 - Y2) * (Y1 - Y2)) + ((Z1 - Z2) * (Z1 - Z2)))
            Next
            Dim newtotalline As New Double
            ' On a closed line the last point would fall on the first, so one point's share of the
            ' length is removed first. A closed length of 100 with 4 points gives 75, then 75 / 3
            ' = 25; an open length of 100 with 5 points gives 100 / 4 = 25.
            If IsClosed Then TotalLineLen = TotalLineLen - (TotalLineLen / ArrayValue)
            newtotalline = TotalLineLen - FirstPtOffset
            AvgSpacing = gfnRoundSysResOverloadD(newtotalline) / (ArrayValue - 1)
        ElseIf ArrayType = 2 Then
            X1 = LineX(LineIndex, 1)
            Y1 = LineY(LineIndex, 1)
            Z1 = LineZ(LineIndex, 1)
            X2 = LineX2(LineIndex, 1)
            Y2 = LineY2(LineIndex, 1)
            Z2 = LineZ2(LineIndex, 1)

            ' The first segment is passed as three vertices with its end repeated.
            ' gsbCalcGridCoordsCentered may move VertexX(1)..VertexZ(1), and the distance from the
            ' segment start to that vertex becomes the first offset.
            VertexX(1) = X1 : VertexY(1) = Y1 : VertexZ(1) = Z1
            VertexX(2) = X2 : VertexY(2) = Y2 : VertexZ(2) = Z2
            VertexX(3) = X2 : VertexY(3) = Y2 : VertexZ(3) = Z2

            AvgSpacing = ArrayValue
            fPtOffs = FirstPtOffset
            HD = -1 : SpcTb = 1
            TL = True : V3Ang = False

            Call gsbCalcGridCoordsCentered(VertexX, VertexY, VertexZ, AvgSpacing, SpcTb, TL, V3Ang, fPtOffs, HD)
            FirstPtOffset = Math.Sqrt(((VertexX(1) - X1) * (VertexX(1) - X1)) + ((VertexY(1) - Y1) * (VertexY(1) - Y1)) + ((VertexZ(1) - Z1) * (VertexZ(1) - Z1)))
        Else
            AvgSpacing = ArrayValue
        End If
        ' CurLineLen is the distance into the current segment at which its first point falls; it
        ' starts at the first offset and carries over between segments.
        CurLineLen = FirstPtOffset
        For i = 1 To NumSegs
            X1 = LineX(LineIndex, i)
            Y1 = LineY(LineIndex, i)
            Z1 = LineZ(LineIndex, i)

            X2 = LineX2(LineIndex, i)
            Y2 = LineY2(LineIndex, i)
            Z2 = LineZ2(LineIndex, i)

            TL = False
            Call gsbCalcOrientTilt(X1, Y1, Z1, X2, Y2, Z2, seg0Az, seg0Daz, TheBearing, sep, TL)

            ' sep serves as the segment length and seg0Az as the heading for every point on the
            ' segment.
            PtMag = sep : SegHeading = seg0Az

            If PtMag > 0 Then
                DifX = X2 - X1
                DifY = Y2 - Y1
                DifZ = Z2 - Z1
                IncX = DifX / PtMag
                IncY = DifY / PtMag
                IncZ = DifZ / PtMag
                If CurLineLen <> 0 Then
                    X1 = X1 + (IncX * CurLineLen)
                    Y1 = Y1 + (IncY * CurLineLen)
                    Z1 = Z1 + (IncZ * CurLineLen)
                End If
                PtMag = PtMag - CurLineLen
                ' A segment of 10 with CurLineLen 2 and spacing 3 leaves 8, so Int(8 / 3) + 1 = 3
                ' points fall at 2, 5 and 8. If CurLineLen exceeds the segment, the remainder is
                ' negative and Int rounds down, so no point is added: a remainder of -1 gives
                ' Int(-1 / 3) + 1 = 0.
                AddPts = Int(PtMag / AvgSpacing) + 1
                ' For a count-based array, the last segment adds or drops one point so the total
                ' approaches ArrayValue; the adjustment is by one point only.
                If ArrayType = 1 Then
                    If i = NumSegs Then
                        If PtCt + AddPts < ArrayValue Then
                            AddPts += 1
                        ElseIf PtCt + AddPts > ArrayValue Then
                            AddPts -= 1
                        End If
                    End If
                End If
                For j = 1 To AddPts
                    PtCt += 1
                    ' The output arrays grow by one element per point, so index 0 holds no point,
                    ' and new elements start at 0 until they are set.
                    ReDim Preserve PtX(PtCt) : ReDim Preserve PtY(PtCt) : ReDim Preserve PtZ(PtCt) : ReDim Preserve PtOrient(PtCt) : ReDim Preserve PtTilt(PtCt)
                    PtX(PtCt) = X1 + (IncX * AvgSpacing * (j - 1))
                    PtY(PtCt) = Y1 + (IncY * AvgSpacing * (j - 1))
                    ' HtType 0 gives every point the fixed height HtValue; other values add
                    ' HtValue to the line's own height at that point.
                    If HtType = 0 Then
                        PtZ(PtCt) = HtValue
                    Else
                        PtZ(PtCt) = HtValue + (Z1 + (IncZ * AvgSpacing * (j - 1)))
                    End If
                    ' X and Y are rounded to 7 places before the vertex matches below; Z is not
                    ' rounded.
                    PtX(PtCt) = gfnRoundOverloadD(PtX(PtCt), 7)
                    PtY(PtCt) = gfnRoundOverloadD(PtY(PtCt), 7)
                    PtHeading = SegHeading

                    ' A point on a vertex takes the bisector of the two segments meeting there.
                    ' seg0Az is recomputed for the current segment reversed, and PtOrA is the
                    ' adjacent segment's heading. Their difference is wrapped into (0, 360],
                    ' halved, and 90 is added; for example, 90 - 180 = -90 becomes 270, then 135.
                    ' These calls also overwrite TheBearing, which the tilt formulas below then
                    ' use for this point.
                    If i = 1 And IsClosed Then
                        VertexX(1) = LineX(LineIndex, NumSegs)
                        VertexY(1) = LineY(LineIndex, NumSegs)
                        VertexZ(1) = LineZ(LineIndex, NumSegs)

                        VertexX(2) = LineX2(LineIndex, NumSegs)
                        VertexY(2) = LineY2(LineIndex, NumSegs)
                        VertexZ(2) = LineZ2(LineIndex, NumSegs)

                        ' X1 and Y1 may already be shifted by the first point's offset, so the
                        ' point is compared with the line's own first vertex.
                        If gfnRoundSysResOverloadD(PtX(PtCt)) = gfnRoundSysResOverloadD(LineX(LineIndex, 1)) And gfnRoundSysResOverloadD(PtY(PtCt)) = gfnRoundSysResOverloadD(LineY(LineIndex, 1)) Then
                            TL = False
                            gsbCalcOrientTilt(X2, Y2, Z2, X1, Y1, Z1, seg0Az, seg0Daz, TheBearing, sep, TL)
                            TL = False
                            gsbCalcOrientTilt(VertexX(1), VertexY(1), VertexZ(1), VertexX(2), VertexY(2), VertexZ(2), PtOrA, PtTiA, PtBearA, PtDistA, TL)
                            Dim theADiff As New Single
                            theADiff = PtOrA - seg0Az

                            If theADiff <= 0 Then
                                theADiff += 360
                            End If
                            theADiff = theADiff / 2

                            PtHeading = seg0Az + theADiff + 90
                        End If

                    End If
                    ' On the last segment of a closed line, a point matching the segment end sits
                    ' on the first vertex, so the first segment is the adjacent one.
                    If i = NumSegs And IsClosed Then
                        x10 = LineX(LineIndex, 1)
                        y10 = LineY(LineIndex, 1)
                        z10 = LineZ(LineIndex, 1)
                        x11 = LineX2(LineIndex, 1)
                        y11 = LineY2(LineIndex, 1)
                        z11 = LineZ2(LineIndex, 1)

                        VertexX(1) = x10
                        VertexY(1) = y10
                        VertexZ(1) = z10

                        VertexX(2) = x11
                        VertexY(2) = y11
                        VertexZ(2) = z11

                        If gfnRoundSysResOverloadD(PtX(PtCt)) = gfnRoundSysResOverloadD(X2) And gfnRoundSysResOverloadD(PtY(PtCt)) = gfnRoundSysResOverloadD(Y2) Then
                            TL = False
                            gsbCalcOrientTilt(X2, Y2, Z2, X1, Y1, Z1, seg0Az, seg0Daz, TheBearing, sep, TL)
                            TL = False
                            gsbCalcOrientTilt(VertexX(1), VertexY(1), VertexZ(1), VertexX(2), VertexY(2), VertexZ(2), PtOrA, PtTiA, PtBearA, PtDistA, TL)
                            Dim theADiff As New Single
                            theADiff = PtOrA - seg0Az

                            If theADiff <= 0 Then
                                theADiff += 360
                            End If
                            theADiff = theADiff / 2
                            PtHeading = seg0Az + theADiff + 90
                        End If
                    End If
                    ' Otherwise, a point matching the next segment's start takes the bisector with
                    ' that segment.
                    If i < NumSegs Then
                        ptx10 = LineX(LineIndex, i + 1)
                        pty10 = LineY(LineIndex, i + 1)
                        ptz10 = LineZ(LineIndex, i + 1)

                        ptx11 = LineX2(LineIndex, i + 1)
                        pty11 = LineY2(LineIndex, i + 1)
                        ptz11 = LineZ2(LineIndex, i + 1)

                        If gfnRoundSysResOverloadD(PtX(PtCt)) = gfnRoundSysResOverloadD(ptx10) And gfnRoundSysResOverloadD(PtY(PtCt)) = gfnRoundSysResOverloadD(pty10) Then
                            TL = False
                            gsbCalcOrientTilt(X2, Y2, Z2, X1, Y1, Z1, seg0Az, seg0Daz, TheBearing, sep, TL)
                            TL = False
                            gsbCalcOrientTilt(ptx10, pty10, ptz10, ptx11, pty11, ptz11, PtOrA, PtTiA, PtBearA, PtDistA, TL)
                            Dim theADiff As New Single
                            theADiff = PtOrA - seg0Az
                            If theADiff <= 0 Then
                                theADiff += 360
                            End If
                            theADiff = theADiff / 2
                            PtHeading = seg0Az + theADiff + 90
                        End If
                    End If

                    ' OrientType 0 copies fixed values. Types 1 to 4 derive orientation from the
                    ' heading: 1 uses it as is, 4 reverses it, 2 subtracts 90 and 3 adds 90. A
                    ' non-zero tilt for 1 and 4, or a positive tilt for 2 and 3, turns the
                    ' orientation by a further 180. Other OrientType values leave both outputs at
                    ' 0.
                    Select Case OrientType
                        Case 0
                            PtOrient(PtCt) = OrientVal1
                            PtTilt(PtCt) = OrientVal2
                        Case 1
                            PtOrient(PtCt) = PtHeading
                            PtTilt(PtCt) = OrientVal2
                            If OrientVal2 <> 0 Then
                                PtOrient(PtCt) = PtOrient(PtCt) - 180
                                If PtOrient(PtCt) < 0 Then PtOrient(PtCt) = PtOrient(PtCt) + 360
                            End If
                            ' A negative tilt is made positive and then reduced by the bearing
                            ' less 90; OrientType 4 adds that amount instead.
                            If OrientVal2 < 0 Then
                                PtTilt(PtCt) = Math.Abs(OrientVal2) - (TheBearing - 90)
                            Else
                                PtTilt(PtCt) = OrientVal2
                            End If
                        Case 4
                            PtOrient(PtCt) = PtHeading - 180
                            If PtOrient(PtCt) < 0 Then PtOrient(PtCt) = PtOrient(PtCt) + 360
                            PtTilt(PtCt) = OrientVal2
                            If OrientVal2 <> 0 Then
                                PtOrient(PtCt) = PtOrient(PtCt) - 180
                                If PtOrient(PtCt) < 0 Then PtOrient(PtCt) = PtOrient(PtCt) + 360
                            End If
                            If OrientVal2 < 0 Then
                                PtTilt(PtCt) = Math.Abs(OrientVal2) + (TheBearing - 90)
                            Else
                                PtTilt(PtCt) = OrientVal2
                            End If
                        Case 2
                            PtOrient(PtCt) = PtHeading - 90
                            If PtOrient(PtCt) < 0 Then PtOrient(PtCt) = PtOrient(PtCt) + 360
                            PtTilt(PtCt) = OrientVal2
                            If OrientVal2 > 0 Then
                                PtOrient(PtCt) = PtOrient(PtCt) - 180
                                If PtOrient(PtCt) < 0 Then PtOrient(PtCt) = PtOrient(PtCt) + 360
                            End If
                        Case 3
                            PtOrient(PtCt) = PtHeading + 90
                            If PtOrient(PtCt) >= 360 Then PtOrient(PtCt) = PtOrient(PtCt) - 360
                            PtTilt(PtCt) = OrientVal2
                            If OrientVal2 > 0 Then
                                PtOrient(PtCt) = PtOrient(PtCt) - 180
                                If PtOrient(PtCt) < 0 Then PtOrient(PtCt) = PtOrient(PtCt) + 360
                            End If
                        Case 5
                            TH = OrientVal1
                            TV = OrientVal2
                            HDAng = OrientVal3
                            ' gsbTVangles receives OrientVal1..OrientVal3 and the point's
                            ' coordinates, and its two outputs become the orientation and tilt.
                            Call gsbTVangles(TH, TV, HDAng, PtX(PtCt), PtY(PtCt), PtZ(PtCt), CurPtX, CurPtY)
                            PtOrient(PtCt) = CurPtX
                            PtTilt(PtCt) = CurPtY
                    End Select

                Next

                ' Distance into the next segment where its first point goes. In the earlier case,
                ' 3 - (8 - 6) = 1, and the -1 remainder also gives 3 - (-1 + 3) = 1.
                CurLineLen = AvgSpacing - (PtMag - ((AddPts - 1) * AvgSpacing))
            Else
                ' A segment whose length is not positive adds no points and passes the carry on
                ' unchanged.
                CurLineLen = CurLineLen + PtMag
            End If
        Next
        ' On a closed line, a last point exactly equal to the first in X, Y and Z is dropped and
        ' the arrays shrink to match, so the first vertex is not listed twice.
        If IsClosed And PtCt > 0 Then
            If (PtX(1) = PtX(PtCt)) And (PtY(1) = PtY(PtCt)) And (PtZ(1) = PtZ(PtCt)) Then
                PtCt -= 1
                ReDim Preserve PtX(PtCt) : ReDim Preserve PtY(PtCt) : ReDim Preserve PtZ(PtCt) : ReDim Preserve PtOrient(PtCt) : ReDim Preserve PtTilt(PtCt)
            End If
        End If
        gfnCalcPtsOnLineArray = PtCt
    End Function

End Module
