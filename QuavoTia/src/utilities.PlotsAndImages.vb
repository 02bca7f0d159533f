' Builds line-segment and label lists for three kinds of light-distribution plot, then renders
' line lists to a BMP byte array. Segments go into parallel ByRef arrays (PlotX1/PlotY1 start,
' PlotX2/PlotY2 end, PlotColor) through gsbAddPlotLine and gsbAddLCSLines, and labels go into
' parallel label arrays through gsbAddPlotLabel. These caller-owned arrays are the only state the
' routines share. PlotTypeBCartesian reads the global angle tables and candela lookup, while
' PlotPolarLCS and PlotLCSData share one polar geometry derived from PlotSize and PlotOffset.
' BuildPlotImage reads the same array layout from index 1 upward and flips Y so plot coordinates
' grow upward.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Drawing.Imaging

Partial Public Class utilities
	Implements IDisposable


    ''' <summary>
    ''' Traces candela against one angle axis (Axis 0 uses the horizontal angle table with vertical
    ''' angle 0, otherwise the vertical table with horizontal angle 0), joining consecutive points
    ''' into segments and placing at most one label. X is the signed angle scaled so 180 degrees
    ''' spans PlotSize. Y is candela lifted by a margin and scaled so MaxCD lands exactly at
    ''' PlotSize.
    ''' </summary>
    Public Sub PlotTypeBCartesian(ByRef PlotSize As Single, ByRef Axis As Short, ByRef AxisColor As Integer, ByRef PlotX1() As Single, ByRef PlotY1() As Single, ByRef PlotX2() As Single, ByRef PlotY2() As Single, ByRef PlotColor() As Integer, ByRef InclLabels As Boolean, ByRef LabelColor As Integer, ByRef LabelFontFlag As Integer, ByRef LabelStr As String, ByRef MaxCD As Double, ByRef PlotLabel() As String, ByRef PlotLabelX() As Single, ByRef PlotLabelY() As Single, ByRef PlotLabelColor() As Integer, ByRef PlotLabelFontFlag() As Integer)
        Dim First As Boolean
        Dim TempCD As Double
        Dim Angle As Short
        Dim AngleIndex As Short
        Dim StartAngle As Short
        Dim LoopStart, LoopEnd As Short
        Dim Angle1, Angle2 As Single
        Dim Bal1, Bal2 As Single
        Dim LblColor As Integer
        Dim LblAngle As Single
        Dim MaxPlotSize As Short = 4
        Dim ZeroX, ZeroY, YVal1, _
            XDelta, YDelta, XPrev, YPrev, BigDelta As Single
        Dim YZero As Single
        Dim XVal1 As Single

        ' The margin is MaxCD/16. With PlotSize 360 and MaxCD 1600, BigDelta is 100, XVal1 is 2
        ' and YVal1 is 360/1700, so candela 0 plots at about 21.2, candela 1600 at 360, and angle
        ' -45 at x = -90.
        BigDelta = MaxCD / MaxPlotSize / 4
        XDelta = -PlotSize / 2
        YDelta = PlotSize / 2
        XPrev = 0
        YZero = PlotSize
        XVal1 = PlotSize / 180
        YVal1 = PlotSize / (MaxCD + BigDelta)
        If Axis = 0 Then 'Horiz Cartesian plot
            ' When the table does not start at -90, the curve is mirrored: the loop runs from -N
            ' to N and negative indices plot the negated angle of the same table entry.
            If gsnHorAngles(1) <> -90 Then
                StartAngle = -ginNumberofHorAngles
            Else
                StartAngle = 1
            End If
            LoopStart = StartAngle
            LoopEnd = ginNumberofHorAngles
            Angle2 = 0
            First = False
            For Angle = LoopStart To LoopEnd
                ' Changing the loop variable here means -1 and 0 are never visited. With N = 4 the
                ' sequence is -4, -3, -2, 1, 2, 3, 4, so index 1 appears once, unnegated, between
                ' the mirrored and direct halves.
                If Angle = -1 Then Angle = 1
                AngleIndex = Math.Abs(Angle)
                Angle1 = gsnHorAngles(AngleIndex)
                If Angle < 0 Then Angle1 = -Angle1
                LblAngle = Angle1
                ' The candela for the (horizontal, vertical) pair comes back in TempCD, which
                ' gsbGetCDValue must set.
                Call gsbGetCDValue(Angle1, Angle2, TempCD)
                ZeroX = LblAngle               'save the raw angle
                ZeroY = TempCD       'save the raw Y value
                Bal1 = ZeroX * XVal1        'adjust the raw angle for plot size
                Bal2 = (ZeroY + BigDelta) * YVal1 'ADJ RAW CD FOR PLOT SIZE
                ' The first visited point only seeds XPrev/YPrev, so N mirrored points plus N
                ' direct points give one segment fewer than points.
                If Angle > StartAngle Then
                    Call gsbAddPlotLine(AxisColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, XPrev, YPrev, Bal1, Bal2)
                End If
                XPrev = Bal1                'SAVE ADJ ANGLE
                YPrev = Bal2                'SAVE ADJ CD
                If (InclLabels = True And First = False) Then
                    ' The label goes on the first point whose signed angle exceeds 20 degrees, and
                    ' First stops any further labels. A LabelColor of -1 means reuse the axis
                    ' colour.
                    If (ZeroX > 20) Then
                        If LabelColor = -1 Then LblColor = AxisColor Else LblColor = LabelColor
                        Call gsbAddPlotLabel(LblColor, LabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, XPrev, YPrev, LabelStr)
                        First = True
                    End If
                End If
            Next Angle
        Else 'Vert Cartesian Direction
            ' Same mirroring rule as the horizontal branch, applied to the vertical angle table.
            If gsnVertAngles(1) <> -90 Then
                StartAngle = -ginNumberofVertAngles
            Else
                StartAngle = 1
            End If
            LoopStart = StartAngle
            LoopEnd = ginNumberofVertAngles
            Angle1 = 0
            First = False
            For Angle = LoopStart To LoopEnd
                If Angle = -1 Then Angle = 1
                ' Angle2 briefly holds the table index before being replaced by the angle stored
                ' there.
                Angle2 = CShort(Math.Abs(Angle))
                Angle2 = gsnVertAngles(Angle2)
                If Angle < 0 Then Angle2 = -Angle2
                ZeroX = Angle2              'raw angle
                LblAngle = Angle2
                ' Horizontal angle stays 0, so this walks the vertical plane.
                Call gsbGetCDValue(Angle1, Angle2, TempCD)
                ZeroY = TempCD
                Bal1 = ZeroX * XVal1        'ADJ RAW ANGLE FOR PLOT SIZ
                Bal2 = (ZeroY + BigDelta) * YVal1 'ADJ RAW CD FOR PLOT SIZE
                If Angle > StartAngle Then
                    Call gsbAddPlotLine(AxisColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, XPrev, YPrev, Bal1, Bal2)
                End If
                XPrev = Bal1                'SAVE ADJ ANGLE
                YPrev = Bal2                'SAVE ADJ CD
                If (InclLabels = True And First = False) Then
                    ' In the vertical plot the label threshold is -30 degrees instead of 20, so it
                    ' lands on the first point above -30.
                    If (ZeroX > -30) Then
                        If LabelColor = -1 Then LblColor = AxisColor Else LblColor = LabelColor
                        Call gsbAddPlotLabel(LblColor, LabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, XPrev, YPrev, LabelStr)
                        First = True
                    End If
                End If
            Next Angle
        End If
    End Sub

    ''' <summary>
    ''' Draws the polar background: an optional square border, two crossing lines, eight zone
    ''' spokes, concentric rings, ring value labels, fixed angle labels and optional type and zone
    ''' captions. It shares its centre and radius formulas with PlotLCSData so the zone wedges line
    ''' up with this grid.
    ''' </summary>
    Public Sub PlotPolarLCS(ByRef PlotSize As Single, ByRef PlotOffset As Single, ByRef NumberPolarRings As Short, ByRef LCSDataType As Short, ByRef MaxLCSValue As Single, ByRef LineColor As Integer, ByRef InclBorder As Boolean, ByRef PlotX1() As Single, ByRef PlotY1() As Single, ByRef PlotX2() As Single, ByRef PlotY2() As Single, ByRef PlotColor() As Integer, ByRef InclGraphLabels As Boolean, ByRef GraphLabelColor As Integer, ByRef GraphLabelFontFlag As Integer, ByRef InclZoneLabels As Boolean, ByRef ZoneLabelColor As Integer, ByRef ZoneLabelFontFlag As Integer, ByRef InclDataTypeLabel As Boolean, ByRef DataTypeLabelColor As Integer, ByRef DataTypeLabelFontFlag As Integer, ByRef PlotLabel() As String, ByRef PlotLabelX() As Single, ByRef PlotLabelY() As Single, ByRef PlotLabelColor() As Integer, ByRef PlotLabelFontFlag() As Integer)
        Dim Bal1, Bal2 As Single
        Dim Angle As Single
        Dim I As Integer
        Dim J As Short
        Dim XStart01, XStart02, XStart03, XStart04, YStart01, YStart02, YStart04 As Single
        Dim YStart04A As Single
        Dim LblStr As String
        Dim XEnd01, YEnd01 As Single
        Dim XMax, YMax, XEnd04 As Single
        Dim BigDelta, TempYVal, Delta01 As Single

        ' Both lists are shrunk to one element before anything is added. Index 0 is never drawn by
        ' BuildPlotImage.
        ReDim PlotX1(0)
        ReDim PlotLabel(0)

        YStart04A = 0  'Start location of 0 on An Y axis
        YMax = PlotSize

        YStart02 = 0 'Start location of 0 on An X axis
        XMax = PlotSize

        XStart02 = PlotOffset 'Start location of 0 on a Y axis
        XEnd04 = PlotSize - PlotOffset
        XStart04 = PlotOffset

        YStart04 = PlotSize - PlotOffset

        ' XStart01 is the outer radius, not a position. It is unused here, but PlotLCSData passes
        ' the same value as its radius.
        XStart01 = (XEnd04 - XStart02) / 2
        ' The centre is PlotSize/2 on both axes, independent of PlotOffset. With PlotSize 600 and
        ' PlotOffset 50 it is (300, 300) with outer radius 250.
        XStart03 = (YMax - YStart04A) / 2   'X value for plot center

        YStart01 = (XMax - YStart02) / 2 'Y value for plot center

        ' This is the ring spacing, the outer radius divided by the ring count. In the example
        ' above, 5 rings gives 50, so ring 5 reaches the outer radius of 250.
        BigDelta = (XEnd04 - XStart02) / NumberPolarRings / 2

        TempYVal = BigDelta * NumberPolarRings

        'Call draw the border lines
        If InclBorder = True Then
            ' YEnd01/XEnd01 are passed as the x/y of each segment's start. The four calls walk
            ' (0,0), (PlotSize,0), (PlotSize,PlotSize), (0,PlotSize) and back to (0,0), each new
            ' start taken from the previous end.
            YEnd01 = YStart04A
            XEnd01 = YStart02
            Bal1 = YMax
            Bal2 = YStart02
            Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, YEnd01, XEnd01, Bal1, Bal2)
            YEnd01 = Bal1
            XEnd01 = Bal2
            Bal1 = YMax
            Bal2 = XMax
            Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, YEnd01, XEnd01, Bal1, Bal2)
            YEnd01 = Bal1
            XEnd01 = Bal2
            Bal1 = YStart04A
            Bal2 = XMax
            Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, YEnd01, XEnd01, Bal1, Bal2)
            YEnd01 = Bal1
            XEnd01 = Bal2
            Bal1 = YStart04A
            Bal2 = YStart02
            Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, YEnd01, XEnd01, Bal1, Bal2)
        End If

        'draw crossing lines
        YEnd01 = XStart02
        ' The horizontal line spans PlotOffset to PlotSize-PlotOffset at the centre height, and
        ' the next call draws the matching vertical line.
        XEnd01 = XStart03
        Bal1 = XEnd04
        Bal2 = YStart01
        Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, YEnd01, XEnd01, Bal1, Bal2)
        YEnd01 = XStart03
        XEnd01 = XStart04
        Bal1 = XStart03
        Bal2 = YStart04
        Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, YEnd01, XEnd01, Bal1, Bal2)

        'build angle lines first, last angle first
        Delta01 = (XEnd04 - XStart02) / 2
        ' Each spoke starts one unit from the centre and runs out to Delta01, the outer ring. The
        ' eight angles equal the PlotLCSData zone boundaries 100, 260, 280, 300, 330, 30, 60 and 80
        ' shifted by -90°. Under the same shift,
        ' the crossing lines sit at 90, 180, 270 and 0/360.
        Angle = 10 * agiRadians
        ' Degrees are multiplied by agiRadians before Cos and Sin. Each spoke starts at unit
        ' distance from the centre and ends at the outer radius Delta01.
        YEnd01 = XStart03 + Cos(Angle)
        XEnd01 = YStart01 + Sin(Angle)

        Bal1 = XStart03 + (Cos(Angle) * Delta01)
        Bal2 = YStart01 + (Sin(Angle) * Delta01)
        Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, YEnd01, XEnd01, Bal1, Bal2)

        Angle = 170 * agiRadians
        YEnd01 = XStart03 + Cos(Angle)
        XEnd01 = YStart01 + Sin(Angle)

        Bal1 = XStart03 + (Cos(Angle) * Delta01)
        Bal2 = YStart01 + (Sin(Angle) * Delta01)
        Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, YEnd01, XEnd01, Bal1, Bal2)

        Angle = 190 * agiRadians
        YEnd01 = XStart03 + Cos(Angle)
        XEnd01 = YStart01 + Sin(Angle)

        Bal1 = XStart03 + (Cos(Angle) * Delta01)
        Bal2 = YStart01 + (Sin(Angle) * Delta01)
        Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, YEnd01, XEnd01, Bal1, Bal2)

        Angle = 210 * agiRadians
        YEnd01 = XStart03 + Cos(Angle)
        XEnd01 = YStart01 + Sin(Angle)

        Bal1 = XStart03 + (Cos(Angle) * Delta01)
        Bal2 = YStart01 + (Sin(Angle) * Delta01)
        Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, YEnd01, XEnd01, Bal1, Bal2)

        Angle = 240 * agiRadians
        YEnd01 = XStart03 + Cos(Angle)
        XEnd01 = YStart01 + Sin(Angle)

        Bal1 = XStart03 + (Cos(Angle) * Delta01)
        Bal2 = YStart01 + (Sin(Angle) * Delta01)
        Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, YEnd01, XEnd01, Bal1, Bal2)

        Angle = 300 * agiRadians
        YEnd01 = XStart03 + Cos(Angle)
        XEnd01 = YStart01 + Sin(Angle)

        Bal1 = XStart03 + (Cos(Angle) * Delta01)
        Bal2 = YStart01 + (Sin(Angle) * Delta01)
        Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, YEnd01, XEnd01, Bal1, Bal2)

        Angle = 330 * agiRadians
        YEnd01 = XStart03 + Cos(Angle)
        XEnd01 = YStart01 + Sin(Angle)

        Bal1 = XStart03 + (Cos(Angle) * Delta01)
        Bal2 = YStart01 + (Sin(Angle) * Delta01)
        Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, YEnd01, XEnd01, Bal1, Bal2)

        Angle = 350 * agiRadians
        YEnd01 = XStart03 + Cos(Angle)
        XEnd01 = YStart01 + Sin(Angle)

        Bal1 = XStart03 + (Cos(Angle) * Delta01)
        Bal2 = YStart01 + (Sin(Angle) * Delta01)
        Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, YEnd01, XEnd01, Bal1, Bal2)

        'now build rings
        For I = 1 To NumberPolarRings
            ' Each ring is a 36-sided polygon: J steps 0 to 360 by 10, giving 37 points, and the J
            ' = 0 point only seeds the first chord. The last point coincides with the first, which
            ' closes the ring.
            J = 0
            Do
                Angle = J * agiRadians
                Bal1 = (BigDelta * I * Cos(Angle)) + XStart03
                Bal2 = (BigDelta * I * Sin(Angle)) + YStart01
                If J > 0 Then
                    Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, YEnd01, XEnd01, Bal1, Bal2)
                End If
                YEnd01 = Bal1
                XEnd01 = Bal2
                J = J + 10
            Loop Until J > 360
        Next I

        If InclGraphLabels = True Then
            For I = 1 To NumberPolarRings
                YEnd01 = XStart03
                XEnd01 = YStart01 + (BigDelta * I)
                LblStr = gfnRoundOverloadS(MaxLCSValue * (I / NumberPolarRings), 0)
                ' Any nonzero data type gets a percent suffix, matching the two percentage
                ' captions below.
                If LCSDataType <> 0 Then LblStr = LblStr & "%"
                Call gsbAddPlotLabel(GraphLabelColor, GraphLabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, YEnd01, XEnd01, LblStr)
            Next I

            ' Angle labels are placed at fixed unit offsets from the centre and PlotOffset, not
            ' scaled by PlotSize. Plus offsets put one set right of centre and minus offsets put
            ' the mirror set on the left, with 0 at the bottom and 90 at both ends of the
            ' horizontal line.
            YEnd01 = XStart03 - 10
            XEnd01 = XStart04
            LblStr = "0"
            Call gsbAddPlotLabel(GraphLabelColor, GraphLabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, YEnd01, XEnd01, LblStr)
            YEnd01 = XStart03 + 220
            XEnd01 = XStart04 + 50
            LblStr = "30"
            Call gsbAddPlotLabel(GraphLabelColor, GraphLabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, YEnd01, XEnd01, LblStr)

            YEnd01 = XStart03 + 400
            XEnd01 = XStart04 + 230
            LblStr = "60"
            Call gsbAddPlotLabel(GraphLabelColor, GraphLabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, YEnd01, XEnd01, LblStr)

            YEnd01 = XStart03 + 435
            XEnd01 = XStart04 + 380
            LblStr = "80"
            Call gsbAddPlotLabel(GraphLabelColor, GraphLabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, YEnd01, XEnd01, LblStr)

            YEnd01 = XEnd04
            XEnd01 = YStart01 + 10
            LblStr = "90"
            Call gsbAddPlotLabel(GraphLabelColor, GraphLabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, YEnd01, XEnd01, LblStr)

            YEnd01 = XStart03 + 420
            XEnd01 = XStart04 + 560
            LblStr = "100"
            Call gsbAddPlotLabel(GraphLabelColor, GraphLabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, YEnd01, XEnd01, LblStr)

            YEnd01 = XStart03 - 250
            XEnd01 = XStart04 + 50
            LblStr = "30"
            Call gsbAddPlotLabel(GraphLabelColor, GraphLabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, YEnd01, XEnd01, LblStr)

            YEnd01 = XStart03 - 440
            XEnd01 = XStart04 + 230
            LblStr = "60"
            Call gsbAddPlotLabel(GraphLabelColor, GraphLabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, YEnd01, XEnd01, LblStr)

            YEnd01 = XStart03 - 485
            XEnd01 = XStart04 + 380
            LblStr = "80"
            Call gsbAddPlotLabel(GraphLabelColor, GraphLabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, YEnd01, XEnd01, LblStr)

            YEnd01 = YStart04A + 5
            XEnd01 = YStart01 + 10
            LblStr = "90"
            Call gsbAddPlotLabel(GraphLabelColor, GraphLabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, YEnd01, XEnd01, LblStr)

            YEnd01 = XStart03 - 500
            XEnd01 = XStart04 + 560
            LblStr = "100"
            Call gsbAddPlotLabel(GraphLabelColor, GraphLabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, YEnd01, XEnd01, LblStr)
        End If

        If InclDataTypeLabel = True Then
            YEnd01 = YStart04A + 20
            XEnd01 = XMax - 10
            ' Only 0, 1 and 2 set a caption. Any other value leaves LblStr holding whatever it
            ' last held, either the final angle label or nothing.
            Select Case LCSDataType
                Case 0
                    LblStr = "Luminaire Lumens"
                Case 1
                    LblStr = "% Luminaire Lumens"
                Case 2
                    LblStr = "% Lamp Lumens"

            End Select
            Call gsbAddPlotLabel(DataTypeLabelColor, DataTypeLabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, YEnd01, XEnd01, LblStr)
        End If

        ' "Front" goes near the bottom right, "Back" near the bottom left, and "Uplight" at the
        ' top edge left of centre.
        If InclZoneLabels = True Then
            YEnd01 = XEnd04 - 100
            XEnd01 = XStart04 + 5
            LblStr = "Front"
            Call gsbAddPlotLabel(ZoneLabelColor, ZoneLabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, YEnd01, XEnd01, LblStr)
            YEnd01 = YStart04A + 20
            XEnd01 = XStart04 + 5
            LblStr = "Back"
            Call gsbAddPlotLabel(ZoneLabelColor, ZoneLabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, YEnd01, XEnd01, LblStr)
            YEnd01 = XStart03 - 60
            XEnd01 = XMax
            LblStr = "Uplight"
            Call gsbAddPlotLabel(ZoneLabelColor, ZoneLabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, YEnd01, XEnd01, LblStr)
        End If
    End Sub

	''' <summary>
	''' Draws one wedge per zone around the same centre as PlotPolarLCS. Each gsbAddLCSLines call
	''' gets a start and end angle, the centre, the outer radius, MaxLCSValue and the zone's value
	''' and colour. The eleven calls cover 0 to 360 degrees without gaps or overlap.
	''' </summary>
	Public Sub PlotLCSData(ByRef PlotSize As Single, ByRef PlotOffset As Single, ByRef NumberPolarRings As Short, ByRef LCSDataType As Short, ByRef MaxLCSValue As Single, ByRef Fl As Single, ByRef FLColor As Integer, ByRef FM As Single, ByRef FMColor As Integer, ByRef FH As Single, ByRef FHColor As Integer, ByRef FVH As Single, ByRef FVHColor As Integer, ByRef UL As Single, ByRef ULColor As Integer, ByRef UH As Single, ByRef UHColor As Integer, ByRef BVH As Single, ByRef BVHColor As Integer, ByRef BH As Single, ByRef BHColor As Integer, ByRef BM As Single, ByRef BMColor As Integer, ByRef BL As Single, ByRef BLColor As Integer, ByRef PlotX1() As Single, ByRef PlotY1() As Single, ByRef PlotX2() As Single, ByRef PlotY2() As Single, ByRef PlotColor() As Integer)
		Dim StartAngle, EndAngle As Single
		Dim Value1 As Single
		Dim LineColor As Integer
		Dim XStart01, XStart02, XStart03, XStart04, YStart01, YStart02, YStart04 As Single
		Dim YStart04A As Single
		Dim TempYMax, TempXMax, Delta04, BigDelta, TempYVal As Single
		
		ReDim PlotX1(0)
		
		YStart04A = 0 'Start location of 0 on An Y axis
		TempYMax = PlotSize
		
		YStart02 = 0 'Start location of 0 on An X axis
		TempXMax = PlotSize
		
		XStart02 = PlotOffset 'Start location of 0 on a Y axis
		Delta04 = PlotSize - PlotOffset
		XStart04 = PlotOffset
		
		YStart04 = PlotSize - PlotOffset
		
		' This is the outer radius, (PlotSize - 2*PlotOffset)/2, which is passed to every
		' gsbAddLCSLines call below.
		XStart01 = (Delta04 - XStart02) / 2
		XStart03 = (TempYMax - YStart04A) / 2 'X value for plot center
		
		YStart01 = (TempXMax - YStart02) / 2 'Y value for plot center
		
		BigDelta = (Delta04 - XStart02) / NumberPolarRings / 2
		
		
		TempYVal = BigDelta * NumberPolarRings

		' Ranges 0 to 90 take the four forward values, 90 to 270 the uplight values, and 270 to
		' 360 the four back values.
		StartAngle = 0
		EndAngle = 30
		Value1 = Fl
		LineColor = FLColor
		Call gsbAddLCSLines(StartAngle, EndAngle, XStart03, YStart01, XStart01, MaxLCSValue, Value1, LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor)
		
		StartAngle = 30
		EndAngle = 60
		Value1 = FM
		LineColor = FMColor
		Call gsbAddLCSLines(StartAngle, EndAngle, XStart03, YStart01, XStart01, MaxLCSValue, Value1, LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor)
		
		StartAngle = 60
		EndAngle = 80
		Value1 = FH
		LineColor = FHColor
		Call gsbAddLCSLines(StartAngle, EndAngle, XStart03, YStart01, XStart01, MaxLCSValue, Value1, LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor)
		
		StartAngle = 80
		EndAngle = 90
		Value1 = FVH
		LineColor = FVHColor
		Call gsbAddLCSLines(StartAngle, EndAngle, XStart03, YStart01, XStart01, MaxLCSValue, Value1, LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor)
		
		StartAngle = 90
		EndAngle = 100
		Value1 = UL
		LineColor = ULColor
		' UL is drawn twice, from 90 to 100 here and from 260 to 270 further down, on either side
		' of the UH sector.
		Call gsbAddLCSLines(StartAngle, EndAngle, XStart03, YStart01, XStart01, MaxLCSValue, Value1, LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor)
		
		StartAngle = 100
		EndAngle = 260
		Value1 = UH
		LineColor = UHColor
		Call gsbAddLCSLines(StartAngle, EndAngle, XStart03, YStart01, XStart01, MaxLCSValue, Value1, LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor)
		
		StartAngle = 260
		EndAngle = 270
		Value1 = UL
		LineColor = ULColor
		Call gsbAddLCSLines(StartAngle, EndAngle, XStart03, YStart01, XStart01, MaxLCSValue, Value1, LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor)
		
		StartAngle = 270
		EndAngle = 280
		Value1 = BVH
		LineColor = BVHColor
		Call gsbAddLCSLines(StartAngle, EndAngle, XStart03, YStart01, XStart01, MaxLCSValue, Value1, LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor)
		
		StartAngle = 280
		EndAngle = 300
		Value1 = BH
		LineColor = BHColor
		Call gsbAddLCSLines(StartAngle, EndAngle, XStart03, YStart01, XStart01, MaxLCSValue, Value1, LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor)
		
		StartAngle = 300
		EndAngle = 330
		Value1 = BM
		LineColor = BMColor
		Call gsbAddLCSLines(StartAngle, EndAngle, XStart03, YStart01, XStart01, MaxLCSValue, Value1, LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor)
		
		StartAngle = 330
		EndAngle = 360
		Value1 = BL
		LineColor = BLColor
		Call gsbAddLCSLines(StartAngle, EndAngle, XStart03, YStart01, XStart01, MaxLCSValue, Value1, LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor)
		
	End Sub

    ''' <summary>
    ''' Forwards every argument unchanged to gsbCombinePhotoData.
    ''' </summary>
    Public Sub CombinePhotoData(ByRef NewCandlePW() As Double, ByRef LatConvert As String, ByRef VertConvert As String, ByRef ConvertType As Short, ByRef TestDistance As Single, ByRef RelativeX() As Double, ByRef RelativeY() As Double, ByRef RelativeZ() As Double, ByRef RelativeOrient() As Single, ByRef Tilt() As Single, ByRef Roll() As Single, ByRef Spin() As Single, ByRef Factor() As Single, ByRef CutOffAngle() As Single)
        Call gsbCombinePhotoData(NewCandlePW, LatConvert, VertConvert, ConvertType, TestDistance, RelativeX, RelativeY, RelativeZ, RelativeOrient, Tilt, Roll, Spin, Factor, CutOffAngle)
    End Sub
    ''' <summary>
    ''' Renders a line list as a square BMP and returns its encoded bytes. The loop bound comes from
    ''' PlotX1, so the other four arrays must be at least as long. If only index 0 exists, the
    ''' result is a plain white image.
    ''' </summary>
    Public Function BuildPlotImage(ByRef ImageSize As Integer, ByRef PlotX1() As Single, ByRef PlotY1() As Single, ByRef PlotX2() As Single, ByRef PlotY2() As Single, ByRef PlotColor() As Integer) As Byte()
        Dim penColor As System.Drawing.Color
        Dim bitmapGraphic As Object
        Dim myGraphic As Drawing.Graphics

        ' The bitmap is held in an Object variable, so it is passed to BmptoByte and disposed
        ' through late binding under Option Strict Off.
        bitmapGraphic = New Bitmap(ImageSize, ImageSize, PixelFormat.Format32bppArgb)
        myGraphic = Drawing.Graphics.FromImage(bitmapGraphic)
        myGraphic.Clear(Color.White)

        ' Index 0 is skipped, matching the lists that the plotting routines start with ReDim (0).
        For I As Long = 1 To UBound(PlotX1)
            ' The integer colour is read as a Win32 colour value, red in the low byte.
            penColor = Drawing.ColorTranslator.FromWin32(PlotColor(I))
            Dim linePen As New Pen(penColor)
            ' Subtracting from ImageSize flips the Y axis, so plot y = 0 lands on the bottom pixel
            ' row and larger values go up.
            myGraphic.DrawLine(linePen, PlotX1(I), ImageSize - PlotY1(I), PlotX2(I), ImageSize - PlotY2(I))
            linePen.Dispose()
        Next
        myGraphic.Dispose()

        ' The Graphics is released before the bitmap is encoded, and the bitmap only after its
        ' bytes have been taken.
        BuildPlotImage = BmptoByte(bitmapGraphic)
        bitmapGraphic.Dispose()

    End Function
    ''' <summary>
    ''' Encodes the bitmap as BMP into a memory stream and returns a copy of the stream's contents.
    ''' </summary>
    Public Function BmptoByte(ByVal _bitmap As Bitmap) As Byte()
        Dim ms As New System.IO.MemoryStream
        Dim tmp() As Byte
        _bitmap.Save(ms, ImageFormat.Bmp)    'or bmp or jpeg .ico etc...
        ' ToArray copies the whole stream regardless of its current position, so no rewind is
        ' needed after Save.
        tmp = ms.ToArray()
        ms.Flush()
        Return tmp
    End Function

#Region " IDisposable Support "
	' Do not change or add Overridable to these methods.
	' Put cleanup code in Dispose(ByVal disposing As Boolean).
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		' The branch is empty, so the only effect of either Dispose overload is to set the flag.
		If Not Me.disposedValue Then
		End If
		Me.disposedValue = True
	End Sub
	
	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
		Dispose(True)
		' Finalization is suppressed after cleanup so the object is not finalized again later.
		GC.SuppressFinalize(Me)
	End Sub
#End Region
	
End Class
