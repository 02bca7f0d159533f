' Geometry and photometry helpers for the utilities class, many of them forwarding straight to
' global gsb/gfn routines with the same arguments. The methods that compute here work from ByRef
' inputs and write results back through ByRef outputs: a transmission figure from RGB channels,
' polygon area and perimeter, grid corner positions measured against a baseline orientation in
' degrees, 3D distance, and a small luminance table built from luminaire dimensions and candela
' values. They share the globals agiRadians and agiPI and the global photometric arrays.
' PhotometricDataRetrieve and LuminaireLuminanceData read those arrays, so the arrays must be
' filled first. Some geometry routines also move the caller's baseline points.
Option Strict Off
Option Explicit On
Imports System.Math
Imports VB = Microsoft.VisualBasic
Partial Public Class utilities
	
	'*********************************************************
	' ReportDataIndoor
	' This routine creates the Report information when
	' using the indoor C light loss and shape
	'*********************************************************
	
    Public Sub ReportDataIndoor(ByRef CIEType As String)
        ' Passes the CIE type straight to gsbReportDataIndoor; all report work happens there.
        gsbReportDataIndoor(CIEType)
    End Sub
	
	'*********************************************************
	' ReportDataRoad
	' This routine writes the Report information for the
	' Roadway flag (Special No 5)
	'*********************************************************
	
    Public Sub ReportDataRoad(ByRef IESClass As String, ByRef LongClass As String, ByRef Cutoff As String, Optional ByRef MaxCD As Double = 0, Optional ByRef MaxCD80 As Double = 0, Optional ByRef MaxCD90 As Double = 0)
        ' All six arguments go through ByRef, so anything gsbReportDataRoad writes back reaches
        ' the caller, including the optional maximum candela slots that default to 0.
        gsbReportDataRoad(IESClass, LongClass, Cutoff, MaxCD, MaxCD80, MaxCD90)
    End Sub
	
	'*********************************************************
	' ReportDataFlood
	' This routine writes the data required for the
	' Horizontal or Vertical aimed floodlight report
	'*********************************************************
	
    Public Sub ReportDataFlood(ByRef NemaTypeH As String, ByRef NemaTypeV As String, Optional ByRef HorBeamAngle As Single = 0, Optional ByRef VertBeamAngle As Single = 0, Optional ByRef HorFieldAngle As Single = 0, Optional ByRef VertFieldAngle As Single = 0)
        ' Forwards both type strings and the four optional beam and field angles unchanged to
        ' gsbReportDataFlood.
        gsbReportDataFlood(NemaTypeH, NemaTypeV, HorBeamAngle, VertBeamAngle, HorFieldAngle, VertFieldAngle)
    End Sub
	
	
	'*********************************************************
	' MaxTrans
	'*********************************************************
	
	Public Function MaxTrans(ByRef Red As Single, ByRef Green As Single, ByRef Blue As Single) As Single
		
		' Reduces an RGB triple to one figure. The channels are scaled so the largest becomes 255,
		' weighted 0.2125, 0.7154 and 0.0721, multiplied by the opacity 1 minus the largest
		' channel, and truncated to two decimals.
		Dim lin1, lin2, lin3 As Integer
		Dim lsnMaxValue, lsnFresnel, lsnOpa As Single
		
		If Red > Green Then
			lsnMaxValue = Red
		Else
			lsnMaxValue = Green
		End If
		
		If lsnMaxValue < Blue Then
			lsnMaxValue = Blue
		End If
		
		' Opacity is one minus the strongest channel, so the channels are expected in 0..1; a
		' channel of exactly 1 makes the result 0.
		lsnOpa = 1 - lsnMaxValue
		
		' A maximum of zero or below would divide by zero in the scaling, so that case returns 0
		' directly.
		If lsnMaxValue > 0 Then
			
			' Assigning to Integer rounds each scaled channel. Example: Red 0.5, Green 0.25 and
			' Blue 0 give a maximum of 0.5, opacity 0.5, and channels 255, 128 and 0 (127.5 rounds
			' to the even 128).
			lin1 = Red * 255 / lsnMaxValue
			lin2 = Green * 255 / lsnMaxValue
			lin3 = Blue * 255 / lsnMaxValue
			
			' Continuing the example: 0.2125·255·0.5 + 0.7154·128·0.5 ≈ 27.09 + 45.79 = 72.88.
			lsnFresnel = 0.2125 * lin1 * lsnOpa + 0.7154 * lin2 * lsnOpa + 0.0721 * lin3 * lsnOpa
			
			' Int rounds down, so 72.88/255 ≈ 0.2858 becomes 0.28, not 0.29.
			MaxTrans = Int(lsnFresnel / 255 * 100) / 100
			
		Else
			MaxTrans = 0
			
		End If
		
	End Function
	
	'*********************************************************
	' RGBValues
	'*********************************************************
	
    Public Sub RGBValues(ByRef CurColor As Integer, ByRef Red As Integer, ByRef Green As Integer, ByRef Blue As Integer)
        ' Forwards the colour value and the three channel outputs to gsbRGBValues.
        gsbRGBValues(CurColor, Red, Green, Blue)
    End Sub
	
	
	'*********************************************************
	' CalcArea
	'*********************************************************
	
    Public Sub CalcArea(ByRef ldbX() As Double, ByRef ldbY() As Double, ByRef lsnArea As Single, ByRef lsnPerimeter As Single)

        ' Treats ldbX and ldbY as a closed polygon using indices 1 to UBound, so index 0 is
        ' skipped and the last vertex joins back to the first. The perimeter sums every edge, and
        ' the area comes from the shoelace formula over the edge endpoints gathered so far.
        Dim intCount, intCount2, ix, TotalPts As Short
        Dim ldbXBefore, ldbYBefore, ldbXAfter, ldbYAfter, ldbDeltaX, ldbDeltaY As Double
        Dim ldbX2(), ldbY2() As Double
        Dim ldbSum1, ldbSum2 As Double

        ' Only the perimeter is reset here. lsnArea is written only when some edge has nonzero
        ' length, so if all points coincide the caller's value comes back unchanged.
        lsnPerimeter = 0
        TotalPts = UBound(ldbX)
        For intCount = 1 To TotalPts
            ldbXBefore = ldbX(intCount)
            ldbYBefore = ldbY(intCount)
            ' The last vertex pairs with vertex 1 to close the polygon.
            If intCount + 1 > TotalPts Then
                ldbXAfter = ldbX(1)
                ldbYAfter = ldbY(1)
            Else
                ldbXAfter = ldbX(intCount + 1)
                ldbYAfter = ldbY(intCount + 1)
            End If

            ldbDeltaX = (ldbXBefore - ldbXAfter) * (ldbXBefore - ldbXAfter)
            ldbDeltaY = (ldbYBefore - ldbYAfter) * (ldbYBefore - ldbYAfter)

            ' Edge length is the plain Euclidean distance between the two endpoints.
            lsnPerimeter = lsnPerimeter + Sqrt(ldbDeltaX + ldbDeltaY)

            ' Zero-length edges (repeated vertices) add nothing to the perimeter and are kept out
            ' of the area list.
            If ldbDeltaX + ldbDeltaY > 0 Then

                ' ix starts at 0, so the endpoint pairs fill ldbX2 and ldbY2 from index 1. The
                ' list reads P1,P2,P2,P3,…,Pn,P1, and each repeated neighbour adds the same term
                ' to both sums, leaving the shoelace value of P1..Pn.
                ix = ix + 2
                ReDim Preserve ldbX2(ix)
                ReDim Preserve ldbY2(ix)

                ldbX2(ix - 1) = ldbXBefore
                ldbX2(ix) = ldbXAfter
                ldbY2(ix - 1) = ldbYBefore
                ldbY2(ix) = ldbYAfter

                ' The area is recomputed from scratch after every edge, so only the value after
                ' the final edge counts, and that value covers the closed polygon. Example: the
                ' square (0,0),(2,0),(2,2),(0,2) gives perimeter 8 and, after the fourth edge,
                ' area 4.
                ldbSum1 = 0

                For intCount2 = 1 To ix
                    If intCount2 + 1 > ix Then
                        ' The last gathered point wraps to the first, as in the perimeter loop.
                        ldbSum1 = ldbSum1 + ldbX2(intCount2) * ldbY2(1)
                    Else
                        ldbSum1 = ldbSum1 + ldbX2(intCount2) * ldbY2(intCount2 + 1)
                    End If
                Next

                ldbSum2 = 0

                For intCount2 = 1 To ix
                    If intCount2 + 1 > ix Then
                        ldbSum2 = ldbSum2 + ldbY2(intCount2) * ldbX2(1)
                    Else
                        ldbSum2 = ldbSum2 + ldbY2(intCount2) * ldbX2(intCount2 + 1)
                    End If
                Next

                ' Abs makes the area the same for clockwise and counter-clockwise vertex order.
                lsnArea = Abs((ldbSum1 - ldbSum2) / 2)

            End If

        Next

    End Sub
	
	'*********************************************************
	' PGramCoords
	'*********************************************************
	
    Public Sub PGramCoords(ByRef X1 As Double, ByRef Y1 As Double, ByRef Z1 As Double, ByRef X2 As Double, ByRef Y2 As Double, ByRef z2 As Double, ByRef x3 As Double, ByRef Y3 As Double, ByRef z3 As Double, ByRef actX4 As Double, ByRef actY4 As Double, ByRef actZ4 As Double, ByRef BaselineOrient As Single, Optional ByRef Direction As Short = 0)

        ' Places the fourth corner of a parallelogram grid. actX4 and actY4 come in as a rough
        ' position and leave moved from point 3 in the baseline direction, keeping only their
        ' distance from x3 or Y3. actZ4 takes point 3's elevation. Direction comes back as 1 or 0,
        ' depending on where point 3 sits relative to point 2 for that orientation.
        Dim Diff, DiffPerp, x4, y4 As Double
        Dim Y3Orient, X3Orient, Z3Orient, DistFromCpt3 As Single

        ' Direction starts at 1. An orientation outside 0..360 matches no case, so Direction stays
        ' 1 and actX4, actY4 and actZ4 keep their passed values.
        Direction = 1

        ' The exact 0, 180, 90 and 270 cases come before the ranges because Select Case takes the
        ' first match; otherwise 0 would fall into 0 To 45. Shared range bounds go to the earlier
        ' range, so 45 uses 0 To 45 and 135 uses 90 To 135.
        Select Case BaselineOrient

            Case 0

                ' For orientation 0 the corner is set back along X by its distance from x3, at
                ' point 3's Y and Z.
                Diff = Abs(actX4 - x3)
                actX4 = x3 - Diff
                actY4 = Y3
                actZ4 = z3
                ' A Y tie between points 3 and 2 is settled by comparing Z.
                If Y3 < Y2 Then
                    Direction = 0
                ElseIf Y3 = Y2 And z3 < z2 Then
                    Direction = 0
                End If

            Case 180

                Diff = Abs(actX4 - x3)
                actX4 = x3 + Diff
                actY4 = Y3
                actZ4 = z3
                If Y3 > Y2 Then
                    Direction = 0
                ElseIf Y3 = Y2 And z3 > z2 Then
                    Direction = 0
                End If

            Case 90

                ' Vertical baselines move the corner along Y instead of X.
                DiffPerp = Abs(actY4 - Y3)
                actX4 = x3
                actY4 = Y3 - DiffPerp
                actZ4 = z3
                If x3 > X2 Then
                    Direction = 0
                ElseIf x3 = X2 And z3 > z2 Then
                    Direction = 0
                End If

            Case 270

                DiffPerp = Abs(actY4 - Y3)
                actX4 = x3
                actY4 = Y3 + DiffPerp
                actZ4 = z3
                If x3 < X2 Then
                    Direction = 0
                ElseIf x3 = X2 And z3 < z2 Then
                    Direction = 0
                End If

            ' Each slanted range keeps one offset component and derives the other with a tangent.
            ' That tangent is either a multiplier of an angle between 0 and 45 or a divisor of an
            ' angle between 45 and 90, so the factor stays at 1 or below. Example: orientation 30,
            ' x3 10, Y3 5, actX4 4 give Diff 6, actX4 4, actY4 5 − tan30°·6 ≈ 1.54.
            Case 0 To 45

                Diff = Abs(actX4 - x3)
                actX4 = x3 - Diff
                actY4 = Y3 - Tan(BaselineOrient * agiRadians) * Diff
                actZ4 = z3
                'Call the tilt routine to get the double checked X2 tilt and orientation values
                If z3 = z2 Then
                    ' When points 2 and 3 share an elevation, Direction is 1 only if the Y3Orient
                    ' that gsbCalcOrientTilt returns for them lies within the half-turn from
                    ' BaselineOrient to BaselineOrient+180. Otherwise point 3 above point 2 gives
                    ' 1 and below gives 0.
                    Call gsbCalcOrientTilt(X2, Y2, z2, x3, Y3, z3, Y3Orient, X3Orient, Z3Orient, DistFromCpt3, False)
                    If Y3Orient >= BaselineOrient And Y3Orient <= BaselineOrient + 180 Then
                        Direction = 1
                    Else
                        Direction = 0
                    End If
                ElseIf z3 > z2 Then
                    Direction = 1
                Else
                    Direction = 0
                End If


            Case 45 To 90

                DiffPerp = Abs(actY4 - Y3)
                ' Between 45 and 90 the Y offset is kept and the X shift is that offset divided by
                ' tan(BaselineOrient).
                actX4 = x3 - DiffPerp / Tan(BaselineOrient * agiRadians)
                actY4 = Y3 - DiffPerp
                actZ4 = z3
                'Call the tilt routine to get the double checked X2 tilt and orientation values
                If z3 = z2 Then
                    Call gsbCalcOrientTilt(X2, Y2, z2, x3, Y3, z3, Y3Orient, X3Orient, Z3Orient, DistFromCpt3, False)
                    If Y3Orient >= BaselineOrient And Y3Orient <= BaselineOrient + 180 Then
                        Direction = 1
                    Else
                        Direction = 0
                    End If
                ElseIf z3 > z2 Then
                    Direction = 1
                Else
                    Direction = 0
                End If

            Case 90 To 135

                DiffPerp = Abs(actY4 - Y3)
                ' Past 90 the angle is measured from 90, so the X shift changes sign relative to
                ' the 45–90 range.
                actX4 = x3 + DiffPerp * Tan((BaselineOrient - 90) * agiRadians)
                actY4 = Y3 - DiffPerp
                actZ4 = z3
                'Call the tilt routine to get the double checked X2 tilt and orientation values
                If z3 = z2 Then
                    Call gsbCalcOrientTilt(X2, Y2, z2, x3, Y3, z3, Y3Orient, X3Orient, Z3Orient, DistFromCpt3, False)
                    If Y3Orient >= BaselineOrient And Y3Orient <= BaselineOrient + 180 Then
                        Direction = 1
                    Else
                        Direction = 0
                    End If
                ElseIf z3 > z2 Then
                    Direction = 1
                Else
                    Direction = 0
                End If

            Case 135 To 180

                Diff = Abs(actX4 - x3)
                actX4 = x3 + Diff
                actY4 = Y3 - Diff / Tan((BaselineOrient - 90) * agiRadians)
                actZ4 = z3
                'Call the tilt routine to get the double checked X2 tilt and orientation values
                If z3 = z2 Then
                    Call gsbCalcOrientTilt(X2, Y2, z2, x3, Y3, z3, Y3Orient, X3Orient, Z3Orient, DistFromCpt3, False)
                    If Y3Orient >= BaselineOrient And Y3Orient <= BaselineOrient + 180 Then
                        Direction = 1
                    Else
                        Direction = 0
                    End If
                ElseIf z3 > z2 Then
                    Direction = 1
                Else
                    Direction = 0
                End If

            Case 180 To 225

                Diff = Abs(actX4 - x3)
                actX4 = x3 + Diff
                ' Past 180 the angle is measured from 180, and the corner moves toward +X and +Y.
                actY4 = Y3 + Diff * Tan((BaselineOrient - 180) * agiRadians)
                actZ4 = z3
                'Call the tilt routine to get the double checked X2 tilt and orientation values
                If z3 = z2 Then
                    Call gsbCalcOrientTilt(X2, Y2, z2, x3, Y3, z3, Y3Orient, X3Orient, Z3Orient, DistFromCpt3, False)
                    ' From 180 up, the half-turn wraps past 360, so orientations at or below
                    ' BaselineOrient−180 also count. And binds tighter than Or, so this reads as
                    ' (in range) Or (wrapped).
                    If Y3Orient >= BaselineOrient And Y3Orient <= BaselineOrient + 180 Or Y3Orient <= BaselineOrient - 180 Then
                        Direction = 1
                    Else
                        Direction = 0
                    End If
                ElseIf z3 > z2 Then
                    Direction = 1
                Else
                    Direction = 0
                End If


            Case 225 To 270

                DiffPerp = Abs(actY4 - Y3)
                actX4 = x3 + DiffPerp / Tan((BaselineOrient - 180) * agiRadians)
                actY4 = Y3 + DiffPerp
                actZ4 = z3
                'Call the tilt routine to get the double checked X2 tilt and orientation values
                If z3 = z2 Then
                    Call gsbCalcOrientTilt(X2, Y2, z2, x3, Y3, z3, Y3Orient, X3Orient, Z3Orient, DistFromCpt3, False)
                    If Y3Orient >= BaselineOrient And Y3Orient <= BaselineOrient + 180 Or Y3Orient <= BaselineOrient - 180 Then
                        Direction = 1
                    Else
                        Direction = 0
                    End If
                ElseIf z3 > z2 Then
                    Direction = 1
                Else
                    Direction = 0
                End If

            Case 270 To 315

                DiffPerp = Abs(actY4 - Y3)
                ' Past 270 the angle is measured from 270, and the corner moves toward −X and +Y.
                actX4 = x3 - DiffPerp * Tan((BaselineOrient - 270) * agiRadians)
                actY4 = Y3 + DiffPerp
                actZ4 = z3
                'Call the tilt routine to get the double checked X2 tilt and orientation values
                If z3 = z2 Then
                    Call gsbCalcOrientTilt(X2, Y2, z2, x3, Y3, z3, Y3Orient, X3Orient, Z3Orient, DistFromCpt3, False)
                    If Y3Orient >= BaselineOrient And Y3Orient <= BaselineOrient + 180 Or Y3Orient <= BaselineOrient - 180 Then
                        Direction = 1
                    Else
                        Direction = 0
                    End If
                ElseIf z3 > z2 Then
                    Direction = 1
                Else
                    Direction = 0
                End If

            Case 315 To 360

                Diff = Abs(actX4 - x3)
                actX4 = x3 - Diff
                actY4 = Y3 + Diff / Tan((BaselineOrient - 270) * agiRadians)
                actZ4 = z3
                'Call the tilt routine to get the double checked X2 tilt and orientation values
                If z3 = z2 Then
                    Call gsbCalcOrientTilt(X2, Y2, z2, x3, Y3, z3, Y3Orient, X3Orient, Z3Orient, DistFromCpt3, False)
                    If Y3Orient >= BaselineOrient And Y3Orient <= BaselineOrient + 180 Or Y3Orient <= BaselineOrient - 180 Then
                        Direction = 1
                    Else
                        Direction = 0
                    End If
                ElseIf z3 > z2 Then
                    Direction = 1
                Else
                    Direction = 0
                End If

        End Select


    End Sub
	
	'*********************************************************
	' CalcGridCoordsCentered
	' Description:  This routine calculates the Grid X and
	'               Y values as well as the Grid Z elevations
	'               for Center Grid
	'*********************************************************
	
    Public Sub CalcGridCoordsCentered(ByRef GridX() As Double, ByRef GridY() As Double, ByRef GridZ() As Double, ByRef PtSpcLr As Single, ByRef PtSpcTb As Single, ByRef CenterX As Boolean, ByRef CenterY As Boolean, ByRef OffsetLr As Single, ByRef OffsetTb As Single)
		
        ' Forwards the grid arrays, spacings, centring flags and offsets unchanged to
        ' gsbCalcGridCoordsCentered, which fills GridX, GridY and GridZ.
        gsbCalcGridCoordsCentered(GridX, GridY, GridZ, PtSpcLr, PtSpcTb, CenterX, CenterY, OffsetLr, OffsetTb)
		
	End Sub
	
	'*********************************************************
	' SkewedGridCoordinates
	'*********************************************************
	
    Public Sub SkewedGridCoordinates(ByRef X1 As Double, ByRef Y1 As Double, ByRef Z1 As Double, ByRef X2 As Double, ByRef Y2 As Double, ByRef z2 As Double, ByRef x3 As Double, ByRef Y3 As Double, ByRef z3 As Double, ByRef x4 As Double, ByRef y4 As Double, ByRef z4 As Double, ByRef actX3 As Double, ByRef actY3 As Double, ByRef actZ3 As Double, ByRef actX4 As Double, ByRef actY4 As Double, ByRef actZ4 As Double, ByRef BaselineOrient As Single)


        ' Turns a grid given by baseline points 1 and 2 and far points 3 and 4 into corners
        ' actX3..actZ4 aligned with the baseline. X1, Y1, X2 and Y2 are ByRef and may be moved
        ' outward, so the caller's baseline changes too.
        Dim DistYFromBase, DX3, DYLZ32 As Double
        Dim LY32Orient, DistFromXL32, LX41Orient As Single
        Dim Orient41, Tilt32, Orient32, DX, DY As Single
        Dim LZ32, LZTilt32, DiffBase327, DiffBase4147, DistPerp As Single
        Dim Is3point, EndGrid, GridperpStart As Boolean

        '***** Check if a three point skewed grid *****
        If x3 = x4 And Y3 = y4 And z3 = z4 Then
            ' When points 3 and 4 coincide the grid has three points. In that case point 1 is not
            ' extended once point 2 has been.
            Is3point = True
        End If


        ' The exact axis orientations are tested first because Select Case takes the first match.
        ' Any value outside 0..360 leaves every output as passed.
        Select Case BaselineOrient

            Case 0

                ' For orientation 0 the baseline is widened to reach x3, and both far corners sit
                ' at the baseline ends shifted by point 3's Y offset, at point 3's elevation.
                ' Example: X1 0, X2 10, x3 12 and Y3−Y2 5 give X2 12, act3 (12, Y2+5) and act4 (0,
                ' Y2+5).
                DistYFromBase = Y3 - Y2
                If x3 > X2 Then
                    X2 = x3
                ElseIf x3 < X1 Then
                    X1 = x3
                End If
                actX3 = X2
                actY3 = Y2 + DistYFromBase
                actZ3 = z3
                actX4 = X1
                actY4 = Y2 + DistYFromBase
                actZ4 = z3

            Case 180

                ' At 180 the baseline runs toward −X, so both widening tests are reversed.
                DistYFromBase = Y3 - Y2
                If x3 < X2 Then
                    X2 = x3
                ElseIf x3 > X1 Then
                    X1 = x3
                End If
                actX3 = X2
                actY3 = Y2 + DistYFromBase
                actZ3 = z3
                actX4 = X1
                actY4 = Y2 + DistYFromBase
                actZ4 = z3

            Case 90

                ' Vertical baselines widen along Y and shift the far corners by point 3's X
                ' distance from point 2.
                DX3 = x3 - X2
                If Y3 > Y2 Then
                    Y2 = Y3
                ElseIf Y3 < Y1 Then
                    Y1 = Y3
                End If
                actX3 = X2 + DX3
                actY3 = Y2
                actZ3 = z3
                actX4 = X2 + DX3
                actY4 = Y1
                actZ4 = z3

            Case 270

                DX3 = x3 - X2
                If Y3 < Y2 Then
                    Y2 = Y3
                ElseIf Y3 > Y1 Then
                    Y1 = Y3
                End If
                actX3 = X2 + DX3
                actY3 = Y2
                actZ3 = z3
                actX4 = X2 + DX3
                actY4 = Y1
                actZ4 = z3

            ' Oblique orientations between 0 and 90 or between 270 and 360 share the since090
            ' code; the 270 To 360 case reaches it without the jump.
            Case 0 To 90

                GoTo since090

            Case 270 To 360

                GoTo since090

                since090: 

                ' Orient32 and DistFromXL32 come from points 2 to 3, and Orient41 and LX41Orient
                ' from points 1 to 4. LX41Orient sits in the distance position and is used as a
                ' length below, while Tilt32 and LZTilt32 are only scratch.
                Call CalcOrientTilt(X2, Y2, z2, x3, Y3, z3, Orient32, Tilt32, LZTilt32, DistFromXL32, True)

                Call CalcOrientTilt(X1, Y1, Z1, x4, y4, z4, Orient41, Tilt32, LZTilt32, LX41Orient, True)

                'Offset the corners for the slob getting measured from X2 not X1
                'Determine if the actual Grid is on the 1st, 2nd, 3rd, or 4th Quadrant
                DiffBase327 = Abs(BaselineOrient - Orient32)
                DiffBase4147 = Abs(BaselineOrient - Orient41)
                ' Point 3 within 90 degrees of the baseline direction (a difference under 90 or
                ' over 270) lies beyond point 2, so point 2 is pushed forward along the baseline.
                If DiffBase327 < 90 Or DiffBase327 > 270 Then
                    EndGrid = True
                    If DiffBase327 > 90 Then
                        DiffBase327 = 360 - DiffBase327
                    End If
                    ' sin(90 − a) equals cos a, so DistPerp is the projection of the 2-to-3
                    ' distance onto the baseline. Example: a distance of 10 at 60 degrees off the
                    ' baseline moves point 2 by 5 along it.
                    DistPerp = DistFromXL32 * Sin((90 - DiffBase327) * agiRadians)
                    ' The baseline angle splits that step into X and Y parts.
                    DX = DistPerp * Cos(BaselineOrient * agiRadians)
                    DY = DistPerp * Sin(BaselineOrient * agiRadians)
                    X2 = X2 + DX
                    Y2 = Y2 + DY
                    actX3 = x3
                    actY3 = Y3
                    actZ3 = z3
                End If
                ' Point 4 behind point 1 (a difference between 90 and 270) moves point 1 backward,
                ' unless point 2 was already moved on a three-point grid.
                If (EndGrid = False Or (EndGrid = True And Is3point = False)) AndAlso (DiffBase4147 > 90 And DiffBase4147 < 270) Then
                    GridperpStart = True
                    If DiffBase4147 > 90 Then
                        DiffBase4147 = 360 - DiffBase4147
                    End If
                    ' After the 360 − a step the cosine is still negative for these angles, so
                    ' DistPerp is negative and point 1 moves against the baseline direction.
                    DistPerp = LX41Orient * Sin((90 - DiffBase4147) * agiRadians)
                    DX = DistPerp * Cos(BaselineOrient * agiRadians)
                    DY = DistPerp * Sin(BaselineOrient * agiRadians)
                    X1 = X1 + DX
                    Y1 = Y1 + DY

                    ' Point 3 is measured from the updated point 1 at elevation Z1, so LZ32 is a
                    ' horizontal distance. Its component across the baseline becomes DYLZ32.
                    Call CalcOrientTilt(X1, Y1, Z1, x3, Y3, Z1, LY32Orient, Tilt32, LZTilt32, LZ32, False)

                    DYLZ32 = LZ32 * Sin((LY32Orient - BaselineOrient) * agiRadians)
                    ' Both far corners are the baseline ends shifted by DYLZ32 along the normal
                    ' (−sin, cos), which makes the grid a rectangle on the moved baseline at point
                    ' 3's elevation. Example: orientation 0 and DYLZ32 5 give act3 = (X2, Y2+5).
                    actX3 = X2 - Sin(BaselineOrient * agiRadians) * DYLZ32
                    actY3 = Y2 + Cos(BaselineOrient * agiRadians) * DYLZ32
                    actZ3 = z3

                    actX4 = X1 - Sin(BaselineOrient * agiRadians) * DYLZ32
                    actY4 = Y1 + Cos(BaselineOrient * agiRadians) * DYLZ32
                    actZ4 = z3

                End If
                ' When point 1 was not moved, the same offset is taken from point 1 as it stands,
                ' and the far corners are set the same way.
                If GridperpStart = False Then
                    'Call the tilt routine to get the double checked X2 tilt and orientation values
                    Call CalcOrientTilt(X1, Y1, Z1, x3, Y3, Z1, LY32Orient, Tilt32, LZTilt32, LZ32, False)
                    DYLZ32 = LZ32 * Sin((LY32Orient - BaselineOrient) * agiRadians)
                    actX3 = X2 - Sin(BaselineOrient * agiRadians) * DYLZ32
                    actY3 = Y2 + Cos(BaselineOrient * agiRadians) * DYLZ32
                    actZ3 = z3

                    actX4 = X1 - Sin(BaselineOrient * agiRadians) * DYLZ32
                    actY4 = Y1 + Cos(BaselineOrient * agiRadians) * DYLZ32
                    actZ4 = z3
                End If

            ' Orientations between 90 and 270 share the since180 code below.
            Case 90 To 180

                GoTo since180

            Case 180 To 270

                GoTo since180


                since180: 
                Call CalcOrientTilt(X2, Y2, z2, x3, Y3, z3, Orient32, Tilt32, LZTilt32, DistFromXL32, True)

                Call CalcOrientTilt(X1, Y1, Z1, x4, y4, z4, Orient41, Tilt32, LZTilt32, LX41Orient, True)

                'Offset the corners for the slob getting measured from X2 not X1
                'Determine if the actual Grid is on the 1st, 2nd, 3rd, or 4th Quadrant
                DiffBase327 = Abs(BaselineOrient - Orient32)
                DiffBase4147 = Abs(BaselineOrient - Orient41)
                ' In this half, only a difference under 90 moves point 2, and any difference above
                ' 90 moves point 1.
                If DiffBase327 < 90 Then
                    EndGrid = True
                    If DiffBase327 > 90 Then
                        DiffBase327 = 360 - DiffBase327
                    End If
                    DistPerp = DistFromXL32 * Sin((90 - DiffBase327) * agiRadians)
                    DX = DistPerp * Cos(BaselineOrient * agiRadians)
                    DY = DistPerp * Sin(BaselineOrient * agiRadians)
                    X2 = X2 + DX
                    Y2 = Y2 + DY
                    actX3 = x3
                    actY3 = Y3
                    actZ3 = z3
                End If
                If (EndGrid = False Or (EndGrid = True And Is3point = False)) AndAlso DiffBase4147 > 90 Then
                    GridperpStart = True
                    If DiffBase4147 > 90 Then
                        DiffBase4147 = 360 - DiffBase4147
                    End If
                    DistPerp = LX41Orient * Sin((90 - DiffBase4147) * agiRadians)
                    DX = DistPerp * Cos(BaselineOrient * agiRadians)
                    DY = DistPerp * Sin(BaselineOrient * agiRadians)
                    X1 = X1 + DX
                    Y1 = Y1 + DY

                    Call CalcOrientTilt(X1, Y1, Z1, x3, Y3, Z1, LY32Orient, Tilt32, LZTilt32, LZ32, False)

                    DYLZ32 = LZ32 * Sin((LY32Orient - BaselineOrient) * agiRadians)
                    actX3 = X2 - Sin(BaselineOrient * agiRadians) * DYLZ32
                    actY3 = Y2 + Cos(BaselineOrient * agiRadians) * DYLZ32
                    actZ3 = z3

                    actX4 = X1 - Sin(BaselineOrient * agiRadians) * DYLZ32
                    actY4 = Y1 + Cos(BaselineOrient * agiRadians) * DYLZ32
                    actZ4 = z3

                End If
                If GridperpStart = False Then
                    'Call the tilt routine to get the double checked X2 tilt and orientation values
                    Call CalcOrientTilt(X1, Y1, Z1, x3, Y3, Z1, LY32Orient, Tilt32, LZTilt32, LZ32, False)
                    DYLZ32 = LZ32 * Sin((LY32Orient - BaselineOrient) * agiRadians)
                    actX3 = X2 - Sin(BaselineOrient * agiRadians) * DYLZ32
                    actY3 = Y2 + Cos(BaselineOrient * agiRadians) * DYLZ32
                    actZ3 = z3

                    actX4 = X1 - Sin(BaselineOrient * agiRadians) * DYLZ32
                    actY4 = Y1 + Cos(BaselineOrient * agiRadians) * DYLZ32
                    actZ4 = z3
                End If

        End Select

    End Sub
	
	
	'*********************************************************
	' CalcDistance
	'*********************************************************
	
	Public Function CalcDistance(ByVal ldbX1 As Double, ByVal ldbY1 As Double, ByVal ldbZ1 As Double, ByVal ldbX2 As Double, ByVal ldbY2 As Double, ByVal ldbZ2 As Double) As Double
		
		Dim ldbDiffX As Double
		Dim ldbDiffY As Double
		Dim ldbDiffZ As Double
		
		ldbDiffX = ldbX2 - ldbX1
		ldbDiffY = ldbY2 - ldbY1
		ldbDiffZ = ldbZ1 - ldbZ2
		
		CalcDistance = Sqrt(ldbDiffX * ldbDiffX + ldbDiffY * ldbDiffY + ldbDiffZ * ldbDiffZ)
		
	End Function
	
	'*********************************************************
	' CalcCUShort
	'*********************************************************
	
    Public Function CalcCUShort(ByRef RCR As Single, ByRef CeilingReflect As Single, ByRef WallReflect As Single, ByRef FloorReflect As Single, ByRef DirectRatio As Double, ByRef PercentUp As Single, ByRef PercentDown As Single) As Single

        ' Passes the cavity ratio, reflectances and light split straight to gfnCalcCUShort and
        ' returns its result.
        CalcCUShort = gfnCalcCUShort(RCR, CeilingReflect, WallReflect, FloorReflect, DirectRatio, PercentUp, PercentDown)

    End Function

	
	
	'*********************************************************
	' LuminaireLuminanceData
	'*********************************************************
	
	Public Sub LuminaireLuminanceData(ByRef LumUnits As Short, ByRef ActLumWidth As Single, ByRef ActLumLength As Single, ByRef ActLumHeight As Single, ByRef LDType As Short, ByRef LumData(,) As Single)
		
		' Builds a 3×5 table for a luminaire from its width, length and height, where negative
		' dimensions select round shapes. For each angle from 0, 45 and 90 paired with each angle
		' from 45 to 85, the candela value is divided by the shape's projected area at that view.
		Dim ldbCos1, ldbCos2, ldbSin1, ldbSin2 As Double
		Dim lintAngle1, lintAngle2 As Short
		Dim lsnAngle1, lsnAngle2, lsnAngles1(3), lsnV, lsnH, lsnD, lsnArea As Single
		Dim lsnAngles(5) As Single
		Dim lsnRadius As Single
		
		lsnH = ActLumWidth
		lsnV = ActLumLength
		lsnD = ActLumHeight
        ' ReDim replaces the caller's array. Indices run 0..3 and 0..5, but only 1..3 by 1..5 are
        ' filled, so row and column 0 stay 0.
        ReDim LumData(3, 5)
		' LDType comes from the signs of the three dimensions before they are made positive. The
		' branches are tried in order so the first match wins, and 0 remains when none matches.
		LDType = 0
		
		' All three dimensions zero give type 1, which has no area case below, so its table stays
		' zero.
		If lsnH = 0 And lsnV = 0 And lsnD = 0 Then
			LDType = 1
		ElseIf lsnH > 0 And lsnV > 0 Then
			If lsnD > 0 Then
				LDType = 3
			Else
				'Square
				LDType = 2
			End If
		ElseIf lsnH > 0 And lsnV = 0 And lsnD > 0 Then
			'Cylinder
			LDType = 9
		ElseIf lsnH < 0 And (lsnV = 0 Or lsnV = lsnH) And lsnD = 0 Then
			'Vertical Circle Disk
			LDType = 4
		ElseIf lsnH < 0 And (lsnV = lsnH Or (lsnV = 0 And lsnD <> lsnH)) And lsnD < 0 Then
			' Zero length with the height equal to the width is left for type 7 below.
			LDType = 6
		ElseIf lsnH < 0 And (lsnV = 0 Or lsnV = lsnH) And lsnD > 0 Then
			LDType = 5
		ElseIf (lsnH = 0 Or lsnH = lsnD) And lsnV > 0 And lsnD < 0 Then
			'Vertical Cylinder
			LDType = 8
		ElseIf lsnH > 0 And (lsnV = 0 Or lsnV = lsnD) And lsnD < 0 Then
			LDType = 10
		ElseIf lsnH < 0 And lsnV > 0 And lsnD >= 0 Then
			'Vertical Half Cylinder
			LDType = 11
		ElseIf lsnH > 0 And lsnV < 0 And lsnD >= 0 Then
			'Horizontal Half Cylinder
			LDType = 11
		ElseIf lsnH < 0 And lsnV > 0 And lsnD < 0 Then
			'Vertical Cylinder with Domed Top
			LDType = 12
		ElseIf lsnH > 0 And lsnV < 0 And lsnD < 0 Then
			'Vertical Cylinder with Domed Top
			LDType = 12
		ElseIf lsnH < 0 And lsnV = 0 And lsnD = lsnH Then
			' Reached only for zero length with height equal to a negative width, which the type 6
			' test above leaves out.
			LDType = 7
		End If
		
		' Magnitudes are converted with Abs, multiplied by 12 when LumUnits is 1 and otherwise by
		' 3.28 and then 12.
		If LumUnits = 1 Then
			lsnV = Abs(lsnV * 12)
			lsnH = Abs(lsnH * 12)
			lsnD = Abs(lsnD * 12)
		Else
			lsnV = Abs(lsnV * 3.28 * 12)
			lsnH = Abs(lsnH * 3.28 * 12)
			lsnD = Abs(lsnD * 3.28 * 12)
		End If
		
		' The loops start at 1, so slot 0 of each angle array stays out of the table.
		lsnAngles1(1) = 0
		lsnAngles1(2) = 45
		lsnAngles1(3) = 90
		lsnAngles(1) = 45
		lsnAngles(2) = 55
		lsnAngles(3) = 65
		lsnAngles(4) = 75
		lsnAngles(5) = 85
		
		For lintAngle1 = 1 To 3
			
			lsnAngle1 = lsnAngles1(lintAngle1)
			ldbCos1 = Cos(lsnAngle1 * agiRadians)
			ldbSin1 = Sin(lsnAngle1 * agiRadians)
			
			For lintAngle2 = 1 To 5
				
				lsnAngle2 = lsnAngles(lintAngle2)
				ldbCos2 = Cos(lsnAngle2 * agiRadians)
				ldbSin2 = Sin(lsnAngle2 * agiRadians)
				
				' lsnArea is never reset inside the loops, so types with no case (0 and 1) keep it
				' at 0. Each case builds a projected area from the converted dimensions and the
				' two angles' sines and cosines.
				Select Case LDType
					
					Case 2
						'Square
						lsnArea = lsnV * lsnH * ldbCos2
					' Example for type 2 with LumUnits 1, width 2 and length 4: 24 × 48 = 1152,
					' times cos 45° ≈ 814.6 at the 45 degree angle.
					Case 3
						lsnArea = lsnV * lsnH * ldbCos2 + lsnV * lsnD * ldbSin2 * ldbSin1 + lsnH * lsnD * ldbSin2 * ldbCos1
					Case 9
						'Cylinder
						lsnArea = lsnH * lsnD * ldbSin2 * ldbSin1
					Case 4
						'Vertical Circle Disk
						lsnRadius = (lsnH / 2)
						' Round shapes take their radius as half the converted width, or half the
						' height for types 7, 8 and 10.
						lsnArea = agiPI * (lsnRadius * lsnRadius) * ldbCos2
					Case 6
						lsnRadius = (lsnH / 2)
						lsnArea = agiPI * (lsnRadius * lsnRadius)
					Case 5
						lsnRadius = (lsnH / 2)
						lsnArea = agiPI * (lsnRadius * lsnRadius) * ldbCos2 + 2 * lsnRadius * lsnD * ldbSin2
					Case 7, 8
						'Vertical Circle Cylinder
						lsnRadius = (lsnD / 2)
						lsnArea = 2 * lsnRadius * lsnV * ldbSin1 + agiPI * (lsnRadius * lsnRadius) * ldbSin2 * ldbCos1
					Case 10
						lsnRadius = (lsnD / 2)
						lsnArea = 2 * lsnRadius * lsnH * ldbCos1 + agiPI * (lsnRadius * lsnRadius) * ldbSin2 * ldbSin1
					Case 11
						'Vertical Half Cylinder
						lsnArea = agiPI * lsnV * lsnH * ldbCos2 + lsnV * lsnD * ldbSin2
					Case 12
						'Vertical Cylinder with Dome
						lsnArea = agiPI * lsnV * lsnH
				End Select
				
				' Only a positive area is divided into, so a zero area leaves the cell 0 and never
				' divides by zero.
				If lsnArea > 0 Then
					' The parentheses around the angle arguments pass copies, so gfnCandelaValue
					' cannot change the loop angles through ByRef. Each cell is the candela value
					' times 452 divided by the area.
					LumData(lintAngle1, lintAngle2) = gfnCandelaValue((lsnAngle2), (lsnAngle1)) * 452 / lsnArea
				End If
				
			Next 
			
		Next 
		
		' A second pass multiplies every filled cell by 3.426 and rounds it to a whole number;
		' cells left at 0 stay 0.
		For lintAngle1 = 1 To 3
			For lintAngle2 = 1 To 5
				LumData(lintAngle1, lintAngle2) = gfnRoundOverloadS(LumData(lintAngle1, lintAngle2) * 3.426, 0)
			Next 
		Next 
		
	End Sub
	
	'*********************************************************
	' PhotometricDataRetrieve
	'*********************************************************
	
	Public Sub PhotometricDataRetrieve(ByRef PhotoType As Short, ByRef NumberofVertAngles As Short, ByRef NumberofHorAngles As Short, ByRef VertAngles() As Single, ByRef HorAngles() As Single, ByRef Candela(,) As Double)
		
		' Copies the shared photometric globals into the caller's arguments. Each array is rebuilt
		' with ReDim, so its old contents are dropped, and the copies fill indices from 1.
		Dim intAngleCount1, intAngleCount2 As Short
		
		PhotoType = ginPhotoType
		NumberofVertAngles = ginNumberofVertAngles
		NumberofHorAngles = ginNumberofHorAngles
		
        ReDim VertAngles(ginNumberofVertAngles)
		For intAngleCount1 = 1 To ginNumberofVertAngles
			VertAngles(intAngleCount1) = gsnVertAngles(intAngleCount1)
		Next 
		
        ReDim HorAngles(ginNumberofHorAngles)
		For intAngleCount1 = 1 To ginNumberofHorAngles
			HorAngles(intAngleCount1) = gsnHorAngles(intAngleCount1)
		Next 
		
        ' Candela is indexed horizontal angle first and vertical angle second, both from 1, in the
        ' same order as gdbCandela.
        ReDim Candela(ginNumberofHorAngles, ginNumberofVertAngles)
		For intAngleCount1 = 1 To ginNumberofHorAngles
			For intAngleCount2 = 1 To ginNumberofVertAngles
				Candela(intAngleCount1, intAngleCount2) = gdbCandela(intAngleCount1, intAngleCount2)
			Next intAngleCount2
		Next intAngleCount1
		
	End Sub
	
	'*********************************************************
	' CalcZonalLumensRoad
	'*********************************************************
	
    Public Sub CalcZonalLumensRoad(ByRef CUHS() As Single, ByRef CUSS() As Single, ByRef CUIncr() As Single, ByRef TotalLumensSSDown As Single, ByRef TotalLumensSSUp As Single, ByRef TotalLumensHSDown As Single, ByRef TotalLumensHSUp As Single)
        ' Forwards the three coefficient arrays and the four lumen totals unchanged to
        ' gsbCalcZonalLumensRoad.
        gsbCalcZonalLumensRoad(CUHS, CUSS, CUIncr, TotalLumensSSDown, TotalLumensSSUp, TotalLumensHSDown, TotalLumensHSUp)
	End Sub
	
	
	'*********************************************************
	' CalcZonalLumensFlood
	'*********************************************************
	
    Public Sub CalcZonalLumensFlood(ByRef BeamLumens As Single, ByRef FieldLumens As Single, ByRef TotalLumens As Single, ByRef TotalLumensArray(,) As Single, ByRef TotalLumensArrayField(,) As Boolean, ByRef AxialHorAngleNo As Short, ByRef AxialVertAngleNo As Short)
        ' Forwards the beam, field and total lumens, the lumen arrays and the axial angle numbers
        ' unchanged to gsbCalcZonalLumensFlood.
        gsbCalcZonalLumensFlood(BeamLumens, FieldLumens, TotalLumens, TotalLumensArray, TotalLumensArrayField, AxialHorAngleNo, AxialVertAngleNo)
	End Sub
	
	'*********************************************************
	' IsoContourTypeB
	'*********************************************************
	
    Public Sub IsoContourTypeB(ByRef IllVal(,) As Single)
        ' Hands the illuminance grid straight to gsbIsoContourTypeB.
        gsbIsoContourTypeB(IllVal)
    End Sub

End Class
