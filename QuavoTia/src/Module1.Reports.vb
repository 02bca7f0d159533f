' Photometric report helpers for a module that shares state through globals: the luminaire
' position (gdbLumX/Y/Z), the candela grid gdbCandela indexed by gsnHorAngles and gsnVertAngles,
' and the display and numeric unit switches. gsbCalcOrientTilt is the geometric core;
' gfnCalcTargetLum calls it twice, once from the luminaire and once from the observer, and
' combines the two orientations. The flood, road and indoor report routines scan the candela grid
' for maxima, threshold crossings and zonal sums, and turn them into class labels through ByRef
' string outputs. gsbReportDataIndoor writes gstCIEType, and gsbReportDataRoad reads it to decide
' whether an IES class applies, so the indoor routine has to run first for that check to see a
' current value. Glare mark and road veiling luminance are standalone formulas built on the same
' luminaire globals.
Option Strict Off
Option Explicit On

Partial Module Module1

	'----Global Constants----

	Public Function gfnCalcTargetLum(ByRef PtX As Double, ByRef PtY As Double, ByRef PtZ As Double, ByRef ObsX As Double, ByRef ObsY As Double, ByRef ObsZ As Double, ByRef TargetSize As Single, ByRef TargetReflect As Single, ByRef CandelaValue As Double) As Single

		'Returns a single target luminance value given the data point(lumX,lumY,LumZ), observer point, and target size/reflectance values

		Dim lnOTSR As Single 'Returns the orientation of the vector
		Dim lsnVectorOrientRad As Single 'Orientation of Vector in Radians
		Dim lnTSR As Single 'Returns the tilt of the vector
		Dim lnVLR As Single 'Returns the length of the vector
		Dim lnTS As Single 'Luminaire Tilt from V Axis
		Dim ldbSVR As Double 'Cosine of luminaire tilt
		Dim lnSVRCosO As Double 'Sine of luminaire tilt
		Dim lnLumOrient As Single 'Orientation from luminaire to target
		Dim lsnTrueSurfaceOrient As Single 'Actual Orientation of Surface
		Dim lnAngDff As Single 'Difference Between Angle from V Axis of Lum and Observer to Lum
		Dim lnS As Single 'Size of Target
		Dim lsnCandelaValue As Single 'Stores value of Candela Value
		Dim ldblZCoord As Double 'Stores Z Coordinate
		Dim ldblTargetZ As Double 'Stores Z Coordinate of target

		' The first call measures from the luminaire to the point, so the tilt is 0 when the
		' luminaire is straight above the point and 90 when it is level with it. lnOTSR and lnTSR
		' are reused as outputs by the second call, so the luminaire values must be copied out
		' first.
		gsbCalcOrientTilt(gdbLumX, gdbLumY, gdbLumZ, PtX, PtY, PtZ, lnOTSR, lsnVectorOrientRad, lnTSR, lnVLR)
		lnTS = lnTSR
		ldbSVR = System.Math.Cos(lnTS * agiRadians)
		lnSVRCosO = System.Math.Sin(lnTS * agiRadians)
		lnLumOrient = lnOTSR

		gsbCalcOrientTilt(ObsX, ObsY, ObsZ, PtX, PtY, PtZ, lnOTSR, lsnVectorOrientRad, lnTSR, lnVLR)

		' Both branches give the luminaire orientation minus the observer orientation plus 90,
		' with an extra 360 when the observer orientation is above 90. Example: luminaire 30 and
		' observer 120 gives 30 + 450 - 120 = 360, which wraps to 0. Luminaire 30 and observer 45
		' gives 75.
		If lnOTSR > 90 Then
			lnAngDff = (lnLumOrient + (450 - lnOTSR))
		Else
			lnAngDff = (lnLumOrient + (90 - lnOTSR))
		End If

		' A single wrap leaves the difference strictly between -360 and 360, so the absolute value
		' below lies in the range 0 up to but not including 360.
		If lnAngDff >= 360 Then lnAngDff = lnAngDff - 360
		If lnAngDff <= -360 Then lnAngDff = lnAngDff + 360

		lsnTrueSurfaceOrient = System.Math.Abs(lnAngDff)

		' When the surface orientation is past 180 the function returns 0 before any unit
		' conversion or candela arithmetic happens.
		If lsnTrueSurfaceOrient > 180 Then ' requires photocells facing the target
			gfnCalcTargetLum = 0
			Exit Function
		End If

		' Heights are scaled by 3.28 only when ginDisplayUnits is 0 or 1. Any other setting uses
		' the coordinates unchanged, so lnS below is always in one consistent unit.
		Select Case ginDisplayUnits
			Case 0, 1
				ldblZCoord = gdbLumZ / 3.28
				ldblTargetZ = PtZ / 3.28
			Case Else
				ldblZCoord = gdbLumZ
				ldblTargetZ = PtZ
		End Select

		' The distance is the height difference reduced by TargetReflect times TargetSize. It is
		' squared in the denominator of the luminance formula, so it has to stay positive to avoid
		' dividing by zero.
		lnS = ldblZCoord - ldblTargetZ - (TargetReflect * TargetSize)

		If lnS > 0 Then
			' The luminance is candela times cos² of the tilt times sin of the tilt, times cos(90
			' - surface orientation), times reflectance, divided by π·lnS². A surface orientation
			' of 90 gives cos(0) = 1, and an orientation of 0 or 180 gives a factor of 0.
			lsnCandelaValue = (CandelaValue * (ldbSVR * ldbSVR) * lnSVRCosO * System.Math.Cos(((90 - lsnTrueSurfaceOrient) * agiRadians)) * TargetReflect / (lnS * lnS * agiPI))
		Else
			lsnCandelaValue = 0
		End If

		' Display units and numeric units together pick a factor of 1, 1/10.76 or 10.76. If
		' ginNumericUnits is neither 0 nor 1, no branch assigns the result and the function
		' returns its default of 0.
		Select Case ginDisplayUnits
			Case 0, 1
				Select Case ginNumericUnits
					Case 0
						gfnCalcTargetLum = lsnCandelaValue
					Case 1
						gfnCalcTargetLum = lsnCandelaValue / 10.76
				End Select
			Case Else
				Select Case ginNumericUnits
					Case 0
						gfnCalcTargetLum = lsnCandelaValue * 10.76
					Case 1
						gfnCalcTargetLum = lsnCandelaValue
				End Select
		End Select

	End Function
	''' <summary>
	''' Scales all three bands so the largest becomes 255, which makes the result depend only on the
	''' hue and not on the brightness. The weighted sum is then truncated to two decimals.
	''' </summary>
	Public Function mfnMaxReflectance(ByRef Red As Integer, ByRef Green As Integer, ByRef Blue As Integer) As Single
		' Function: 	mfnMaxReflectance
		' Input:	 	ByRef Red as Integer - Saturation level of Red band
		'           	ByRef Green as Integer - Saturation level of Green band
		'           	ByRef Blue as Integer - Saturation level of Blue band
		'  Returns: 	Single - Value of reflectance (0 to 1)
		' Calls: 	N/A
		' Description: 	Calculates reflectance given Red, Green and Blue band saturation values.

		Dim intTemp As Integer
		Dim lnTempKoefficient As Single
		Dim lnTempBand As Single
		Dim lnTempReflect As Single

		' Find largest Band
		intTemp = Red
		' Ties keep the earlier band. Only the maximum value matters, not which band it came from.
		If Green > intTemp Then
			intTemp = Green
		End If
		If Blue > intTemp Then
			intTemp = Blue
		End If

		' If every band is zero or negative, the scale factor would divide by zero or go negative,
		' so the reflectance is set to 0 instead.
		If intTemp > 0 Then
			lnTempKoefficient = 255 / intTemp

			' Example: Red = Green = Blue = 100 gives a factor of 2.55, so every band becomes 255.
			' The result is then the sum of the three weights, truncated to two decimals.
			lnTempBand = agiRedBandWeight * Red * lnTempKoefficient + agiGreenBandWeight * Green * lnTempKoefficient + agiBlueBandWeight * Blue * lnTempKoefficient
			' Int floors the value, so 0.678 becomes 0.67. It is never rounded up.
			lnTempReflect = Int(lnTempBand / 255 * 100) / 100
		Else
			lnTempReflect = 0
		End If

		mfnMaxReflectance = lnTempReflect

	End Function
	''' <summary>
	''' Splits a packed color into bytes: the low byte is red, the next byte is green and everything
	''' from 65536 upward is blue.
	''' </summary>
	Public Sub gsbRGBValues(ByRef CurColor As Integer, ByRef Red As Integer, ByRef Green As Integer, ByRef Blue As Integer)

		'   Procedure:  gsbRGBValues
		'   Input:      Current Color
		'   Output:     Red, Green and Blue saturation values
		'  Returns:    N/A
		'   Calls:      N/A
		'   Description:Gets Red, Green and Blue saturation values for selected silhouette color.

		Dim TempColor As Integer

		TempColor = CurColor
		' Example: CurColor = 3·65536 + 2·256 + 1 = 197121 gives Blue 3, then a remainder of 513,
		' then Green 2 and Red 1.
		Blue = Int(TempColor / 65536)
		TempColor = TempColor - Blue * 65536
		Green = Int(TempColor / 256)
		Red = Int(TempColor - Green * 256)

	End Sub
	''' <summary>
	''' Maps a spread angle in degrees to a type digit from "1" to "7". Any angle outside 10 to 180
	''' gives "0".
	''' </summary>
	Public Sub gsbNemaType(ByRef Angle As Single, ByRef NemaType As String)

		'   Procedure:  gsbNemaType
		'   Input:      Angle
		'   Output:     NemaType
		'  Returns:    N/A
		'   Calls:      N/A
		'   Description:Converts horizontal and vertical field angles to Nema type.

		Select Case Angle

			' VB takes the first Case that matches, so each shared boundary goes to the lower
			' type: 18 gives "1", 29 gives "2" and 180 gives "7", while 18.05 gives "2".
			Case 10 To 18
				NemaType = "1"

			Case 18 To 29
				NemaType = "2"

			Case 29 To 46
				NemaType = "3"

			Case 46 To 70
				NemaType = "4"

			Case 70 To 100
				NemaType = "5"

			Case 100 To 130
				NemaType = "6"

			Case 130 To 180
				NemaType = "7"

			Case Else
				NemaType = "0"

		End Select

	End Sub
	''' <summary>
	''' Sets the field angles at 10% of peak candela and the beam angles at 50% of peak, then
	''' converts the field angles to type digits with gsbNemaType. All outputs are ByRef and
	''' overwrite the caller's values.
	''' </summary>
	Public Sub gsbReportDataFlood(ByRef NemaTypeH As String, ByRef NemaTypeV As String, Optional ByRef HorBeamAngle As Single = 0, Optional ByRef VertBeamAngle As Single = 0, Optional ByRef HorFieldAngle As Single = 0, Optional ByRef VertFieldAngle As Single = 0)
		Dim HprimeStart As Integer
		Dim HprimeStop As Integer
		Dim VprimeStart As Integer
		Dim VprimeStop As Integer
		Dim MaxCd As Double
		Dim HalfMaxCd As Double
		Dim InBoundStart As Boolean
		Dim InBoundEnd As Boolean
		Dim LowerIntCd As Double
		Dim HigherIntCd As Double
		Dim LowerIntAngle As Single
		Dim HigherIntAngle As Single
		Dim PriHr As Short
		Dim PriVr As Short
		Dim MaxCdHr As Single
		Dim MaxCdVr As Single
		Dim BeamAngleStart As Single
		Dim BeamAngleEnd As Single
		Dim MaxCdVertAngle As Single
		Dim MaxCdHorAngle As Single
		Dim IntPrecision As Short

		' When ginPhotoType is 1, only the two type strings are set. The optional angle outputs
		' keep whatever values the caller passed in.
		If ginPhotoType = 1 Then
			NemaTypeH = "N.A."
			NemaTypeV = "N.A."
			Exit Sub
		End If

		' find PRI point of candela distribution
		For HprimeStart = 1 To ginNumberofHorAngles
			If gsnHorAngles(HprimeStart) = 0 Then
				PriHr = HprimeStart
				Exit For
			End If
		Next HprimeStart
		For VprimeStart = 1 To ginNumberofVertAngles
			If gsnVertAngles(VprimeStart) = 0 Then
				PriVr = VprimeStart
				Exit For
			End If
		Next VprimeStart

		' The tie rule favors the larger vertical angle, so a peak repeated at 0 and 5 degrees is
		' recorded at 5. MaxCdHr and MaxCdVr are the grid indices of the peak row and column that
		' the scans below use.
		MaxCd = 0
		For HprimeStart = 1 To ginNumberofHorAngles
			For VprimeStart = 1 To ginNumberofVertAngles
				If gdbCandela(HprimeStart, VprimeStart) > MaxCd Then
					MaxCd = gdbCandela(HprimeStart, VprimeStart)
					MaxCdVertAngle = gsnVertAngles(VprimeStart)
					MaxCdVr = VprimeStart
					MaxCdHorAngle = gsnHorAngles(HprimeStart)
					MaxCdHr = HprimeStart
				ElseIf gdbCandela(HprimeStart, VprimeStart) = MaxCd Then
					If gsnVertAngles(VprimeStart) > MaxCdVertAngle Then
						MaxCd = gdbCandela(HprimeStart, VprimeStart)
						MaxCdVertAngle = gsnVertAngles(VprimeStart)
						MaxCdVr = VprimeStart
						MaxCdHorAngle = gsnHorAngles(HprimeStart)
						MaxCdHr = HprimeStart
					End If
				End If
			Next VprimeStart
		Next HprimeStart

		' The field threshold is 10% of the peak, even though the variable name says half. The
		' same variable is reset to 50% before the beam-angle passes.
		HalfMaxCd = MaxCd * 0.1

		' find V field angle
		InBoundStart = False
		InBoundEnd = False
		BeamAngleStart = 0
		BeamAngleEnd = 0

		' The forward scan stops at count minus 1 because each step compares index V with V + 1.
		' It records the first pair, counting from the low end, where candela rises through the
		' threshold.
		VprimeStop = ginNumberofVertAngles - 1
		For VprimeStart = 1 To VprimeStop
			LowerIntCd = gdbCandela(MaxCdHr, VprimeStart)
			LowerIntAngle = gsnVertAngles(VprimeStart)
			HigherIntCd = gdbCandela(MaxCdHr, VprimeStart + 1)
			HigherIntAngle = gsnVertAngles(VprimeStart + 1)
			' The flag makes only the first crossing count. Later crossings in the same scan are
			' ignored.
			If LowerIntCd <= HalfMaxCd And HigherIntCd >= HalfMaxCd And InBoundStart = False Then
				InBoundStart = True
				gsbInterpolateOverloadSD(LowerIntAngle, LowerIntCd, HigherIntAngle, HigherIntCd, BeamAngleStart, HalfMaxCd)
			End If
		Next VprimeStart
		VprimeStop = ginNumberofVertAngles
		' The backward scan mirrors the forward one from the high end, so the two scans find the
		' outer edges of the lobe that contains the peak.
		For VprimeStart = VprimeStop To 2 Step -1
			LowerIntCd = gdbCandela(MaxCdHr, VprimeStart)
			LowerIntAngle = gsnVertAngles(VprimeStart)
			HigherIntCd = gdbCandela(MaxCdHr, VprimeStart - 1)
			HigherIntAngle = gsnVertAngles(VprimeStart - 1)
			If LowerIntCd <= HalfMaxCd And HigherIntCd >= HalfMaxCd And InBoundEnd = False Then
				InBoundEnd = True
				gsbInterpolateOverloadSD(LowerIntAngle, LowerIntCd, HigherIntAngle, HigherIntCd, BeamAngleEnd, HalfMaxCd)
			End If
		Next VprimeStart
		' If only one edge is found, the distribution is assumed to be symmetric about 0. Example:
		' an end at 20 with no start gives -20 to 20, a width of 40. If neither edge is found,
		' both are 0 and the width falls to the 180 default below.
		If InBoundStart = False Then
			BeamAngleStart = -BeamAngleEnd
		End If
		If InBoundEnd = False Then
			BeamAngleEnd = -BeamAngleStart
		End If
		VertFieldAngle = BeamAngleEnd - BeamAngleStart
		' A width of zero or less means no usable crossing was found, and it is reported as 180.
		If VertFieldAngle <= 0 Then
			VertFieldAngle = 180
		End If
		IntPrecision = 1
		' gfnRoundOverloadS is given a precision of 1 for the final field angle.
		VertFieldAngle = gfnRoundOverloadS(VertFieldAngle, IntPrecision)

		' find H field angle
		InBoundStart = False
		InBoundEnd = False
		BeamAngleStart = 0
		BeamAngleEnd = 0

		' The horizontal pass runs the same two scans along the peak's vertical column, MaxCdVr,
		' instead of the peak's horizontal row.
		HprimeStop = ginNumberofHorAngles - 1
		For HprimeStart = 1 To HprimeStop
			LowerIntCd = gdbCandela(HprimeStart, MaxCdVr)
			LowerIntAngle = gsnHorAngles(HprimeStart)
			HigherIntCd = gdbCandela(HprimeStart + 1, MaxCdVr)
			HigherIntAngle = gsnHorAngles(HprimeStart + 1)
			If LowerIntCd <= HalfMaxCd And HigherIntCd >= HalfMaxCd And InBoundStart = False Then
				InBoundStart = True
				gsbInterpolateOverloadSD(LowerIntAngle, LowerIntCd, HigherIntAngle, HigherIntCd, BeamAngleStart, HalfMaxCd)
			End If
		Next HprimeStart
		HprimeStop = ginNumberofHorAngles
		For HprimeStart = HprimeStop To 2 Step -1
			LowerIntCd = gdbCandela(HprimeStart, MaxCdVr)
			LowerIntAngle = gsnHorAngles(HprimeStart)
			HigherIntCd = gdbCandela(HprimeStart - 1, MaxCdVr)
			HigherIntAngle = gsnHorAngles(HprimeStart - 1)
			If LowerIntCd <= HalfMaxCd And HigherIntCd >= HalfMaxCd And InBoundEnd = False Then
				InBoundEnd = True
				gsbInterpolateOverloadSD(LowerIntAngle, LowerIntCd, HigherIntAngle, HigherIntCd, BeamAngleEnd, HalfMaxCd)
			End If
		Next HprimeStart
		If InBoundStart = False Then
			BeamAngleStart = -BeamAngleEnd
		End If
		If InBoundEnd = False Then
			BeamAngleEnd = -BeamAngleStart
		End If
		HorFieldAngle = BeamAngleEnd - BeamAngleStart
		If HorFieldAngle <= 0 Then
			HorFieldAngle = 180
		End If
		IntPrecision = 1
		HorFieldAngle = gfnRoundOverloadS(HorFieldAngle, IntPrecision)

		' Set values
		gsbNemaType(HorFieldAngle, NemaTypeH)
		' The type digits are taken from the 10% field angles. This has to happen before HalfMaxCd
		' is changed to 50% for the beam angles.
		gsbNemaType(VertFieldAngle, NemaTypeV)


		' Find Horizontal and Vertical Beam Angles
		' ----------------------------------------

		' find V beam angle
		HalfMaxCd = MaxCd * 0.5
		' From here on the same four scans repeat with the 50% threshold, so a change to the
		' scanning logic must be made in all eight loops.
		InBoundStart = False
		InBoundEnd = False
		BeamAngleStart = 0
		BeamAngleEnd = 0

		VprimeStop = ginNumberofVertAngles - 1
		For VprimeStart = 1 To VprimeStop
			LowerIntCd = gdbCandela(MaxCdHr, VprimeStart)
			LowerIntAngle = gsnVertAngles(VprimeStart)
			HigherIntCd = gdbCandela(MaxCdHr, VprimeStart + 1)
			HigherIntAngle = gsnVertAngles(VprimeStart + 1)
			If LowerIntCd <= HalfMaxCd And HigherIntCd >= HalfMaxCd And InBoundStart = False Then
				InBoundStart = True
				gsbInterpolateOverloadSD(LowerIntAngle, LowerIntCd, HigherIntAngle, HigherIntCd, BeamAngleStart, HalfMaxCd)
			End If
		Next VprimeStart
		VprimeStop = ginNumberofVertAngles
		For VprimeStart = VprimeStop To 2 Step -1
			LowerIntCd = gdbCandela(MaxCdHr, VprimeStart)
			LowerIntAngle = gsnVertAngles(VprimeStart)
			HigherIntCd = gdbCandela(MaxCdHr, VprimeStart - 1)
			HigherIntAngle = gsnVertAngles(VprimeStart - 1)
			If LowerIntCd <= HalfMaxCd And HigherIntCd >= HalfMaxCd And InBoundEnd = False Then
				InBoundEnd = True
				gsbInterpolateOverloadSD(LowerIntAngle, LowerIntCd, HigherIntAngle, HigherIntCd, BeamAngleEnd, HalfMaxCd)
			End If
		Next VprimeStart
		If InBoundStart = False Then
			BeamAngleStart = -BeamAngleEnd
		End If
		If InBoundEnd = False Then
			BeamAngleEnd = -BeamAngleStart
		End If
		VertBeamAngle = BeamAngleEnd - BeamAngleStart
		If VertBeamAngle <= 0 Then
			VertBeamAngle = 180
		End If
		IntPrecision = 1
		VertBeamAngle = gfnRoundOverloadS(VertBeamAngle, IntPrecision)

		' find H beam angle
		InBoundStart = False
		InBoundEnd = False
		BeamAngleStart = 0
		BeamAngleEnd = 0

		HprimeStop = ginNumberofHorAngles - 1
		For HprimeStart = 1 To HprimeStop
			LowerIntCd = gdbCandela(HprimeStart, MaxCdVr)
			LowerIntAngle = gsnHorAngles(HprimeStart)
			HigherIntCd = gdbCandela(HprimeStart + 1, MaxCdVr)
			HigherIntAngle = gsnHorAngles(HprimeStart + 1)
			If LowerIntCd <= HalfMaxCd And HigherIntCd >= HalfMaxCd And InBoundStart = False Then
				InBoundStart = True
				gsbInterpolateOverloadSD(LowerIntAngle, LowerIntCd, HigherIntAngle, HigherIntCd, BeamAngleStart, HalfMaxCd)
			End If
		Next HprimeStart
		HprimeStop = ginNumberofHorAngles
		For HprimeStart = HprimeStop To 2 Step -1
			LowerIntCd = gdbCandela(HprimeStart, MaxCdVr)
			LowerIntAngle = gsnHorAngles(HprimeStart)
			HigherIntCd = gdbCandela(HprimeStart - 1, MaxCdVr)
			HigherIntAngle = gsnHorAngles(HprimeStart - 1)
			If LowerIntCd <= HalfMaxCd And HigherIntCd >= HalfMaxCd And InBoundEnd = False Then
				InBoundEnd = True
				gsbInterpolateOverloadSD(LowerIntAngle, LowerIntCd, HigherIntAngle, HigherIntCd, BeamAngleEnd, HalfMaxCd)
			End If
		Next HprimeStart
		If InBoundStart = False Then
			BeamAngleStart = -BeamAngleEnd
		End If
		If InBoundEnd = False Then
			BeamAngleEnd = -BeamAngleStart
		End If
		HorBeamAngle = BeamAngleEnd - BeamAngleStart
		If HorBeamAngle <= 0 Then
			HorBeamAngle = 180
		End If
		IntPrecision = 1
		HorBeamAngle = gfnRoundOverloadS(HorBeamAngle, IntPrecision)

	End Sub
	''' <summary>
	''' Computes the peak candela below 90 degrees, the peak from 80 up to (not including) 90, and
	''' the peak at 90. From these it derives a cutoff label against total lumens, and then a
	''' lateral type and longitudinal class from the geometry of the peak.
	''' </summary>
	Public Sub gsbReportDataRoad(ByRef IESClass As String, ByRef LongClass As String, ByRef Cutoff As String, Optional ByRef MaxCD As Double = 0, Optional ByRef MaxCD80 As Double = 0, Optional ByRef MaxCD90 As Double = 0)

		Dim H As Integer
		Dim V As Integer
		Dim MaxCdVertAngle As Single
		Dim MaxCdHorAngle As Single
		Dim Is80Mark As Boolean
		Dim Is90Mark As Boolean
		Dim OnAxisHrExists As Boolean
		Dim ShortAngle As Single
		Dim LongAngle As Single
		Dim LongBound As Single
		Dim ShortBound As Single
		Dim VerticalAngle As Single
		Dim OnAxisCd As Double
		Dim IntCd As Double
		Dim OnAxisY As Double
		Dim OnAxisX As Double
		Dim MaxLumens As Single
		Dim ZeroZoneLumens As Double
		Dim ViewRiseRun As Single
		Dim eyEqViewingDistance As Single
		Dim eySts As String
		Dim Special31_2 As Boolean

		' When ginPhotoType is 2, the three labels are set to "N.A." and the numeric outputs keep
		' the caller's values.
		If ginPhotoType = 2 Then ' Distribution not point
			IESClass = "N.A."
			LongClass = "N.A."
			Cutoff = "N.A."
			Exit Sub
		End If

		' The numeric outputs are reset first because the scan below only ever raises them.
		MaxCD = 0
		MaxCD80 = 0
		MaxCD90 = 0

		ZeroZoneLumens = 0

		' Horizontal planes are scanned from the last to the first. For equal candela at the same
		' vertical angle, the highest plane index found first keeps the peak.
		For H = ginNumberofHorAngles To 1 Step -1
			For V = 1 To ginNumberofVertAngles
				' = Find Maximum Intensity
				If gsnVertAngles(V) < 90 Then
					If gdbCandela(H, V) > MaxCD Then
						MaxCD = gdbCandela(H, V)
						MaxCdVertAngle = gsnVertAngles(V)
						MaxCdHorAngle = gsnHorAngles(H)
					ElseIf gdbCandela(H, V) = MaxCD Then
						If gsnVertAngles(V) > MaxCdVertAngle Then
							MaxCD = gdbCandela(H, V)
							MaxCdVertAngle = gsnVertAngles(V)
							MaxCdHorAngle = gsnHorAngles(H)
						End If
					End If
				End If
				' If the mark of 80 was actually found, then set Is80Mark = true
				If gsnVertAngles(V) >= 80 And gsnVertAngles(V) < 90 Then
					' MaxCD80 covers every angle from 80 up to 90, not only 80 itself. Is80Mark
					' only records whether an exact 80 exists in the grid.
					If gdbCandela(H, V) > MaxCD80 Then
						MaxCD80 = gdbCandela(H, V)
					End If
					If gsnVertAngles(V) = 80 Then
						Is80Mark = True
					End If
				End If
				' If the mark of 90 was actually found, then set Is90Mark = true
				If gsnVertAngles(V) = 90 Then
					If gdbCandela(H, V) > MaxCD90 Then
						MaxCD90 = gdbCandela(H, V)
					End If
					Is90Mark = True
				End If
				' Find the maximum candela above 90 degrees
				If gsnVertAngles(V) > 90 AndAlso gdbCandela(H, V) > ZeroZoneLumens Then
					' ZeroZoneLumens holds the largest candela above 90 degrees, and the cutoff
					' tests compare it directly.
					ZeroZoneLumens = gdbCandela(H, V)
				End If
			Next V
		Next H

		' Half of the peak candela is the intensity handed to every gfnIESClass call below.
		OnAxisCd = MaxCD / 2
		' Go through (if needed) and interpolate values at 80 degrees and 90 degrees
		If Is80Mark = False Then
			' When no exact 80 exists, each plane interpolates between the angles just below and
			' just above 80. The rounded result can only raise MaxCD80. If no pair brackets 80,
			' nothing changes.
			For H = ginNumberofHorAngles To 1 Step -1
				For V = 1 To ginNumberofVertAngles - 1
					If gsnVertAngles(V) < 80 And gsnVertAngles(V + 1) > 80 Then
						LongAngle = gsnVertAngles(V)
						OnAxisY = gdbCandela(H, V)
						ShortAngle = gsnVertAngles(V + 1)
						OnAxisX = gdbCandela(H, V + 1)
						VerticalAngle = 80
						' Call the Interpolate procedure to get a candela for 80 degrees
						gsbInterpolateOverloadDS(OnAxisY, LongAngle, OnAxisX, ShortAngle, IntCd, VerticalAngle)
						' Round
						IntCd = gfnRoundSysResOverloadD(IntCd)
						' Check to see if IntCd is greater than the current MaxCD80
						If IntCd > MaxCD80 Then
							MaxCD80 = IntCd
						End If
					End If
				Next V
			Next H
		End If
		' The 90 interpolation follows the same pattern as the 80 one and is skipped when an exact
		' 90 was found in the scan.
		If Is90Mark = False Then
			' Interpolate the candela value for 90 degrees
			For H = ginNumberofHorAngles To 1 Step -1
				For V = 1 To ginNumberofVertAngles - 1
					If gsnVertAngles(V) < 90 And gsnVertAngles(V + 1) > 90 Then
						LongAngle = gsnVertAngles(V)
						OnAxisY = gdbCandela(H, V)
						ShortAngle = gsnVertAngles(V + 1)
						OnAxisX = gdbCandela(H, V + 1)
						VerticalAngle = 90
						' Call the Interpolate procedure to get a candela for 90 degrees
						gsbInterpolateOverloadDS(OnAxisY, LongAngle, OnAxisX, ShortAngle, IntCd, VerticalAngle)
						' Round
						IntCd = gfnRoundSysResOverloadD(IntCd)
						' Check to see if IntCd is greater than the current MaxCD90
						If IntCd > MaxCD90 Then
							MaxCD90 = IntCd
						End If
					End If
				Next V
			Next H
		End If

		' Do not calculate any values for a package containing no luminaire lumens
		If gsnLumensPerLamp = -1 Then
			' A lamp lumen value of -1 marks that no lumen data is available, so only the cutoff
			' label becomes "N.A.". The class logic below still runs.
			eySts = "N.A."
		Else
			MaxLumens = gsnTotalLumens

			' Each limit is a fraction of total lumens. Example with 10000 lumens: Full Cutoff
			' needs 0 at 90, nothing above 90, and MaxCD80 of 1000 or less. Cutoff allows 250, 250
			' and 1000. Semi-Cutoff allows 500, 500 and 2000. Anything higher is Non-Cutoff.
			If MaxCD90 = 0 And ZeroZoneLumens = 0 And MaxCD80 <= MaxLumens * 0.1 Then
				eySts = "Full Cutoff"
			ElseIf MaxCD90 <= MaxLumens * 0.025 And ZeroZoneLumens <= MaxLumens * 0.025 And MaxCD80 <= MaxLumens * 0.1 Then
				eySts = "Cutoff"
			ElseIf MaxCD90 <= MaxLumens * 0.05 And ZeroZoneLumens <= MaxLumens * 0.05 And MaxCD80 <= MaxLumens * 0.2 Then
				eySts = "Semi-Cutoff"
			Else
				eySts = "Non-Cutoff"
			End If
		End If
		Cutoff = eySts

		' This gate uses the global gsnMaxCdVertAngle and the CIE type stored by
		' gsbReportDataIndoor. The local peak angles are only used after it.
		If gsnMaxCdVertAngle >= 90 Or gstCIEType = agiCIETypeIndirect Then
			IESClass = "N.A."
			LongClass = "N.A."
			Exit Sub
		End If

		' Calculations for IES Class
		ViewRiseRun = System.Math.Tan(MaxCdVertAngle * agiRadians)

		' With a single horizontal plane, the distance ratio is |tan(vertical angle of the peak)|.
		' With more planes it is scaled by |sin(horizontal angle of the peak)|. Example: a peak at
		' 60 vertical and 90 horizontal gives 1.732, which is "Short" with bounds 1 to 2.25.
		If ginNumberofHorAngles = 1 Then
			eyEqViewingDistance = System.Math.Abs(ViewRiseRun)
		Else
			eyEqViewingDistance = System.Math.Abs(System.Math.Sin(MaxCdHorAngle * agiRadians) * ViewRiseRun)
		End If

		' The bands are below 1, 2.25, 3.75 and 6. Anything at 6 or above is "Very Long", with a
		' fixed upper bound of 8.
		If eyEqViewingDistance < 1 Then
			LongClass = "Very Short"
			ShortBound = 0
			LongBound = 1
		ElseIf eyEqViewingDistance < 2 + 1 / 4 Then
			LongClass = "Short"
			ShortBound = 1
			LongBound = 2 + 1 / 4
		ElseIf eyEqViewingDistance < 3 + 3 / 4 Then
			LongClass = "Medium"
			ShortBound = 2 + 1 / 4
			LongBound = 3 + 3 / 4
		ElseIf eyEqViewingDistance < 6 Then
			LongClass = "Long"
			ShortBound = 3 + 3 / 4
			LongBound = 6
		Else
			LongClass = "Very Long"
			ShortBound = 6
			LongBound = 8
		End If

		' The flag is set when the last horizontal angle is 360 or 270. In that case each type
		' needs a second gfnIESClass check with True before it is accepted.
		Special31_2 = False
		If gsnHorAngles(ginNumberofHorAngles) = 360 Or gsnHorAngles(ginNumberofHorAngles) = 270 Then
			Special31_2 = True
		End If

		' A grid whose last horizontal angle is 0 has one plane and is classed as Type V without
		' further tests.
		If gsnHorAngles(ginNumberofHorAngles) = 0 Then
			eySts = "Type V"
		Else
			OnAxisHrExists = True
			' Every pair of neighboring planes is compared below 90 degrees. If all of them are
			' identical, the distribution is rotationally even and is Type V.
			For H = 1 To ginNumberofHorAngles - 1
				For V = 1 To ginNumberofVertAngles
					If gsnVertAngles(V) < 90 AndAlso gdbCandela(H, V) <> gdbCandela(H + 1, V) Then
						OnAxisHrExists = False
						Exit For
					End If
				Next V
				If OnAxisHrExists = False Then
					Exit For
				End If
			Next H

			If OnAxisHrExists = True Then
				eySts = "Type V"
			Else
				' gfnTypeVS is tried first. A peak pointing backward, between 90 and 270
				' horizontal and above 0 vertical, gets no class at all.
				If gfnTypeVS() Then
					eySts = "Type VS"
				ElseIf gsnMaxCdHorAngle > 90 And gsnMaxCdHorAngle < 270 And gsnMaxCdVertAngle > 0 Then
					eySts = "N.A."
					LongClass = "N.A."
				Else
					' The widths are tried from widest to narrowest, 2.75, then 1.75, then 1. The
					' first one that gfnIESClass accepts with False sets the type, so this order
					' decides between overlapping matches.
					VerticalAngle = 2.75
					If gfnIESClass(ShortBound, LongBound, VerticalAngle, OnAxisCd, False) Then
						If Special31_2 Then
							If gfnIESClass(ShortBound, LongBound, VerticalAngle, OnAxisCd, True) Then
								eySts = "Type IV"
							Else
								eySts = "N.A."
								LongClass = "N.A."
							End If
						Else
							eySts = "Type IV"
						End If
					Else
						VerticalAngle = 1.75
						If gfnIESClass(ShortBound, LongBound, VerticalAngle, OnAxisCd, False) Then
							If Special31_2 Then
								If gfnIESClass(ShortBound, LongBound, VerticalAngle, OnAxisCd, True) Then
									eySts = "Type III"
								Else
									eySts = "N.A."
									LongClass = "N.A."
								End If
							Else
								eySts = "Type III"
							End If
						Else
							VerticalAngle = 1
							If gfnIESClass(ShortBound, LongBound, VerticalAngle, OnAxisCd, False) Then
								If Special31_2 Then
									If gfnIESClass(ShortBound, LongBound, VerticalAngle, OnAxisCd, True) Then
										eySts = "Type II"
									Else
										eySts = "N.A."
										LongClass = "N.A."
									End If
								Else
									eySts = "Type II"
								End If
							Else
								If Special31_2 = False Then
									eySts = "Type I"
								Else
									eySts = "Type I"
									VerticalAngle = 2.75
									If gfnIESClass(ShortBound, LongBound, VerticalAngle, OnAxisCd, True) Then
										eySts = "N.A."
										LongClass = "N.A."
									End If
									VerticalAngle = 1.75
									If gfnIESClass(ShortBound, LongBound, VerticalAngle, OnAxisCd, True) Then
										eySts = "N.A."
										LongClass = "N.A."
									End If
									VerticalAngle = 1
									If gfnIESClass(ShortBound, LongBound, VerticalAngle, OnAxisCd, True) Then
										eySts = "N.A."
										LongClass = "N.A."
									End If
								End If
							End If
						End If
					End If
				End If
			End If
		End If
		' The type is copied out only at the end, so the early exit above leaves IESClass as
		' already set to "N.A.".
		IESClass = eySts
	End Sub
	''' <summary>
	''' Splits total flux into a downward part (0–90) and an upward part (90–180) and classes the
	''' luminaire by its downward fraction. The result is also stored in gstCIEType.
	''' </summary>
	Public Sub gsbReportDataIndoor(ByRef CIEType As String)
		Dim TotalLumens As Single
		Dim H As Short
		Dim HprimeStart As Integer
		Dim HprimeStop As Integer
		Dim V As Integer
		Dim VprimeStart As Integer
		Dim VprimeStop As Integer
		Dim LumensPerBeltMidValue As Single
		Dim CandelaMedian As Single
		Dim LumensPerBelt() As Single
		Dim BeltsUp As Short
		Dim LumensPerBeltMid() As Single
		Dim BeltIncrement As Single
		Dim FormerSumLumensPerBelt() As Single
		Dim MaxBoundPhiV As Single
		Dim UpTotal As Single
		Dim DownTotal As Single
		Dim LowerPercToOne As Single
		Dim UpperPercToOne As Single

		' Both the early exit and the normal path write gstCIEType, so the global always matches
		' the last returned value.
		If ginPhotoType = 2 Or gsnTotalLumens = -1 Then ' Distribution not point, or total lumens of -1
			CIEType = "N.A."
			gstCIEType = CIEType
			Exit Sub
		End If

		TotalLumens = gsnTotalLumens

		' calculate lumens from -90 to 0 and 0 to 90
		' ------------------------------------------
		DownTotal = 0
		UpTotal = 0
		' There are two belts, with upper limits 90 and 180 held in LumensPerBeltMid(1) and (2).
		' Index 0 of each array is left at its default 0, and the subtraction later relies on
		' that.
		BeltsUp = 2
		ReDim LumensPerBelt(BeltsUp)
		ReDim LumensPerBeltMid(BeltsUp)
		MaxBoundPhiV = 90
		BeltIncrement = 90

		For V = 1 To BeltsUp
			LumensPerBeltMid(V) = MaxBoundPhiV
			MaxBoundPhiV = MaxBoundPhiV + BeltIncrement
		Next V

		' For a single plane, each vertical segment's zonal factor 2π(cos a2 - cos a1) is
		' multiplied by the average of its two end candela and halved. Abs makes the sign of the
		' cosine difference irrelevant.
		VprimeStart = ginNumberofVertAngles - 1
		If ginNumberofHorAngles = 1 Then
			For V = 1 To VprimeStart
				LumensPerBeltMidValue = (System.Math.Cos((gsnVertAngles(V + 1) * agiRadians)) - System.Math.Cos((gsnVertAngles(V) * agiRadians))) * 2 * agiPI
				CandelaMedian = (gdbCandela(1, V) + gdbCandela(1, V + 1)) / 2
				For H = 1 To BeltsUp
					' A segment counts toward a belt only if it lies wholly below that belt's
					' limit, so belt 2 (180) also collects every segment of belt 1. The sums are
					' cumulative at this point.
					If gsnVertAngles(V) < LumensPerBeltMid(H) And gsnVertAngles(V + 1) <= LumensPerBeltMid(H) Then
						LumensPerBelt(H) = LumensPerBelt(H) + System.Math.Abs(LumensPerBeltMidValue * CandelaMedian / 2)
					End If
				Next H
			Next V


		Else

			HprimeStop = ginNumberofHorAngles - 1

			VprimeStop = ginNumberofVertAngles - 1
			For HprimeStart = 1 To HprimeStop
				For VprimeStart = 1 To VprimeStop
					LumensPerBeltMidValue = (System.Math.Cos((gsnVertAngles(VprimeStart + 1) * agiRadians)) - System.Math.Cos((gsnVertAngles(VprimeStart) * agiRadians))) * 2 * agiPI

					' For multiple planes, the zonal factor is scaled by the plane gap divided by
					' the last horizontal angle, so each cell takes its share of the measured
					' span. The cell's intensity is the average of its four corners.
					LumensPerBeltMidValue = LumensPerBeltMidValue / (gsnHorAngles(ginNumberofHorAngles) / (gsnHorAngles(HprimeStart + 1) - gsnHorAngles(HprimeStart)))

					CandelaMedian = (gdbCandela(HprimeStart, VprimeStart) + gdbCandela(HprimeStart, VprimeStart + 1) + gdbCandela(HprimeStart + 1, VprimeStart) + gdbCandela(HprimeStart + 1, VprimeStart + 1)) / 4

					For H = 1 To BeltsUp
						If gsnVertAngles(VprimeStart) < LumensPerBeltMid(H) And gsnVertAngles(VprimeStart + 1) <= LumensPerBeltMid(H) Then
							LumensPerBelt(H) = LumensPerBelt(H) + System.Math.Abs(LumensPerBeltMidValue * CandelaMedian)
						End If
					Next H
				Next VprimeStart
			Next HprimeStart
		End If

		' A copy of the cumulative sums is needed because LumensPerBelt is overwritten in the next
		' loop. Subtracting the copy of belt V - 1 turns the cumulative totals into per-belt flux.
		ReDim FormerSumLumensPerBelt(BeltsUp)
		For V = 1 To BeltsUp
			FormerSumLumensPerBelt(V) = LumensPerBelt(V)
		Next V
		For V = 1 To BeltsUp
			' Example: belt 1 collects 800 and belt 2 collects 1000 in total. The result is 800
			' down and 1000 - 800 = 200 up. Each belt is rounded with precision 0.
			LumensPerBelt(V) = gfnRoundOverloadS(LumensPerBelt(V) - FormerSumLumensPerBelt(V - 1), 0)
			If LumensPerBeltMid(V) <= 90 Then
				DownTotal = DownTotal + LumensPerBelt(V)
			Else
				UpTotal = UpTotal + LumensPerBelt(V)
			End If
		Next V

		' If both totals are zero, LowerPercToOne stays 0 and the luminaire is classed as
		' indirect.
		LowerPercToOne = DownTotal + UpTotal
		If LowerPercToOne > 0 Then
			LowerPercToOne = DownTotal / LowerPercToOne
			UpperPercToOne = UpTotal / (DownTotal + UpTotal)
		End If

		' The downward fraction is compared with 0.9, 0.6, 0.4 and 0.1 in turn. Example: 800 down
		' and 200 up gives 0.8, which is semi-direct.
		If LowerPercToOne >= 0.9 Then
			CIEType = agiCIETypeDirect
		ElseIf LowerPercToOne >= 0.6 Then
			CIEType = agiCIETypeSemiDirect
		ElseIf LowerPercToOne >= 0.4 Then
			CIEType = agiCIETypeGeneralDiffuse
		ElseIf LowerPercToOne >= 0.1 Then
			CIEType = agiCIETypeSemiIndirect
		Else
			CIEType = agiCIETypeIndirect
		End If
		gstCIEType = CIEType
	End Sub
	''' <summary>
	''' Computes a specific index from the candela at 80 and 88 degrees in the 270 plane, the flash
	''' area and ColorConst. It then adds average luminance, mounting height and count per km to get
	''' the glare mark.
	''' </summary>
	Public Sub gsbCalcGlareMark(ByRef FlashArea As Single, ByRef ColorConst As Single, ByRef LumAvg As Single, ByRef NoPerKm As Short, ByRef SpecificLumIndex As Single, ByRef GlareMark As Single)

		'   Procedure:  gsbCalcGlareMark
		'   Input:      Flash Area,Color Constant,Avg Luminance,Number per Km, Specific Luminance Index
		'   Output:     Specific Luminance Index,Glare Mark
		'  Returns:    N/A
		'   Description:Calculates the glare mark for the background.

		Dim HighValue As Double
		Dim LowValue As Double
		Dim FirstCalcValue As Double
		Dim Ln1 As Double
		Dim Ln2 As Double
		Dim DefaultAngle As Single
		Dim DefaultSecAngle As Single

		' If any input used as a divisor or logarithm argument is zero, the sub returns at once
		' and both ByRef outputs keep the caller's values.
		If FlashArea = 0 Or gdbLumZ = 0 Or NoPerKm = 0 Or LumAvg = 0 Then
			Exit Sub
		End If

		'Set Working variables
		DefaultAngle = 80
		DefaultSecAngle = 270
		' Both intensities are read with gfnCandelaValue in the 270 plane, at vertical angles 80
		' and 88.
		HighValue = gfnCandelaValue(DefaultAngle, DefaultSecAngle) 'Find Cd at 80 degrees
		DefaultAngle = 88
		DefaultSecAngle = 270
		LowValue = gfnCandelaValue(DefaultAngle, DefaultSecAngle) 'Find Cd at 88 degrees
		' The 88 degree value is floored at 1 so the ratio stays finite, and the ratio is kept
		' between 1 and 50, so its log is never negative under the square root below.
		If LowValue < 1 Then LowValue = 1
		FirstCalcValue = HighValue / LowValue
		If FirstCalcValue > 50 Then FirstCalcValue = 50
		If FirstCalcValue < 1 Then FirstCalcValue = 1

		' With HighValue at 0 or below, its log term is dropped. The ratio term is already clamped
		' to 1–50, so its guard never triggers after the clamp.
		If HighValue <= 0 Then 'Natural log must be of a number greater than zero
			Ln1 = 0
		Else
			Ln1 = System.Math.Log(HighValue)
		End If
		If FirstCalcValue <= 0 Then 'Natural log must be of a number greater than zero
			Ln2 = 0
		Else
			Ln2 = System.Math.Log(FirstCalcValue)
		End If

		'Calculations
		SpecificLumIndex = -3.31 * Ln1 + 1.3 * System.Math.Sqrt(Ln2 / 0.434295) - 0.08 * Ln2 + 1.29 * (System.Math.Log(FlashArea))
		' The bracketed sum is built from natural logs, and multiplying by 0.434295 converts it to
		' base 10 before 13.84 and the color constant are added.
		SpecificLumIndex = 13.84 + 0.434295 * SpecificLumIndex + ColorConst 'Note: Constant 0.434295 is 1 / natural log of 10
		' The glare mark adds 0.434295 × (0.97 ln L + 4.41 ln h - 1.46 ln p) to the specific
		' index, which is the same base-10 conversion.
		GlareMark = 0.97 * (System.Math.Log(LumAvg)) + 4.41 * System.Math.Log(gdbLumZ) - 1.46 * (System.Math.Log(NoPerKm))
		GlareMark = SpecificLumIndex + 0.434295 * GlareMark

	End Sub
	''' <summary>
	''' Returns the veiling term for one observer–luminaire pair. It rotates the plan coordinates by
	''' GridOrient, measures the angle between the luminaire and the line of sight, and applies
	''' either a CIE30 θ² form or a K-factor power law. Several locals are reused for different
	''' quantities along the way.
	''' </summary>
	Public Function gfnCalcRoadVeilLum(ByRef PtX As Double, ByRef PtY As Double, ByRef PtZ As Double, ByRef ObsX As Double, ByRef ObsY As Double, ByRef ObsZ As Double, ByRef Ev As Single, ByRef GridOrient As Single, ByRef KFactor As Single, ByRef CutoffAngle As Single, ByRef CIE30 As Boolean, ByRef AngleCheck As Boolean) As Single

		Dim CBP As Single
		Dim PointInProfile As Boolean
		Dim RcWZRadE As Double
		Dim RcWXRadE As Double
		Dim NewYO As Double
		Dim NewXO As Double
		Dim NewYP As Double
		Dim NewXP As Double
		Dim NewYL As Double
		Dim NewXL As Double
		Dim ldbCBLA As Double
		Dim ldbCBLO As Double
		Dim ldbCBOP As Double
		Dim ldbCBDP As Double
		Dim ldbCBLF As Double
		Dim ldbCBLFPr As Single
		Dim Cd As Single

		'Set conversions for new orientation
		' Fix rotation problem for UP KFactor grid
		If (GridOrient) <> 0 Then
			' Every plan point is turned by the same 2D rotation by GridOrient. That makes X the
			' viewing direction and Y the lateral offset in the rotated grid.
			RcWZRadE = System.Math.Cos(GridOrient * agiRadians)
			RcWXRadE = System.Math.Sin(GridOrient * agiRadians)

			'Re-calculate values for new orientation
			NewXL = gdbLumX * RcWZRadE + gdbLumY * -RcWXRadE
			NewYL = gdbLumX * RcWXRadE + gdbLumY * RcWZRadE
			NewXO = ObsX * RcWZRadE + ObsY * -RcWXRadE
			NewYO = ObsX * RcWXRadE + ObsY * RcWZRadE
			NewXP = PtX * RcWZRadE + PtY * -RcWXRadE
			NewYP = PtX * RcWXRadE + PtY * RcWZRadE
		Else
			NewXL = gdbLumX
			NewYL = gdbLumY
			NewXO = ObsX
			NewYO = ObsY
			NewXP = PtX
			NewYP = PtY
		End If
		' The lateral offset is combined with the luminaire's height above the observer to give
		' the offset from the line of sight. Point Z does not take part.
		ldbCBLA = NewYL - NewYP
		ldbCBOP = gdbLumZ - ObsZ
		ldbCBDP = System.Math.Sqrt((ldbCBLA * ldbCBLA) + (ldbCBOP * ldbCBOP))
		ldbCBLO = NewXO - NewXL
		' An observer at the same X as the luminaire would divide by zero in the arctangent, so
		' the function returns its default of 0.
		If ldbCBLO = 0 Then Exit Function
		ldbCBLF = System.Math.Abs(ldbCBLO)
		' Find Angle of View (Cut Off Angle)
		ldbCBLFPr = System.Math.Atan((ldbCBDP) / ldbCBLF)
		' ldbCBLFPr keeps the angle in radians for the CIE30 formula, and CBP holds it in degrees.
		CBP = ldbCBLFPr * agiDegrees

		' When the lateral offset rounds to zero, the angle is nudged by 1 degree: down if the
		' luminaire is not above the observer, up otherwise. A result at or below 0 then falls out
		' of the profile test.
		If gfnRoundSysResOverloadD(ldbCBLA) = 0 Then
			If gdbLumZ <= ObsZ Then
				CBP = CBP - 1
			Else
				CBP = CBP + 1
			End If
		End If

		Cd = 0
		PointInProfile = False
		' With AngleCheck set, only angles from 1.5 to 60 degrees count. Otherwise any positive
		' angle does.
		If AngleCheck = True Then
			If CBP >= 1.5 And CBP <= 60 Then
				PointInProfile = True
			End If
		Else
			If CBP > 0 Then
				PointInProfile = True
			End If
		End If
		If PointInProfile = True Then
			' ldbCBLO is reused here for the elevation angle of the luminaire above the observer.
			' Only luminaires at or below CutoffAngle contribute.
			If ((NewXO - NewXL <> 0) And (ldbCBLFPr <> 0)) Then
				'Determine Cutofff Angle CutoffAngle in calcs
				ldbCBLO = System.Math.Atan((gdbLumZ - ObsZ) / (System.Math.Abs(NewXO - NewXL))) * agiDegrees
				If ldbCBLO <= CutoffAngle Then
					' The exponent is 2 from 2 degrees upward. Below that it grows as 2.3 -
					' 0.7·log10(θ). Example: θ = 1.5 gives 2.3 - 0.7·0.176 ≈ 2.18.
					If CBP < 2 Then
						ldbCBLA = 2.3 - 0.7 * (System.Math.Log(CBP) / System.Math.Log(10))
					Else
						ldbCBLA = 2
					End If
					ldbCBLF = CBP ^ ldbCBLA
					If ldbCBLF <> 0 Then
						' CIE30 ignores KFactor and the exponent and divides by the square of the
						' angle in radians. The other branch divides KFactor·Ev by θ in degrees
						' raised to the exponent.
						If CIE30 = True Then
							Cd = 0.003 * Ev / (ldbCBLFPr * ldbCBLFPr)
						Else
							Cd = KFactor * Ev / ldbCBLF
						End If
					End If
				End If
			End If
		End If

		' Every path that skips a contribution leaves Cd at 0.
		gfnCalcRoadVeilLum = Cd

	End Function
	''' <summary>
	''' Computes the plan orientation, tilt and length of the vector from point 1 to point 2.
	''' Orientation is measured from +X toward +Y in the range 0 up to 360. Tilt is 0 when point 1
	''' is straight above point 2, 90 when the two are level and 180 when point 1 is straight below.
	''' </summary>
	Public Sub gsbCalcOrientTilt(ByRef ldbX1 As Double, ByRef ldbY1 As Double, ByRef ldbZ1 As Double, ByRef ldbX2 As Double, ByRef ldbY2 As Double, ByRef ldbZ2 As Double, ByRef lsnVectorOrientDeg As Single, ByRef lsnVectorOrientRad As Single, ByRef lsnVectorTilt As Single, ByRef lsnVectorLength As Single, Optional ByRef NoRounding As Boolean = False)

		'   Module:     Module1.vb
		'   Procedure:  gsbCalcOrientTilt
		'   Input:      ldbX1 to ldbZ2
		'   Output:     lsnVectorOrientDeg to lsnVectorLength
		'  Returns:    N/A
		'   Calls:      gfnRoundSysResOverloadS()
		'   Description:Calculates orientation, tilt and length of baseline given two points.

		'---Working Variables----
		Dim ldbAngle As Double
		Dim ldbDX As Double
		Dim ldbDY As Double

		'--- Compute length ---
		ldbDX = ldbX2 - ldbX1
		ldbDY = ldbY2 - ldbY1
		' DZ is point 1 minus point 2, which is the reverse of DX and DY. Tilt therefore measures
		' from straight down as seen from point 1.
		Dim ldbDZ As Double = ldbZ1 - ldbZ2
		lsnVectorLength = System.Math.Sqrt((ldbDX * ldbDX) + (ldbDY * ldbDY) + (ldbDZ * ldbDZ))

		'--- Compute Orientation ---
		If ldbDY = 0 Then 'Parallel to X
			' A zero-length plan vector falls into this branch and gets orientation 0.
			If ldbDX >= 0 Then 'pointing right
				lsnVectorOrientDeg = 0
			Else    'pointing left
				lsnVectorOrientDeg = 180
			End If
		ElseIf ldbDX = 0 Then   'parallel to Y
			If ldbDY > 0 Then 'pointing up
				lsnVectorOrientDeg = 90
			Else    'pointing down
				lsnVectorOrientDeg = 270
			End If
		Else 'Diagonal
			' Atan only covers ±90, so the sign of DX picks the half-plane. Example: DX = 1, DY =
			' 1 gives 360 + 45 = 405, folded to 45 below. DX = -1, DY = 1 gives 180 - 45 = 135. DX
			' = 1, DY = -1 gives 315.
			ldbAngle = System.Math.Atan(ldbDY / ldbDX) * agiDegrees
			If ldbDX > 0 Then
				lsnVectorOrientDeg = 360 + ldbAngle
			Else
				lsnVectorOrientDeg = 180 + ldbAngle
			End If
		End If

		' The rounded value is tested so that something like 359.9999 that rounds to 360 folds to
		' 0. The radian value is derived after the fold so the two stay consistent.
		If gfnRoundSysResOverloadS(lsnVectorOrientDeg) >= 360 Then lsnVectorOrientDeg = gfnRoundSysResOverloadS(lsnVectorOrientDeg) - 360
		lsnVectorOrientRad = lsnVectorOrientDeg * agiRadians

		'--- Compute Tilt ---
		If ldbDZ = 0 Then
			' Level points get tilt 90 before the vertical case is checked. That means two
			' identical points report tilt 90, not 0.
			lsnVectorTilt = 90
		ElseIf ldbDX = 0 And ldbDY = 0 Then
			If ldbDZ > 0 Then
				lsnVectorTilt = 0
			Else
				lsnVectorTilt = 180
			End If
		Else
			' A negative arctangent means point 1 is below point 2, and adding 180 moves it into
			' the 90–180 range. Example: horizontal 1 and DZ = -1 gives -45 + 180 = 135.
			ldbAngle = System.Math.Atan(System.Math.Sqrt(ldbDX * ldbDX + ldbDY * ldbDY) / ldbDZ) * agiDegrees
			If ldbAngle < 0 Then ldbAngle = 180 + ldbAngle
			lsnVectorTilt = ldbAngle
		End If

		' With NoRounding left False, all four outputs are rounded with gfnRoundSysResOverloadS.
		' Callers comparing exact angles should pass True.
		If NoRounding = False Then
			'--- Rounding of Results ---
			lsnVectorOrientDeg = gfnRoundSysResOverloadS(lsnVectorOrientDeg)
			lsnVectorOrientRad = gfnRoundSysResOverloadS(lsnVectorOrientRad)
			lsnVectorTilt = gfnRoundSysResOverloadS(lsnVectorTilt)
			lsnVectorLength = gfnRoundSysResOverloadS(lsnVectorLength)
		End If

	End Sub

End Module
