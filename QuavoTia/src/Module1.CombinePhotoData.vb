Imports System.Math

Partial Module Module1
    ' 1/2/26 - Add To InvariantString Functions to Module
    Function ToInvariantString(value As Double, format As String) As String
        ' Invariant culture always uses "." as the decimal separator, whatever the machine locale.
        Return value.ToString(format, System.Globalization.CultureInfo.InvariantCulture)
    End Function
    Function ToInvariantString(value As Integer, format As String) As String
        Return value.ToString(format, System.Globalization.CultureInfo.InvariantCulture)
    End Function
    Sub Test()
        Dim X As Double = 4.4
        ' 4.4 with the format "0.00##" gives "4.40".
        Dim q = ToInvariantString(X, "0.00##")
        Dim X2 As Integer = 4
        Dim q2 = ToInvariantString(X2, "0")
    End Sub

    Public Structure LCSRatingType
        Public RatingSysVer As String
        Public RatingDesc As String
        Public ZoneSeparator As String
        Public Rating As String
        Public CompleteRatingDesc As String
        Public LCSRatingZones() As LCSRatingZoneType
    End Structure
    Public Structure LCSRatingZoneType
        Public Rating As String
        Public Desc As String
        Public NumberRatings As Short
        Public RatingID() As String
        Public NumberLCSZones As Short
        Public LCSZoneID() As String
        Public AsyLumLimits(,) As Single
        Public SymLumLimits(,) As Single
    End Structure

    ' 6/1/17 - Add radian constant

    ' 11/19/18
    'Now combine all data into one photometry, but keep initial photometry if true intgeration is enabled (ginPhotoType = 8 or ginPhotoType = 9)
    Sub gsbCombinePhotoData(ByRef NewCandlePW As Double(), ByRef LatConvert As String, ByRef VertConvert As String, ByRef ConvertType As Short, ByRef TestDistance As Single, ByRef RelativeX As Double(), ByRef RelativeY As Double(), ByRef RelativeZ As Double(), ByRef RelativeOrient As Single(), ByRef Tilt As Single(), ByRef Roll As Single(), ByRef Spin As Single(), ByRef Factor As Single(), ByRef CutOffAngle As Single())

        ' 10/19/20 - Use more sig digits for angles as need for sign part of Intergration methods 2 & 3
        '          Keep max of 7 decimal digits
        ' 9/30/19 - New gdbCandela array used for all surfaces used in calculations
        '           No longer just one surface array - This accounts for multiple surfaces 

        ' 9/26/19 - Need to combine or merge horizontal angles similar to vertical photometry
        ' Get new sorted arrays of all vertical and horizontal angles.
        ' Then combine surface photometry in to one photometry
        ' While making the angles combined from all surfaces

        'Arguments are angles and candlepower.

        Dim rDpt, Zdpt, sZp As Double
        Dim X(), Y(), Z() As Double
        Dim ArraySize As Short
        Dim VerticalDecimals As Integer = 0
        Dim sinput As String

        ' The largest decimal count found in the current candela table sets the rounding applied
        ' when the merged table is written back. For example, 12.345 becomes "12.345", the "." is
        ' at position 3 of 6, so that value has 3 decimals.
        For L As Integer = 1 To ginNumberofHorAngles
            For M As Integer = 1 To ginNumberofVertAngles
                sinput = ToInvariantString(gdbCandela(L, M), "R")
                Dim intindex As Integer = InStr(sinput, ".")
                Dim intDecimals As Integer
                If intindex > 0 Then intDecimals = Len(sinput) - intindex Else intDecimals = 0
                If intDecimals > VerticalDecimals Then VerticalDecimals = intDecimals
            Next
        Next
        ' Keep max of 7 decimal digits
        If VerticalDecimals > 7 Then VerticalDecimals = 7

        '  So first merge and combine horizontal angles similar to vertical photometry
        '  Keep total Horizontal numbers of angles separate since this count is different depending on the surface
        Dim TotalHorAngles As Integer = 0
        Dim TotalVertAngles As Integer
        Dim IndexLoc As Integer

        Dim HorAngles(), HorEnd(), HorIncrement(), VerAngles(), VertEnd(), VertIncrement(), RadAngles() As Single
        Dim HorActualEnd(), VertActualEnd() As Single
        Dim IncVert As Integer
        Dim DummyAngle, GRadians As Single
        Dim TestRad As Single

        Dim temparray() As Single
        Dim TempInt As Integer

        Dim TotalCandles As Integer
        Dim NewAngleLoc As Integer

        ' Now get Horizontal angles
        ' Need to expand out these angles
        gsbBreakup(LatConvert, temparray, ArraySize)
        ' The breakup result holds start, end, increment triples starting at index 1, so its count
        ' divided by 3 is the number of ranges.
        TempInt = ArraySize / 3
        ReDim HorAngles(TempInt)
        ReDim HorEnd(TempInt)
        ReDim HorIncrement(TempInt)
        ' Expand out all angles and create one array
        IndexLoc = 0
        For C As Integer = 1 To ArraySize Step 3
            ' Save start, end, and increment value
            IndexLoc += 1
            HorAngles(IndexLoc) = temparray(C)
            HorEnd(IndexLoc) = temparray(C + 1)
            HorIncrement(IndexLoc) = temparray(C + 2)
            ' Count total angles sum for total array sizing need: whole increments only, as
            ' the loop below makes them, so 0 to 10 by 4 counts 0, 4 and 8.
            TotalHorAngles = TotalHorAngles + Int(gfnRoundSysResOverloadS((HorEnd(IndexLoc) - HorAngles(IndexLoc)) / HorIncrement(IndexLoc))) + 1
        Next
        ' Now add in all the angles for calculation of angles
        ReDim HorActualEnd(TotalHorAngles)
        IndexLoc = 0
        For IncVert = 1 To TempInt
            DummyAngle = gfnRoundSysResOverloadS(HorAngles(IncVert))
            ' The start angle is always stored at least once, even when it already exceeds the
            ' end. Each step is rounded to system resolution so repeated adding of the increment
            ' does not drift past the end angle.
            Do
                ' Add regular HorEnd(IncVert) angle as the regular HorEnd(IncVert) angles we have must be used
                IndexLoc += 1
                HorActualEnd(IndexLoc) = DummyAngle
                DummyAngle = gfnRoundSysResOverloadS(DummyAngle + HorIncrement(IncVert))
            Loop Until DummyAngle > HorEnd(IncVert)
        Next
        Dim VertZOffset As Single = 0

        ' Now get Vertical angles
        gsbBreakup(VertConvert, temparray, ArraySize)
        TempInt = ArraySize / 3
        ReDim VerAngles(TempInt)
        ReDim VertEnd(TempInt)
        ReDim VertIncrement(TempInt)
        IndexLoc = 0
        For C As Integer = 1 To ArraySize Step 3
            ' Save start, end, and increment value
            IndexLoc += 1
            VerAngles(IndexLoc) = temparray(C)
            VertEnd(IndexLoc) = temparray(C + 1)
            VertIncrement(IndexLoc) = temparray(C + 2)
            ' Count total angles sum for total array sizing need
            TotalVertAngles = TotalVertAngles + Int(gfnRoundSysResOverloadS((VertEnd(IndexLoc) - VerAngles(IndexLoc)) / VertIncrement(IndexLoc))) + 1
        Next
        ReDim VertActualEnd(TotalVertAngles)

        ' Get index for vertical angles because we need to walk vertical angles in this subroutine
        IndexLoc = 0
        For IncVert = 1 To TempInt
            DummyAngle = gfnRoundSysResOverloadS(VerAngles(IncVert))
            Do
                ' Add regular VertEnd(IncVert) angle as the regular VertEnd(IncVert) angles we have must be used
                IndexLoc += 1
                VertActualEnd(IndexLoc) = DummyAngle
                DummyAngle = gfnRoundSysResOverloadS(DummyAngle + VertIncrement(IncVert))
            Loop Until DummyAngle > VertEnd(IncVert)
        Next

        ' 9/26/19 - Set up radial angle, and x,y,z coordinates arrays per new horiz and vert angles for new combined photometry
        TotalCandles = TotalVertAngles * TotalHorAngles
        ' The flat index runs horizontal-major, so Loc = (LatAngle - 1) * TotalVertAngles +
        ' VertAngle. The write-back loop further down must walk the angles in this same order.
        ReDim X(TotalCandles), Y(TotalCandles), Z(TotalCandles)
        ReDim RadAngles(TotalCandles)
        ' Redim Preserve to keep original photometry information (not just a dim of new photometry) because later we will add that photometry
        ReDim Preserve NewCandlePW(TotalCandles)

        NewAngleLoc = 1
        For LatAngle As Integer = 1 To TotalHorAngles
            For VertAngle As Integer = 1 To TotalVertAngles
                ' Assign the angles to the Array.
                GRadians = HorActualEnd(LatAngle)
                TestRad = VertActualEnd(VertAngle)
                RadAngles(NewAngleLoc) = TestRad

                ' Store the x/y/z coordinates of each test point relative to the luminaire position
                'The coordinate values represent the center of the test points (photometric mesh) distribution.
                If ConvertType = 1 Then

                    ' Clearly count the extreme angles for correct values of Alamp and X,Y
                    If TestRad = 90 Then
                        TestRad = 89.99
                    ElseIf TestRad = -90 Then
                        TestRad = -89.99
                    End If
                    If GRadians = 90 Then
                        GRadians = 89.99
                    ElseIf GRadians = -90 Then
                        GRadians = -89.99
                    End If
                    TestRad = TestRad * agiRadians
                    GRadians = GRadians * agiRadians

                    X(NewAngleLoc) = Tan(TestRad) * TestDistance
                    ' The lateral offset is scaled by 1 / Cos of the vertical angle, which is also
                    ' why the vertical angle must stay below 90 degrees.
                    Y(NewAngleLoc) = -Tan(GRadians) / Cos(TestRad) * TestDistance
                    Z(NewAngleLoc) = 0

                Else
                    ' Z marks the hemisphere: 0 below horizontal, TestDistance at exactly 90, and
                    ' twice TestDistance above horizontal with X and Y reversed.
                    Select Case TestRad
                        Case 90
                            GRadians = GRadians * agiRadians
                            X(NewAngleLoc) = Cos(GRadians) * TestDistance
                            Y(NewAngleLoc) = Sin(GRadians) * TestDistance
                            Z(NewAngleLoc) = TestDistance
                        Case Is > 90
                            TestRad = TestRad * agiRadians
                            GRadians = GRadians * agiRadians
                            ' Adjust coordinates because above horizontal = - and to the reverse direction
                            X(NewAngleLoc) = -(Cos(GRadians) * Tan(TestRad) * TestDistance)
                            Y(NewAngleLoc) = -(Sin(GRadians) * Tan(TestRad) * TestDistance)
                            Z(NewAngleLoc) = TestDistance * 2
                        Case Else
                            TestRad = TestRad * agiRadians
                            GRadians = GRadians * agiRadians
                            X(NewAngleLoc) = Cos(GRadians) * Tan(TestRad) * TestDistance
                            Y(NewAngleLoc) = Sin(GRadians) * Tan(TestRad) * TestDistance

                            ' Below horizontal = +
                            Z(NewAngleLoc) = 0
                    End Select
                End If
                NewAngleLoc = NewAngleLoc + 1
            Next
        Next

        ' All three global factors are set to 1 before the surfaces are placed; the per-surface
        ' weight is applied through Factor instead.
        gsnLuminaireFactor = 1
        gsnTiltFactor = 1
        gsnUnitsFactor = 1

        ' Surfaces use indexes 1 through UBound(RelativeX), so every per-surface array must reach
        ' at least that index.
        For Surface As Long = 1 To UBound(RelativeX)
            Call gsbLuminaireLocation(RelativeX(Surface), RelativeY(Surface), RelativeZ(Surface), RelativeOrient(Surface), Tilt(Surface), Roll(Surface), Spin(Surface), 1.0!)
            Dim AlpAiming As Double
            Dim VertUserAiming, HorizUserAiming As Single
            Dim bResult, DualPlane As Boolean

            'Loop thru all data points to calc new candlepower values based on luminaire orientation.
            For Loc As Integer = 1 To TotalCandles
                'Get the new Photometric data x/y/z values adjusted for location
                rDpt = X(Loc)
                Zdpt = Y(Loc)
                sZp = Z(Loc)

                'Calculate new candlepower values to account for orientation, tilt, roll, and spin.

                If RadAngles(Loc) <= CutOffAngle(Surface) Then

                    ' Points below (Z 0) and above (Z twice TestDistance) get a fixed aiming; the
                    ' level points at TestDistance pass -99 for both aiming angles.
                    If sZp = 0 Then
                        VertUserAiming = 0
                        HorizUserAiming = 0
                    ElseIf sZp = TestDistance * 2 Then
                        VertUserAiming = 0
                        HorizUserAiming = 180
                    Else
                        VertUserAiming = -99
                        HorizUserAiming = -99
                    End If
                    ' These by-ref outputs are reset before every call so a result from the
                    ' previous point is not carried over.
                    AlpAiming = 0
                    DualPlane = False
                    bResult = False

                    Call gfnCalcPtxPt(rDpt, Zdpt, sZp, VertUserAiming, HorizUserAiming, AlpAiming, DualPlane, bResult)
                    ' This is a weighted sum across surfaces. For example, 100 cd at factor 0.5
                    ' plus 200 cd at factor 1 adds 250.
                    NewCandlePW(Loc) = NewCandlePW(Loc) + (AlpAiming * Factor(Surface))
                End If
            Next
        Next

        ' Need to redimension arrays for more angles
        ginNumberofVertAngles = TotalVertAngles
        ginNumberofHorAngles = TotalHorAngles

        ' A ConvertType other than 0 or 1 leaves ginPhotoType unchanged.
        Select Case ConvertType
            Case 1
                ginPhotoType = 2
            Case 0
                ginPhotoType = 1
        End Select

        ReDim gsnVertAngles(ginNumberofVertAngles)
        ReDim gsnHorAngles(ginNumberofHorAngles)
        ' This ReDim discards the old candela table, so the decimal count must be taken from it
        ' before this point.
        ReDim gdbCandela(ginNumberofHorAngles, ginNumberofVertAngles)

        For Ctr As Integer = 1 To ginNumberofVertAngles
            gsnVertAngles(Ctr) = VertActualEnd(Ctr)
        Next
        For Ctr As Integer = 1 To ginNumberofHorAngles
            gsnHorAngles(Ctr) = HorActualEnd(Ctr)
        Next
        IndexLoc = 1
        For LatAngle As Integer = 1 To ginNumberofHorAngles
            For VertAngle As Integer = 1 To ginNumberofVertAngles
                ' Issue 141
                gdbCandela(LatAngle, VertAngle) = gfnRoundOverloadD(NewCandlePW(IndexLoc), VerticalDecimals)
                IndexLoc = IndexLoc + 1
            Next
        Next

    End Sub


End Module
