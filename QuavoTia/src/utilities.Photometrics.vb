Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Math
Imports System.Drawing

Imports System.Runtime.InteropServices

Partial Public Class utilities

#Region "Photometrics Procedures"

    ' **************************************************************************************************
    ''' <summary>
    ''' Convert a goniometric data to a horizontal lamp axis.
    ''' </summary>
    ''' <param name="ConvertType">in integer; defines the type of conversion (vert-2-horz vs horz-2-vert)</param>
    ''' <param name="HorConvert">in long; type of horizontal data  in original photometric and  converted photometric</param>
    ''' <param name="VertConvert">in long; type of vertical data in original photometric and  converted photometric</param>
    ''' <param name="LumOrientAdder">in Single; optional: angle (deg) to be added to the LUMINAIRE Orientation </param>
    ''' <param name="LumTiltAdder">in Single; optional: angle (deg) to be added to the LUMINAIRE Tilt </param>
    ''' <param name="LumRollAdder">in Single; optional: angle (deg) to be added to the LUMINAIRE Roll </param>
    ''' <param name="LumSpinAdder">in Single; optional: angle (deg) to be added to the LUMINAIRE Spin </param>
    ''' 
    ''' <remarks>
    ''' This subroutine will convert the data from one to another coordinate system. 
    ''' It is used mainly to transfer to the horizontal lamp axis for geometrical (ray path) optical analysis
    ''' </remarks>
    Public Sub ConvertPhotoData(ByRef ConvertType As Short, _
                                ByRef HorConvert As String, _
                                ByRef VertConvert As String, _
                                Optional ByRef LumOrientAdder As Single = 0.0F, _
                                Optional ByRef LumTiltAdder As Single = 0.0F, _
                                Optional ByRef LumRollAdder As Single = 0.0F, _
                                Optional ByRef LumSpinAdder As Single = 0.0F)

        ' The callee takes the horizontal and vertical types first and the conversion type third,
        ' unlike this method's own parameter order. Every argument is passed by reference, so any
        ' change the callee makes reaches the caller's variables.
        gsbConvertPhotoFile(HorConvert, _
                       VertConvert, _
                       ConvertType, _
                       LumOrientAdder, _
                       LumTiltAdder, _
                       LumRollAdder, _
                       LumSpinAdder)

    End Sub

    ' **************************************************************************************************
    ''' <summary>
    ''' Calculates the angle (deg) between the angle formed between the observer-point and lighting vector 
    ''' </summary>
    ''' <param name="ObsX">in double; the global X value of the observer coordinate</param>
    ''' <param name="ObsY">in double; the global Y value of the observer coordinate</param>
    ''' <param name="ObsZ">in double; the global Z value of the observer coordinate</param>
    ''' <param name="PtX">in double; the global X value of the point  coordinate</param>
    ''' <param name="PtY">in double; the global Y value of the point  coordinate</param>
    ''' <param name="PtZ">in double; the global Z value of the point  coordinate</param>
    ''' <param name="LumX">in double; the global X value of the vector coordinate</param>
    ''' <param name="LumY">in double; the global Y value of the point  coordinate</param>
    ''' <param name="LumZ">in double; the global Z value of the point  coordinate</param>
    ''' <remarks>
    ''' Calculates the angle (deg) between the angle formed between the observer-point and lighting vector 
    ''' using the dot product methodology. The lighting vector and orientation vectors are assumed to have been calculated and lie on the same 0,0,0 origin  
    ''' </remarks>
    Public Function CalcAngleBetween(ByRef ObsX As Double, _
                                      ByRef ObsY As Double, _
                                      ByRef ObsZ As Double, _
                                      ByRef PtX As Double, _
                                      ByRef PtY As Double, _
                                      ByRef PtZ As Double, _
                                      ByRef LumX As Double, _
                                      ByRef LumY As Double, _
                                      ByRef LumZ As Double) As Double

        ' The arguments are forwarded unchanged and in the same order: observer, point, then the
        ' lighting vector.
        CalcAngleBetween = gfnAngleBetween(ObsX, _
                                            ObsY, _
                                            ObsZ, _
                                            PtX, _
                                            PtY, _
                                            PtZ, _
                                            LumX, _
                                            LumY, _
                                            LumZ)
    End Function

    ''' <summary>
    ''' <para>Creates a data structure for use in calculating rsults to be dumped to a file</para>
    ''' </summary>
    ''' <param name="RTableFolder">Input; string; filename of the R Table file name to load</param>
    ''' <param name="RTable">Input; String; type of R table to create</param>
    ''' <param name="ActQVal">Input; number; optional; Q value to use if classification is Q."</param>
    ''' <returns>true if R table values were successfully created and loaded; otherwise false</returns>
    ''' <remarks>
    ''' <para>This function uses the ANSI and CIE R tables.  They can be created at designated sampling range and type.</para>
    ''' <para>If the R table is a ANSI Q value, then the user has the option to create a specified Q value.  
    ''' If the Q value requested is not within that allowed by the table, then the closes end Q value is used.</para>
    ''' </remarks>
    Public Function LoadRTable(ByRef RTableFolder As String, _
                               ByRef RTable As String, _
                               ByRef ActQVal As Single) As Boolean

        ' errNum, q and r are only passed to gsbRValue. They are never read here, and any values
        ' they receive are dropped when the function returns.
        Dim errNum As Double
        Dim ErrRtn As Short
        Dim i As Integer
        Dim q As Single
        Dim r As Single

        Dim RtbFile As String
        ' The table file name is the RTable text up to its first space. If there is no space, the
        ' whole text is used. For example, RTable "R3 sample" gives "R3".
        RtbFile = RTable
        ' The loop stops at the first space it finds, so shortening RtbFile while the loop still
        ' counts to Len(RTable) never indexes past the shortened text.
        For i = 1 To Len(RTable) 'get the filename from the RTable portion
            If Mid(RtbFile, i, 1) = " " Then
                RtbFile = Left(RtbFile, i - 1)
                Exit For
            End If
        Next
        ' No separator is inserted between folder and name, so RTableFolder must end with one. For
        ' example, a folder "rtb\" with name "R3" gives "rtb\R3.rtb".
        RtbFile = RTableFolder & RtbFile & ".rtb"

        ' ErrRtn is cleared first, so only a nonzero value left by gsbRValue counts as failure.
        ErrRtn = 0
        gsbRValue(ErrRtn, q, r, errNum, RtbFile, ActQVal)
        If ErrRtn <> 0 Then 'no R table installed
            Return False
        End If

        ' True means only that gsbRValue left ErrRtn at 0.
        Return True

    End Function

    ' **************************************************************************************************
    ''' <summary>
    ''' Calculates the intensity (cd) that is incident to the plane of the area (floor) 
    ''' </summary>
    ''' <param name="Exitance">in double; the exitance (footlamberts; FL) on the surface of the zone</param>
    ''' <param name="ZoneSize">in double; the side size of the square zone</param>
    ''' <param name="PtX">in double; the global X value of the point  coordinate</param>
    ''' <param name="PtY">in double; the global Y value of the point  coordinate</param>
    ''' <param name="PtZ">in double; the global Z value of the point  coordinate</param>
    ''' <param name="ZoneX">in double; the global X value of the zone (center) coordinate</param>
    ''' <param name="ZoneY">in double; the global Y value of the zone (center) coordinate</param>
    ''' <param name="ZoneZ">in double; the global Z value of the zone (center) coordinate</param>
    ''' <param name="ZoneNx">in double; the global X value of the zone normal vector</param>
    ''' <param name="ZoneNy">in double; the global Y value of the zone normal vector</param>
    ''' <param name="ZoneNz">in double; the global Z value of the zone normal vector</param>
    ''' <remarks>
    ''' Calculates the intesity (cd) that is incident to the plane of the area (floor)   
    ''' </remarks>
    Public Function CalcZoneIntensity(ByRef Exitance As Double, _
                                       ByRef ZoneSize As Double, _
                                       ByRef ZoneX As Double, _
                                       ByRef ZoneY As Double, _
                                       ByRef ZoneZ As Double, _
                                       ByRef PtX As Double, _
                                       ByRef PtY As Double, _
                                       ByRef PtZ As Double, _
                                       ByRef ZoneNx As Double, _
                                       ByRef ZoneNy As Double, _
                                       ByRef ZoneNz As Double) As Double

        Dim ZoneAngle As Double

        ZoneAngle = gfnAngleBetween(ZoneX, _
                                    ZoneY, _
                                    ZoneZ, _
                                    PtX, _
                                    PtY, _
                                    PtZ, _
                                    ZoneX + ZoneNx, _
                                    ZoneY + ZoneNy, _
                                    ZoneZ + ZoneNz)

        ' A diffuse surface of exitance M has luminance M / pi, and luminance times area times the
        ' cosine of the view angle gives intensity. For
        ' example, 31.4159 FL on a 2 by 2 zone viewed at 60 degrees gives 10 * 4 * 0.5 = 20 cd.
        ' Past 90 degrees the cosine is negative, and so is the result.
        CalcZoneIntensity = Exitance / agiPI * (ZoneSize * ZoneSize) * Cos(ZoneAngle * agiRadians)

    End Function

    ''' <summary>
    ''' <para>6.8 Backward Ray-Trace from the Photometric Orientation; Floor of Photometric Solid Angle</para>
    ''' <para>calculates Ptx Point no Cos Correction from the LightPhotometricOrientation  to the floor of the photometric solid angle of an area source </para>
    ''' <para>point analysis and returns Ptx/Pt value</para>
    ''' </summary>
    ''' <param name="PtX">Input; Double; Point X coordinate</param>
    ''' <param name="PtY">Input; Double; Point Y coordinate</param>
    ''' <param name="PtZ">Input; Double; Point Z coordinate</param>
    ''' <param name="MtrOrient">Input; Single; luminaire orientation</param>
    ''' <param name="MtrTilt">Input; Single; luminaire tilt</param>
    ''' <param name="CandelaValue">Input; Double; optional; candela value</param>
    ''' <param name="CdValSet">Input; Boolean; optional; candela value supplied and set to true by caller</param>
    ''' <param name="NoRounding">Input; Boolean; optional; no rounding of results</param>
    ''' <returns>Ptx/Pt</returns>
    ''' <remarks>
    ''' <para>PhotoMtrOrient should equal LightPhotometricOrientation.</para>
    ''' <para>If setting the candela (cd) value from this procedure please:</para>
    ''' <para>  Set CdValSet = True - this overrides the candela calculation from this procedure</para>
    ''' <para>  Set the cd value to CandelaValue</para>
    ''' <para>This allows the user to pass the value to the next sub or function using this procedure in the calculation sequence.</para>
    ''' </remarks>
    Public Function CalcPtxPtNoCosCorrection(ByRef PtX As Double, _
                                             ByRef PtY As Double, _
                                             ByRef PtZ As Double, _
                                             ByRef MtrOrient As Single, _
                                             ByRef MtrTilt As Single, _
                                             Optional ByRef CandelaValue As Double = 0.0, _
                                             Optional ByRef CdValSet As Boolean = False, _
                                             Optional ByRef NoRounding As Boolean = False) As Single

        ' CandelaValue and CdValSet are passed by reference, so a candela value the callee assigns
        ' is visible to the caller. That is what lets the next step in a calculation sequence
        ' reuse it with CdValSet True.
        CalcPtxPtNoCosCorrection = gfnCalcPtxPtNoCosCorrection(PtX, _
                                                               PtY, _
                                                               PtZ, _
                                                               MtrOrient, _
                                                               MtrTilt, _
                                                               CandelaValue, _
                                                               CdValSet, _
                                                               NoRounding)

    End Function

    ''' <summary>
    ''' <para>6.10 Backward Ray-Trace from the Photometric Orientation; Top Hemisphere of Photometric Solid Angle</para>
    ''' <para>calculates PtxPt from the LightPhotometricOrientation to the top hemisphere of the photometric solid angle of an area source point </para>
    ''' <para>analysis and returns Ptx/Pt value</para>
    ''' </summary>
    ''' <param name="PtX">Input; Double; Point X coordinate</param>
    ''' <param name="PtY">Input; Double; Point Y coordinate</param>
    ''' <param name="PtZ">Input; Double; Point Z coordinate</param>
    ''' <param name="MtrOrient">Input; Single; luminaire orientation</param>
    ''' <param name="MtrTilt">Input; Single; luminaire tilt</param>
    ''' <param name="CandelaValue">Input; Double; optional; candela value</param>
    ''' <param name="CdValSet">Input; Boolean; optional; candela value supplied and set to true by caller</param>
    ''' <param name="NoRounding">Input; Boolean; optional; no rounding of results</param>
    ''' <returns>Ptx/Pt</returns>
    ''' <remarks>
    ''' <para>PhotoMtrOrient should equal LightPhotometricOrientation.</para>
    ''' <para>If setting the candela (cd) value from this procedure please:</para>
    ''' <para>  Set CdValSet = True - this overrides the candela calculation from this procedure</para>
    ''' <para>  Set the cd value to CandelaValue</para>
    ''' <para>This allows the user to pass the value to the next sub or function using this procedure in the calculation sequence.</para>
    ''' </remarks>
    Public Function CalcPtxPtHemiIllum(ByRef PtX As Double, _
                                       ByRef PtY As Double, _
                                       ByRef PtZ As Double, _
                                       ByRef MtrOrient As Single, _
                                       ByRef MtrTilt As Single, _
                                       Optional ByRef CandelaValue As Double = 0.0, _
                                       Optional ByRef CdValSet As Boolean = False, _
                                       Optional ByRef NoRounding As Boolean = False) As Single


        ' Same by-reference passing as CalcPtxPtNoCosCorrection. A CandelaValue set by the callee
        ' carries back to the caller.
        CalcPtxPtHemiIllum = gfnCalcPtxPtHemiIllum(PtX, _
                                                   PtY, _
                                                   PtZ, _
                                                   MtrOrient, _
                                                   MtrTilt, _
                                                   CandelaValue, _
                                                   CdValSet, _
                                                   NoRounding)
    End Function

    ''' <summary>
    ''' <para>6.9 Backward Ray-Trace from the Photometric Orientation; Top Hemisphere of Photometric Solid Angle</para>
    ''' <para>calculates PtxPt from the LightPhotometricOrientation to the top hemisphere of the photometric solid angle of an area source point </para>
    ''' <para>analysis and returns Ptx/Pt value</para>
    ''' </summary>
    ''' <param name="PtX">Input; Double; Point X coordinate</param>
    ''' <param name="PtY">Input; Double; Point Y coordinate</param>
    ''' <param name="PtZ">Input; Double; Point Z coordinate</param>
    ''' <param name="MtrOrient">Input; Single; luminaire orientation</param>
    ''' <param name="MtrTilt">Input; Single; luminaire tilt</param>
    ''' <param name="CandelaValue">Input; Double; optional; candela value</param>
    ''' <param name="CdValSet">Input; Boolean; optional; candela value supplied and set to true by caller</param>
    ''' <param name="NoRounding">Input; Boolean; optional; no rounding of results</param>
    ''' <returns>Ptx/Pt</returns>
    ''' <remarks>
    ''' <para>PhotoMtrOrient should equal LightPhotometricOrientation.</para>
    ''' <para>If setting the candela (cd) value from this procedure please:</para>
    ''' <para>  Set CdValSet = True - this overrides the candela calculation from this procedure</para>
    ''' <para>  Set the cd value to CandelaValue</para>
    ''' <para>This allows the user to pass the value to the next sub or function using this procedure in the calculation sequence.</para>
    ''' </remarks>
    Public Function CalcPtxPtSemiIllum(ByRef PtX As Double, _
                                       ByRef PtY As Double, _
                                       ByRef PtZ As Double, _
                                       ByRef MtrOrient As Single, _
                                       ByRef MtrTilt As Single, _
                                       Optional ByRef CandelaValue As Double = 0.0, _
                                       Optional ByRef CdValSet As Boolean = False, _
                                       Optional ByRef NoRounding As Boolean = False) As Single


        ' Same by-reference passing as CalcPtxPtNoCosCorrection. A CandelaValue set by the callee
        ' carries back to the caller.
        CalcPtxPtSemiIllum = gfnCalcPtxPtSemiIllum(PtX, _
                                                   PtY, _
                                                   PtZ, _
                                                   MtrOrient, _
                                                   MtrTilt, _
                                                   CandelaValue, _
                                                   CdValSet, _
                                                   NoRounding)

    End Function

    ''' <summary>
    ''' <para>Plots a polar diagram for Type A photometric data for single or multiple light sources.  </para>
    ''' <para>If plotting multiple light sources, then the maximum candela (MaxCd) value should be calculated for the entire group and used for all light sources.  </para>
    ''' <para>Also, the same number of polar plot rings (NumberPolarRings) should be used for all light sources in order to have a consistant diagram.</para>
    ''' <para>This subroutine assists with "building" the plot data for plotting.  It does not actually plot the result.  </para>
    ''' <para>It creates the plot data to be kept in memory for the plotting subroutine to utilize.</para>
    ''' <para>These are the global plot data procedures that should be used when building plot data.</para>
    ''' <para>The language of plot data portion was built around Visual Basic 6.</para>
    ''' <para></para>
    ''' <para>Global data needs to be set up prior to using this procedure.  Refer to the User Manual for the required initiation steps.</para>
    ''' </summary>
    ''' <param name="PlotSize">Input; single; the size of the plot to be drawn</param>
    ''' <param name="NumberPolarRings">Input; integer; the number of equal radial domains from 0 to MaxCD.  </param>
    ''' <param name="LineColor">Input; integer; the line color for the border and all lines except plot angle lines</param>
    ''' <param name="InclBorder">Input; Boolean; if True, then the border of the photometric data plot is included; otherwise no</param>
    ''' <param name="PlotX1">In/Out; single array; X1 coordinate of the starting point of the line</param>
    ''' <param name="PlotY1">In/Out; single array; Y1 coordinate of the starting point of the line</param>
    ''' <param name="PlotX2">In/Out; single array; X2 coordinate of the ending point of the line</param>
    ''' <param name="PlotY2">In/Out; single array; Y2 coordinate of the ending point of the line</param>
    ''' <param name="PlotColor">In/Out; integer array; the RGB color value for the line</param>
    ''' <param name="InclLabels">Input; Boolean; if True, then the Angle Label data plot is included; otherwise no</param>
    ''' <param name="MaxCD">Input; Double; the maximum candela value in the data (same used for all light sources in a photometric data plot)</param>
    ''' <param name="LabelColor">Input; integer; the RGB color of the label font</param>
    ''' <param name="LabelFontFlag">Input; integer; the part of the font flag describing changes in font (bold, italic, underline) </param>
    ''' <param name="PlotLabel">In/Out; string array; the text to be plotted/printed</param>
    ''' <param name="PlotLabelX">Input; Single; x-coordinate location of the text</param>
    ''' <param name="PlotLabelY">Input; Single; y-coordinate location of the text</param>
    ''' <param name="PlotLabelColor">In;Out; integer; the RGB color of the text to be plotted/printed</param>
    ''' <param name="PlotLabelFontFlag">In/Out; integer; the part of the font flag describing changes in font (bold, italic, underline) </param>
    ''' <remarks>
    ''' <para>The following example sets up the global variables, opens, reads and preps, a photometric data input file and then plots a polar diagram with 10 rings,  </para>
    ''' <para>with a radial spacing of 200, using the maximum candela value for plotting.  The line color is blue, and the labels are green and bold, with no italics or underlining.</para>
    ''' <para></para>
    ''' <para>Functions used in the lines of code - gfnPtToPx - input the number of points to convert to</para>
    ''' <para>                              gfnPxToPt - input the number of pixels to convert to</para>
    ''' <para>                              gfnRoundOverload - inputs the number to round and the Boolean to round to one significant deciman if is less than 20.</para>
    ''' <para>                              gfnGetRgbColor - input the red, green and blue color values, results a single value representing color.</para>
    ''' <para>                              gfnSetFontFlag - input a boolean for bold, italic and underline, result is a short integer flag</para>
    ''' <para>Example</para>
    ''' <para><![CDATA['Visual Basic .NET
    ''' Imports QuavoTia
    '''  
    ''' 'inputs care taken to include enough arrays to place all photometric data in memory.
    ''' 
    ''' Sub LoadPlotData()
    ''' 
    '''     Dim utils As New utilities
    ''' 
    ''' Setup protoemetric data
    '''      Dim File1 As String = "C:\Calc95W\data\TestData[P70_T_P100_V_H180].cib" 'exact start of filename and extension required
    '''      Dim Keyword1(64) As String
    '''      Dim TiltIncl As Boolean 'initial time set to True; if NO tilt angle data then set to Falsbe and enter NO tilt angle data
    '''      Dim LampGeo As Short 'initial time set to 1; if NO tilt angle data then set to 0 and enter NO tilt angle data
    '''      Dim TiltAngles(18) As Single 'position 0 should be set to zero degrees
    '''      Dim TiltFactors(18) As Single 'set to 1 for initial set of data; change in F&S Designer Tool when determining final lamp and add F&S factors
    '''      Dim NumLamps As Short 'number of lamps used in this photometric data test
    '''      Dim LumensPerLamp As Single 'lumens per lamp used in this photometric data test
    '''      Dim Multiplier As Single
    '''      Dim PhotoType As Short 'photometric type 1.C, 2.B or 3.A
    '''      Dim UnitsType As Short 'photometric units type English or SI
    '''      Dim LumWidth As Single 'width in units photometric data taken - must be English (ft) or SI (m)
    '''      Dim LumLength As Single 'length in units photometric data taken - must be English (ft) or SI (m)
    '''      Dim LumHeight As Single 'height in units photometric data taken - must be English (ft) or SI (m)
    '''      Dim BallastFactor As Single
    '''      Dim Watts As Single
    '''      Dim VertAngles(360) As Single 'overdimension as break angles are retrieved from file
    '''      Dim HorAngles(360) As Single 'overdimension as break angles are retrieved from file
    '''      Dim Candela(360, 360) As Double 'overdimension as break angles are retrieved from file
    '''      Dim MaxCD As Double
    '''      Dim MaxCdVertAngle As Single
    '''      Dim MaxCdHorAngle As Single 
    '''      Dim ErrMsg As String
    '''      rtn = utils.InputPhotoFileUniversal(File1, Keyword1, TiltInclude, LampGeo, TiltAngles, TiltFactors, NumLamps, LumensPerLamp, Multiplier, PhotoType, UnitsType, LumWidth, LumLength, LumHeight, BallastFactor, Watts, VertAngles, HorAngles, Candela, MaxCD, MaxCdVertAngle, MaxCdHorAngle, ErrMsg)
    '''      If rtn = False Then Exit Sub 'handle the error as you wish
    ''' 
    ''' Set up plot array variables       
    '''      Dim PlotX1(0) As Single
    '''      Dim PlotY1(0) As Single
    '''      Dim PlotX2(0) As Single
    '''      Dim PlotY2(0) As Single
    '''      Dim PlotColor(0) As Integer
    '''      Dim PlotLabel(0) As String
    '''      Dim PlotLabelX(0) As Single
    '''      Dim PlotLabelY(0) As Single
    '''      Dim PlotLabelColor(0) As Integer
    '''      Dim PlotLabelFontFlag(0) As Integer
    '''
    '''      Dim LineColor As Integer
    '''      Call utils.PlotPolar (PlotSize:=PtToPx(200)
    '''                            , NumberPolarRings:=10 _
    '''                            , LineColor:=GetRgbColor(0, 0, 255) _
    '''                            , InclBorder:=True _
    '''                            , PlotX1:=PlotX1 _
    '''                            , PlotY1:=PlotY1 _
    '''                            , PlotX2:=PlotX2 _
    '''                            , PlotY2:=PlotY2 _
    '''                            , PlotColor:=PlotColor _
    '''                            , InclLabels:=True _
    '''                            , MaxCD:=MaxCD _
    '''                            , LabelColor:=GetRgbColor(0, 255, 0) _
    '''                            , LabelFontFlag:=SetFontFlag(True, False, False) _
    '''                            , PlotLabel:=PlotLabel _
    '''                            , PlotLabelX:=PlotLabelX _
    '''                            , PlotLabelY:=PlotLabelY _
    '''                            , PlotLabelColor:=PlotLabelColor _
    '''                            , PlotLabelFontFlag:=PlotLabelFontFlag)
    ''' 
    ''' 'the arrays are now prepared for plotting procedures
    ''' End Sub
    ''' ]]>
    ''' </para>
    ''' </remarks>
    Public Sub PlotPolar(ByRef PlotSize As Single, _
                         ByRef NumberPolarRings As Short, _
                         ByRef LineColor As Integer, _
                         ByRef InclBorder As Boolean, _
                         ByRef PlotX1() As Single, _
                         ByRef PlotY1() As Single, _
                         ByRef PlotX2() As Single, _
                         ByRef PlotY2() As Single, _
                         ByRef PlotColor() As Integer, _
                         ByRef InclLabels As Boolean, _
                         ByRef MaxCD As Double, _
                         ByRef LabelColor As Integer, _
                         ByRef LabelFontFlag As Integer, _
                         ByRef PlotLabel() As String, _
                         ByRef PlotLabelX() As Single, _
                         ByRef PlotLabelY() As Single, _
                         ByRef PlotLabelColor() As Integer, _
                         ByRef PlotLabelFontFlag() As Integer)

        Dim Angle As Single
        Dim Angle2 As Integer
        Dim Angle3 As Integer
        Dim i As Integer
        Dim RingWidth As Single
        Dim xOrigin As Single
        Dim yOrigin As Single
        Dim X1 As Single
        Dim Y1 As Single
        Dim X2 As Single
        Dim Y2 As Single
        Dim Xmin As Single
        Dim Ymin As Single
        Dim Xmax As Single
        Dim Ymax As Single
        Dim PolarRadius As Single
        Dim RingRadius As Single
        Dim text As String

        Xmin = 0.0
        Xmax = PlotSize 'this should be in PtoPx format
        Ymin = 0.0
        Ymax = PlotSize 'this should be in PtoPx format
        ' Xmin is 0, so the origin is the plot centre, PlotSize / 2. For example, PlotSize 400
        ' puts it at 200.
        xOrigin = (Xmax - Xmin) / 2.0 ' Assume everything is square
        yOrigin = (Ymax - Ymin) / 2.0 ' Assume everything is square

        ' Determine ring width and maximum radius.
        RingWidth = Xmax / NumberPolarRings / 2.0
        PolarRadius = RingWidth * NumberPolarRings

        'Draw axes.
        If InclBorder = True Then 'plot the border of the plot
            X1 = Xmin
            Y1 = Ymin
            X2 = Xmax
            Y2 = Ymin
            Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, X1, Y1, X2, Y2)
            ' Each border side starts where the previous one ended. The four calls run (0,0),
            ' (Xmax,0), (Xmax,Ymax), (0,Ymax) and close back at (0,0).
            X1 = X2
            Y1 = Y2
            X2 = Xmax
            Y2 = Ymax
            Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, X1, Y1, X2, Y2)
            X1 = X2
            Y1 = Y2
            X2 = Xmin
            Y2 = Ymax
            Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, X1, Y1, X2, Y2)
            X1 = X2
            Y1 = Y2
            X2 = Xmin
            Y2 = Ymin
            Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, X1, Y1, X2, Y2)
        End If
        ' The two axes are always added, whether or not the border is.
        X1 = Xmin
        ' xOrigin serves as the y value here. That only works because the plot is square and
        ' xOrigin equals yOrigin.
        Y1 = xOrigin
        X2 = Xmax
        Y2 = yOrigin
        Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, X1, Y1, X2, Y2)
        X1 = xOrigin
        Y1 = Ymin
        X2 = xOrigin
        Y2 = Ymax
        Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, X1, Y1, X2, Y2)

        ' Draw the radial angle lines.
        RingRadius = Xmax / 2.0
        ' Spokes are placed every 10 degrees. 0, 90, 180, 270 and 360 are skipped because the axes
        ' already cover them, leaving 32 spokes.
        For Angle2 = 0 To 360 Step 10
            Angle = Angle2 * agiRadians
            If Not (Angle2 = 0 Or Angle2 = 90 Or Angle2 = 180 Or Angle2 = 270 Or Angle2 = 360) Then 'don't draw zero, 90, 180, 270 or 360 deg angle
                ' Spokes start at the first ring rather than at the origin, so the innermost ring
                ' is left uncluttered.
                X1 = xOrigin + Cos(Angle) * RingWidth
                Y1 = yOrigin + Sin(Angle) * RingWidth
                X2 = xOrigin + Cos(Angle) * RingRadius
                Y2 = yOrigin + Sin(Angle) * RingRadius
                Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, X1, Y1, X2, Y2)
            End If
        Next Angle2

        ' Draw the other circles. (adapted from VB6 Polar Chart Control from Microsoft - CrScript21 program)
        For i = 1 To NumberPolarRings
            ' Draw the circle.
            Angle3 = 0
            ' Each ring is drawn as 36 chords 10 degrees apart. The 0 step only seeds X1 and Y1,
            ' overwriting whatever the spoke loop left there, and the 360 step closes the circle.
            Do While Angle3 <= 360
                Angle = Angle3 * agiRadians
                X2 = RingWidth * i * Cos(Angle) + xOrigin
                Y2 = RingWidth * i * Sin(Angle) + yOrigin
                If Angle3 > 0 Then
                    Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, X1, Y1, X2, Y2)
                End If
                X1 = X2
                Y1 = Y2
                Angle3 = Angle3 + 10
            Loop

            ' Label the circle.
            If InclLabels = True Then
                ' Labels sit on the vertical axis at each ring's radius, one per ring.
                X1 = xOrigin
                Y1 = yOrigin + RingWidth * i
                ' A ring's label is MaxCD scaled by i / NumberPolarRings. For example, MaxCD 2000
                ' with 10 rings labels ring 3 as 600. Str leaves a leading space for positive
                ' numbers, which Trim removes.
                text = Trim(Str(gfnRoundOverloadD(MaxCD * (i / NumberPolarRings), 0)))
                Call gsbAddPlotLabel(LabelColor, LabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, X1, Y1, text)
            End If
        Next i

    End Sub

    ''' <summary>
    ''' <para>Plots Type C photometric data for a single lightsource.</para>
    ''' <para>This subroutine assists with "building" the plot data for plotting.  It does not actually plot the result.  </para>
    ''' <para>It creates the plot data to be kept in memory for the plotting subroutine to utilize.</para>
    ''' <para>These are the global plot data procedures that should be used when building plot data.</para>
    ''' <para>The language of plot data portion was built around Visual Basic 6.</para>
    ''' <para></para>
    ''' <para>Global data needs to be set up prior to using this procedure.  Refer to the User Manual for the required initiation steps.</para>
    ''' </summary>
    ''' <param name="PlotSize">Input; single; the size of the plot to be drawn</param>
    ''' <param name="PlotType">Input; short; if = 0 then lines; if = 1 then curves</param>
    ''' <param name="PlotAngles">Input; single array; acts as datum for photometric data vertical plotting</param>
    ''' <param name="AngleColor">Input; integer array; the RGB color value of each of the plot angle lines</param>
    ''' <param name="PlotX1">In/Out; single array; X1 coordinate of the starting point of the line</param>
    ''' <param name="PlotY1">In/Out; single array; Y1 coordinate of the starting point of the line</param>
    ''' <param name="PlotX2">In/Out; single array; X2 coordinate of the ending point of the line</param>
    ''' <param name="PlotY2">In/Out; single array; Y2 coordinate of the ending point of the line</param>
    ''' <param name="PlotColor">In/Out; integer array; the RGB color value for the line</param>
    ''' <param name="InclLabels">Input; Boolean; if True, then the Angle Label data plot is included; otherwise no</param>
    ''' <param name="LabelColor">Input; integer; the RGB color of the label font</param>
    ''' <param name="LabelFontFlag">Input; integer; the part of the font flag describing changes in font (bold, italic, underline) </param>
    ''' <param name="LabelStr">Input; string array; array of C angle strings (must be 0 to 90 or 0 to 180)</param>
    ''' <param name="MaxCD">Input; Double; the maximum candela value in the data (same used for all light sources in a photometric data plot)</param>
    ''' <param name="PlotLabel">In/Out; string array; the text to be plotted/printed</param>
    ''' <param name="PlotLabelX">Input; Single; x-coordinate location of the text</param>
    ''' <param name="PlotLabelY">Input; Single; y-coordinate location of the text</param>
    ''' <param name="PlotLabelColor">In;Out; integer; the RGB color of the text to be plotted/printed</param>
    ''' <param name="PlotLabelFontFlag">In/Out; integer; the part of the font flag describing changes in font (bold, italic, underline) </param>
    ''' <remarks>
    ''' <para>The following example sets up the global variables, opens, reads and preps, a photometric data input file and then plots a Type C polar diagram with lines,  </para>
    ''' <para>with a radial spacing of 200, using the maximum candela value for plotting.  The line color is blue, and the labels are green and bold, with no italics or underlining.</para>
    ''' <para></para>
    ''' <para>Functions used in the lines of code - gfnPtToPx - input the number of points to convert to</para>
    ''' <para>                              gfnPxToPt - input the number of pixels to convert to</para>
    ''' <para>                              gfnRoundOverload - inputs the number to round and the Boolean to round to one significant deciman if is less than 20.</para>
    ''' <para>                              gfnGetRgbColor - input the red, green and blue color values, results a single value representing color.</para>
    ''' <para>                              gfnSetFontFlag - input a boolean for bold, italic and underline, result is a short integer flag</para>
    ''' <para>Example</para>
    ''' <para><![CDATA['Visual Basic .NET
    ''' Dim errMsg as String
    ''' Imports QuavoTia
    '''  
    ''' 'inputs care taken to include enough arrays to place all photometric data in memory.
    ''' Sub LoadPlotData()
    ''' 
    '''     Dim utils As New utilities
    ''' 
    ''' Setup protoemetric data
    '''      Dim File1 As String = "C:\Calc95W\data\TestDataTypeC.ies" 'exact start of filename and extension required
    '''      Dim Keyword1(64) As String
    '''      Dim TiltIncl As Boolean 'initial time set to True; if NO tilt angle data then set to Falsbe and enter NO tilt angle data
    '''      Dim LampGeo As Short 'initial time set to 1; if NO tilt angle data then set to 0 and enter NO tilt angle data
    '''      Dim TiltAngles(18) As Single 'position 0 should be set to zero degrees
    '''      Dim TiltFactors(18) As Single 'set to 1 for initial set of data; change in F&S Designer Tool when determining final lamp and add F&S factors
    '''      Dim NumLamps As Short 'number of lamps used in this photometric data test
    '''      Dim LumensPerLamp As Single 'lumens per lamp used in this photometric data test
    '''      Dim Multiplier As Single
    '''      Dim PhotoType As Short 'photometric type 1.C, 2.B or 3.A
    '''      Dim UnitsType As Short 'photometric units type English or SI
    '''      Dim LumWidth As Single 'width in units photometric data taken - must be English (ft) or SI (m)
    '''      Dim LumLength As Single 'length in units photometric data taken - must be English (ft) or SI (m)
    '''      Dim LumHeight As Single 'height in units photometric data taken - must be English (ft) or SI (m)
    '''      Dim BallastFactor As Single
    '''      Dim Watts As Single
    '''      Dim VertAngles(360) As Single 'overdimension as break angles are retrieved from file
    '''      Dim HorAngles(360) As Single 'overdimension as break angles are retrieved from file
    '''      Dim Candela(360, 360) As Double 'overdimension as break angles are retrieved from file
    '''      Dim MaxCD As Double
    '''      Dim MaxCdVertAngle As Single
    '''      Dim MaxCdHorAngle As Single 
    '''      Dim ErrMsg As String
    '''      rtn = utils.InputPhotoFileUniversal(File1, Keyword1, TiltInclude, LampGeo, TiltAngles, TiltFactors, NumLamps, LumensPerLamp, Multiplier, PhotoType, UnitsType, LumWidth, LumLength, LumHeight, BallastFactor, Watts, VertAngles, HorAngles, Candela, MaxCD, MaxCdVertAngle, MaxCdHorAngle, ErrMsg)
    '''      If rtn = False Then Exit Sub 'handle the error as you wish
    ''' 
    ''' Set up plot array variables       
    '''      Dim PlotX1(0) As Single
    '''      Dim PlotY1(0) As Single
    '''      Dim PlotX2(0) As Single
    '''      Dim PlotY2(0) As Single
    '''      Dim PlotColor(0) As Integer
    '''      Dim PlotLabel(0) As String
    '''      Dim PlotLabelX(0) As Single
    '''      Dim PlotLabelY(0) As Single
    '''      Dim PlotLabelColor(0) As Integer
    '''      Dim PlotLabelFontFlag(0) As Integer
    '''       ReDim PlotAngles(PlotAngles.Length * 2)
    '''       ReDim AngleColor(AngleColor.Length * 2)
    '''       ReDim LabelStr(PlotAngles.Length)
    '''       For n = 1 To ginNumberOfHorAngles
    '''          PlotAngles(n) = gsnHorAngles(n)
    '''          AngleColor(n) = GetRgbColor(0, 255, 0)
    '''          LabelStr(n) = "Angle - " & Trim(Str(PlotAngles(n)))
    '''       Next n
    ''' 
    '''       Call utils.PlotTypeC(PlotSize:=PtToPx(200) _
    '''                            , PlotType:=0 _
    '''                            , PlotAngles:=PlotAngles _
    '''                            , AngleColor:=AngleColor _
    '''                            , PlotX1:=PlotX1 _
    '''                            , PlotY1:=PlotY1 _
    '''                            , PlotX2:=PlotX2 _
    '''                            , PlotY2:=PlotY2 _
    '''                            , PlotColor:=PlotColor _
    '''                            , InclLabels:=True _
    '''                            , LabelColor:=LabelColor _
    '''                            , LabelFontFlag:=SetFontFlag(True, False, False) _
    '''                            , LabelStr:= LabelStr _
    '''                            , MaxCD:=MaxCD _
    '''                            , PlotLabel:=PlotLabel _
    '''                            , PlotLabelX:=PlotLabelX _
    '''                            , PlotLabelY:=PlotLabelY _
    '''                            , PlotLabelColor:=PlotLabelColor _
    '''                            , PlotLabelFontFlag:=PlotLabelFontFlag)
    ''' 
    ''' 'the arrays are now prepared for plotting procedures
    ''' End Sub
    ''' ]]>
    ''' </para>
    ''' </remarks>
    Public Sub PlotTypeC(ByRef PlotSize As Single, _
                         ByRef PlotType As Short, _
                         ByRef PlotAngles() As Single, _
                         ByRef AngleColor() As Integer, _
                         ByRef PlotX1() As Single, _
                         ByRef PlotY1() As Single, _
                         ByRef PlotX2() As Single, _
                         ByRef PlotY2() As Single, _
                         ByRef PlotColor() As Integer, _
                         ByRef InclLabels As Boolean, _
                         ByRef LabelColor As Integer, _
                         ByRef LabelFontFlag As Integer, _
                         ByRef LabelStr() As String, _
                         ByRef MaxCD As Double, _
                         ByRef PlotLabel() As String, _
                         ByRef PlotLabelX() As Single, _
                         ByRef PlotLabelY() As Single, _
                         ByRef PlotLabelColor() As Integer, _
                         ByRef PlotLabelFontFlag() As Integer)

        Dim TextColor As Integer
        Dim i As Integer
        Dim n As Integer
        Dim iVert As Integer
        Dim HorVal As Single
        Dim PtCd As Double
        Dim NextLabel As Boolean
        Dim nVert As Integer
        Dim nHorFactor As Single
        Dim nCheckDeg As Single
        Dim Incr As Integer
        Dim C0Vert As Single
        Dim RingWidth As Single
        Dim xOrigin As Single
        Dim yOrigin As Single
        Dim Xmin As Single
        Dim Ymin As Single
        Dim Xmax As Single
        Dim Ymax As Single
        Dim ChkHorx1 As Single
        Dim ChkHory1 As Single
        Dim ChkHorx2 As Single
        Dim ChkHory2 As Single
        Dim LabelAngle As Single


        Xmin = 0.0
        Xmax = PlotSize 'this should be in PtoPx format
        Ymin = 0.0
        Ymax = PlotSize 'this should be in PtoPx format
        xOrigin = (Xmax - Xmin) / 2.0 ' Assume everything is square
        yOrigin = (Ymax - Ymin) / 2.0 ' Assume everything is square

        ' Determine ring width.
        RingWidth = Xmax / 2.0

        ' Any PlotType other than 0 takes the curve branch, not only 1.
        If PlotType = 0 Then 'Lines
            ' Only indexes 1 to UBound(PlotAngles) are read, and index 0 is ignored. AngleColor
            ' and LabelStr must reach at least the same upper bound.
            nVert = UBound(PlotAngles)
            ' Each plane produces two lines, itself and the plane 180 degrees away, so the working
            ' arrays hold 2 * nVert entries above index 0.
            Incr = nVert * 2
            Dim PA(Incr) As Single 'lines
            Dim AC(Incr) As Integer
            Dim LS(Incr) As String
            ' Incr is reused as the fill position. After the loop it equals 2 * nVert, which is
            ' the count the drawing loop uses.
            Incr = 0
            For n = 1 To nVert
                Incr = Incr + 1
                PA(Incr) = PlotAngles(n)
                AC(Incr) = AngleColor(n)
                LS(Incr) = LabelStr(n)
                Incr = Incr + 1
                ' The opposite half-plane is wrapped into the 0 to 360 range. For example, plane
                ' 270 gives 450, which becomes 90, and plane 180 gives 360, which becomes 0.
                PA(Incr) = PlotAngles(n) + 180!
                AC(Incr) = AngleColor(n)
                If PA(Incr) >= 360.0 Then
                    PA(Incr) = PA(Incr) - 360.0
                End If
                LS(Incr) = LabelStr(n)
            Next n

            ' Draw the Plot Angle lines.
            For n = 1 To Incr
                ' PA holds each plane at an odd index and its opposite half-plane at the following
                ' even index. NextLabel starts False only on odd n, so each label is placed on the
                ' original plane and never on its +180 partner.
                If (n / 2) <> Int(n / 2) Then
                    NextLabel = False
                Else
                    NextLabel = True
                End If

                C0Vert = PA(n)
                ChkHorx1 = C0Vert
                ' The vertical angles and candela values come from the global photometric data,
                ' not from the arguments. Data must be loaded before this call.
                For i = 1 To ginNumberofVertAngles
                    HorVal = gsnVertAngles(i)
                    PtCd = 0.0
                    ' Plane first, then vertical angle. PtCd is zeroed just before the call, so if
                    ' gsbGetCDValue does not assign it, the point falls at the origin instead of
                    ' reusing the previous angle's value.
                    Call gsbGetCDValue(C0Vert, HorVal, PtCd)


                    nCheckDeg = HorVal * agiRadians
                    ChkHory2 = PtCd * (RingWidth / MaxCD)

                    If ((PA(n) >= 0.0 And PA(n) <= 90.0) Or (PA(n) > 270.0 And PA(n) <= 360.0)) Then 'right side of the TC plot
                        ' Sine gives the sideways offset and cosine the offset along the vertical
                        ' axis. For example, vertical angle 30 at radius 100 is 50 across and 86.6
                        ' along the axis. Planes from 0 to 90 and above 270 go to the right, and
                        ' the rest are mirrored to the left.
                        ChkHorx2 = xOrigin + Sin(nCheckDeg) * ChkHory2
                    Else
                        ChkHorx2 = xOrigin - Sin(nCheckDeg) * ChkHory2
                    End If

                    ' Vertical angle 0 lies on the vertical axis a full radius from the origin
                    ' toward smaller y, and 90 lies on the horizontal axis.
                    ChkHory2 = yOrigin - Cos(nCheckDeg) * ChkHory2

                    ' The first vertical angle only seeds the start point. Segments are added from
                    ' the second angle on, so n vertical angles give n - 1 segments per plane.
                    If i > 1 Then 'start building lines only after i = 2
                        'display Plot Angle lines
                        Call gsbAddPlotLine(AC(n), PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, ChkHorx1, ChkHory1, ChkHorx2, ChkHory2)
                    End If

                    ChkHorx1 = ChkHorx2
                    ChkHory1 = ChkHory2

                    If InclLabels = True And (NextLabel = False) Then
                        If gsnVertAngles(1) = 90 Then
                            ' Used when the vertical data starts at 90. The label threshold is 90
                            ' + n * 10, so planes n = 1, 3 and 5 are labelled past 100, 120 and
                            ' 140 degrees. If no vertical angle exceeds the threshold, that plane
                            ' gets no label.
                            If HorVal > 90 + (n * 10) Then
                                If LabelColor = -1 Then
                                    ' A LabelColor of -1 means the label takes the plane's own
                                    ' line colour. Any other value is used as the colour directly.
                                    TextColor = AC(n)
                                Else
                                    TextColor = LabelColor
                                End If

                                Call gsbAddPlotLabel(TextColor, LabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, ChkHorx1, ChkHory1, LS(n))
                                NextLabel = True
                            End If
                        Else
                            ' Staggers where each plane's label sits so labels of neighbouring
                            ' planes do not overlap. For odd n, Int(n / 2) is (n - 1) / 2, so n =
                            ' 1 gives 20 and stays 20, n = 3 gives 40 then 30, n = 5 gives 60 then
                            ' 50, and n = 7 gives 80 then 70.
                            LabelAngle = (Int(n / 2) + 1) * 20.0
                            If LabelAngle > 20.0 Then LabelAngle = LabelAngle - 10.0

                            If HorVal > LabelAngle Then
                                If LabelColor = -1 Then
                                    TextColor = AC(n)
                                Else
                                    TextColor = LabelColor
                                End If

                                Call gsbAddPlotLabel(TextColor, LabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, ChkHorx1, ChkHory1, LS(n))
                                NextLabel = True
                            End If
                        End If
                    End If
                Next i 'Vert Plot lines
            Next n

        Else 'Type C Curve; need to draw plotangle curves; two loops, 0 to C0 and C0+180 to 360

            ' In the curve branch each plot angle is held fixed as C0Vert, and the curve is traced
            ' across the horizontal angles.
            nVert = UBound(PlotAngles)
            For iVert = 1 To nVert

                NextLabel = False
                C0Vert = PlotAngles(iVert)
                ' The last global horizontal angle selects the symmetry branch below: 0, 90, 180,
                ' 270 or 360. Any other value matches none of the branches, and nothing is added
                ' for this plot angle.
                nHorFactor = gsnHorAngles(ginNumberofHorAngles)
                If nHorFactor = 0 Then 'lighting fixture symmetric about 0 to 360 degrees

                    ' Rotationally symmetric data is sampled every 10 degrees from 0 to 360. That
                    ' is 37 points and 36 segments, and the 360 point closes the curve on the 0
                    ' point.
                    For i = 0 To 360 Step 10
                        HorVal = i
                        nCheckDeg = HorVal
                        PtCd = 0.0
                        ' In this branch the horizontal angle is passed first and the plot angle
                        ' second. The lines branch passes the plane first and the vertical angle
                        ' second, so keep each call's order when editing.
                        Call gsbGetCDValue(HorVal, C0Vert, PtCd)

                        nCheckDeg = nCheckDeg * agiRadians
                        ChkHory2 = PtCd * (RingWidth / MaxCD)

                        ' Here the horizontal angle is the polar angle. 0 lies along +x from the
                        ' origin, and angles increase toward +y.
                        ChkHorx2 = xOrigin + Cos(nCheckDeg) * ChkHory2
                        ChkHory2 = yOrigin + Sin(nCheckDeg) * ChkHory2

                        ' This loop starts at 0, so the guard is i > 0. The loops that read
                        ' gsnHorAngles start at 1 and use i > 1 for the same seeding step.
                        If i > 0 Then
                            'display angle curves
                            Call gsbAddPlotLine(AngleColor(iVert), PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, ChkHorx1, ChkHory1, ChkHorx2, ChkHory2)
                        End If

                        ChkHorx1 = ChkHorx2
                        ChkHory1 = ChkHory2

                        If InclLabels = True And (NextLabel = False) Then
                            ' Each plot angle is labelled at the first horizontal angle past 20 *
                            ' iVert, so curve 1 is labelled past 20 and curve 2 past 40, and
                            ' curves do not share a spot. If 20 * iVert is not below the largest
                            ' horizontal angle, that curve gets no label.
                            If HorVal > 20.0 * iVert Then 'add a label at 40 deg
                                If LabelColor = -1 Then
                                    TextColor = AngleColor(iVert)
                                Else
                                    TextColor = LabelColor
                                End If
                                Call gsbAddPlotLabel(TextColor, LabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, ChkHorx1, ChkHory1, LabelStr(iVert))
                                NextLabel = True
                            End If
                        End If 'InclLabels
                    Next i 'Horizontal angles

                Else 'fixture is only symmetric at 0 and 180 degrees
                    ' Quadrant data is drawn four times: at the data angle, 180 minus it, 180 plus
                    ' it, and 360 minus it. Each pass restarts its own polyline through the i > 1
                    ' guard, so the passes are not joined to one another. Labels are added only on
                    ' the first pass.
                    If nHorFactor = 90 Then 'lighting fixture symmetric about 0 to 90 degrees
                        'easier method to calculate first quadrant;
                        'Rotate the resultant line 90 degs to plot 2nd, 3rd and 4th quadrants (easier mechanic if all vertical angles are in the same quadrant
                        For i = 1 To ginNumberofHorAngles
                            HorVal = gsnHorAngles(i)
                            nCheckDeg = HorVal
                            PtCd = 0.0

                            Call gsbGetCDValue(HorVal, C0Vert, PtCd)
                            nCheckDeg = nCheckDeg * agiRadians
                            ChkHory2 = PtCd * (RingWidth / MaxCD)
                            ChkHorx2 = xOrigin + Cos(nCheckDeg) * ChkHory2
                            ChkHory2 = yOrigin + Sin(nCheckDeg) * ChkHory2
                            If i > 1 Then 'then begin building lines after i = 2
                                'display the 70 deg to 0 deg to 110 deg angle curve
                                Call gsbAddPlotLine(AngleColor(iVert), PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, ChkHorx1, ChkHory1, ChkHorx2, ChkHory2)
                            End If

                            ChkHorx1 = ChkHorx2
                            ChkHory1 = ChkHory2

                            If InclLabels = True And NextLabel = False Then
                                If HorVal > 20.0 * iVert Then 'add a label at 40 deg
                                    If LabelColor = -1 Then
                                        TextColor = AngleColor(iVert)
                                    Else
                                        TextColor = LabelColor
                                    End If
                                    Call gsbAddPlotLabel(TextColor, LabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, ChkHorx1, ChkHory1, LabelStr(iVert))
                                    NextLabel = True
                                End If
                            End If 'InclLabels
                        Next i 'Horizontal angles
                        'rotate the above line, 90 deg
                        For i = 1 To ginNumberofHorAngles 'rotate the above line (starting at 70 deg) by 90 deg (110 deg)
                            HorVal = gsnHorAngles(i)
                            ' Mirrors the quadrant across the vertical axis. For example,
                            ' horizontal angle 30 is drawn at 150 while still using the candela
                            ' value looked up for 30.
                            nCheckDeg = 180.0 - HorVal
                            PtCd = 0.0
                            Call gsbGetCDValue(HorVal, C0Vert, PtCd)
                            nCheckDeg = nCheckDeg * agiRadians
                            ChkHory2 = PtCd * (RingWidth / MaxCD)
                            ChkHorx2 = xOrigin + Cos(nCheckDeg) * ChkHory2
                            ChkHory2 = yOrigin + Sin(nCheckDeg) * ChkHory2
                            If i > 1 Then
                                'display the 70 deg to 0 deg to 110 deg angle curve
                                Call gsbAddPlotLine(AngleColor(iVert), PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, ChkHorx1, ChkHory1, ChkHorx2, ChkHory2)
                            End If
                            ChkHorx1 = ChkHorx2
                            ChkHory1 = ChkHory2
                        Next i
                        'rotate the above line, 180 deg
                        For i = 1 To ginNumberofHorAngles 'rotate the above line (starting at 70 deg) by 180 deg (250 deg)
                            HorVal = gsnHorAngles(i)
                            ' Reflects the quadrant through the origin. For example, 30 is drawn
                            ' at 210 with the candela value of 30.
                            nCheckDeg = HorVal + 180.0
                            PtCd = 0.0
                            Call gsbGetCDValue(HorVal, C0Vert, PtCd)
                            nCheckDeg = nCheckDeg * agiRadians
                            ChkHory2 = PtCd * (RingWidth / MaxCD)
                            ChkHorx2 = xOrigin + Cos(nCheckDeg) * ChkHory2
                            ChkHory2 = yOrigin + Sin(nCheckDeg) * ChkHory2
                            If i > 1 Then
                                'display the 70 deg to 0 deg to 110 deg angle curve
                                Call gsbAddPlotLine(AngleColor(iVert), PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, ChkHorx1, ChkHory1, ChkHorx2, ChkHory2)
                            End If
                            ChkHorx1 = ChkHorx2
                            ChkHory1 = ChkHory2
                        Next i
                        'rotate the above line, 270 deg
                        For i = 1 To ginNumberofHorAngles 'rotate the above line (starting at 70 deg) by 265 deg (335 deg)
                            HorVal = gsnHorAngles(i)
                            ' Mirrors the quadrant across the horizontal axis. For example, 30 is
                            ' drawn at 330.
                            nCheckDeg = 360.0 - HorVal
                            PtCd = 0.0
                            Call gsbGetCDValue(HorVal, C0Vert, PtCd)
                            nCheckDeg = nCheckDeg * agiRadians
                            ChkHory2 = PtCd * (RingWidth / MaxCD)
                            ChkHorx2 = xOrigin + Cos(nCheckDeg) * ChkHory2
                            ChkHory2 = yOrigin + Sin(nCheckDeg) * ChkHory2
                            If i > 1 Then
                                'display the 70 deg to 0 deg to 110 deg angle curve
                                Call gsbAddPlotLine(AngleColor(iVert), PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, ChkHorx1, ChkHory1, ChkHorx2, ChkHory2)
                            End If
                            ChkHorx1 = ChkHorx2
                            ChkHory1 = ChkHory2
                        Next i
                    Else
                        ' Half-plane data is drawn twice: at the data angle and at 360 minus it.
                        ' Labels are added only on the first pass.
                        If nHorFactor = 180 Then 'lighting fixture symmetric about 0 to 180 degrees
                            'easier method to calculate first quadrant;
                            'Rotate the resultant line 180 degs to plot 2nd, 3rd and 4th quadrants (easier mechanic if all vertical angles are in the same quadrant
                            For i = 1 To ginNumberofHorAngles
                                HorVal = gsnHorAngles(i)
                                nCheckDeg = HorVal
                                PtCd = 0.0
                                Call gsbGetCDValue(HorVal, C0Vert, PtCd)
                                nCheckDeg = nCheckDeg * agiRadians
                                ChkHory2 = PtCd * (RingWidth / MaxCD)
                                ChkHorx2 = xOrigin + Cos(nCheckDeg) * ChkHory2
                                ChkHory2 = yOrigin + Sin(nCheckDeg) * ChkHory2
                                If i > 1 Then 'then begin building lines after i = 2
                                    'display the 70 deg to 0 deg to 110 deg angle curve
                                    Call gsbAddPlotLine(AngleColor(iVert), PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, ChkHorx1, ChkHory1, ChkHorx2, ChkHory2)
                                End If
                                ChkHorx1 = ChkHorx2
                                ChkHory1 = ChkHory2

                                If InclLabels = True And NextLabel = False Then
                                    If HorVal > 20.0 * iVert Then 'add a label at 40 deg
                                        If LabelColor = -1 Then
                                            TextColor = AngleColor(iVert)
                                        Else
                                            TextColor = LabelColor
                                        End If
                                        Call gsbAddPlotLabel(TextColor, LabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, ChkHorx1, ChkHory1, LabelStr(iVert))
                                        NextLabel = True
                                    End If
                                End If 'InclLabels
                            Next i 'Horizontal angles
                            'rotate the above line, 180 deg
                            For i = 1 To ginNumberofHorAngles 'rotate the above line (starting at 70 deg) by 180 deg (250 deg)
                                HorVal = gsnHorAngles(i)
                                ' Mirrors the 0 to 180 data across the 0 to 180 line to draw the
                                ' other half. For example, 30 is drawn at 330 with the candela
                                ' value of 30.
                                nCheckDeg = 360.0 - HorVal
                                PtCd = 0.0
                                Call gsbGetCDValue(HorVal, C0Vert, PtCd)
                                nCheckDeg = nCheckDeg * agiRadians
                                ChkHory2 = PtCd * (RingWidth / MaxCD)
                                ChkHorx2 = xOrigin + Cos(nCheckDeg) * ChkHory2
                                ChkHory2 = yOrigin + Sin(nCheckDeg) * ChkHory2
                                If i > 1 Then
                                    'display the -70 deg to 0 deg to 70 deg angle curve
                                    Call gsbAddPlotLine(AngleColor(iVert), PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, ChkHorx1, ChkHory1, ChkHorx2, ChkHory2)
                                End If
                                ChkHorx1 = ChkHorx2
                                ChkHory1 = ChkHory2
                            Next i
                        Else
                            If nHorFactor = 270 Then 'lighting fixture symmetric about 180 to 270 degrees
                                'added criteria for lighting fixtures that are symmetric about 270 to 360 degrees
                                'easier method to calculate first quadrant;
                                'Rotate the resultant line 270 degs to plot 2nd, 3rd and 4th quadrants (easier mechanic if all vertical angles are in the same quadrant
                                For i = 1 To ginNumberofHorAngles 'rotate the above line (starting at 70 deg) by 265 deg (270 deg)
                                    HorVal = gsnHorAngles(i)
                                    nCheckDeg = HorVal
                                    PtCd = 0.0
                                    Call gsbGetCDValue(HorVal, C0Vert, PtCd)
                                    nCheckDeg = nCheckDeg * agiRadians
                                    ChkHory2 = PtCd * (RingWidth / MaxCD)
                                    ChkHorx2 = xOrigin + Cos(nCheckDeg) * ChkHory2
                                    ChkHory2 = yOrigin + Sin(nCheckDeg) * ChkHory2
                                    If i > 1 Then
                                        Call gsbAddPlotLine(AngleColor(iVert), PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, ChkHorx1, ChkHory1, ChkHorx2, ChkHory2)
                                    End If
                                    ChkHorx1 = ChkHorx2
                                    ChkHory1 = ChkHory2
                                Next i
                                For i = 1 To ginNumberofHorAngles 'rotate the above line (starting at 70 deg) by 265 deg the other direction (335 deg)
                                    HorVal = gsnHorAngles(i)
                                    ' 540 - HorVal is the same direction as 180 - HorVal, a mirror
                                    ' across the 90 to 270 line, brought back into range only when
                                    ' above 360. For example, 30 gives 510 and then 150, 200 gives
                                    ' 340, and 180 gives 360, which has the same cosine and sine
                                    ' as 0.
                                    nCheckDeg = 540.0 - HorVal
                                    If nCheckDeg > 360.0 Then nCheckDeg = nCheckDeg - 360.0 'feature of 270 to 360 degrees fixtures
                                    PtCd = 0.0
                                    Call gsbGetCDValue(HorVal, C0Vert, PtCd)
                                    nCheckDeg = nCheckDeg * agiRadians
                                    ChkHory2 = PtCd * (RingWidth / MaxCD)
                                    ChkHorx2 = xOrigin + Cos(nCheckDeg) * ChkHory2
                                    ChkHory2 = yOrigin + Sin(nCheckDeg) * ChkHory2
                                    If i > 1 Then
                                        Call gsbAddPlotLine(AngleColor(iVert), PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, ChkHorx1, ChkHory1, ChkHorx2, ChkHory2)
                                    End If
                                    ChkHorx1 = ChkHorx2
                                    ChkHory1 = ChkHory2
                                    ' In the 270 branch the label is added on the mirrored pass,
                                    ' so it lands at the mirrored position rather than at the data
                                    ' angle.
                                    If InclLabels = True And NextLabel = False Then
                                        If HorVal > 20.0 * iVert Then 'add a label at 40 deg
                                            If LabelColor = -1 Then
                                                TextColor = AngleColor(iVert)
                                            Else
                                                TextColor = LabelColor
                                            End If
                                            Call gsbAddPlotLabel(TextColor, LabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, ChkHorx1, ChkHory1, LabelStr(iVert))
                                            NextLabel = True
                                        End If
                                    End If 'InclLabels
                                Next i
                            Else
                                ' Full 0 to 360 data is drawn once at its own angles, with no
                                ' mirroring.
                                If nHorFactor = 360 Then
                                    For i = 1 To ginNumberofHorAngles 'change 10-12-2007
                                        HorVal = gsnHorAngles(i)
                                        nCheckDeg = HorVal
                                        PtCd = 0.0
                                        Call gsbGetCDValue(HorVal, C0Vert, PtCd)
                                        nCheckDeg = nCheckDeg * agiRadians
                                        ChkHory2 = PtCd * (RingWidth / MaxCD)
                                        ChkHorx2 = xOrigin + Cos(nCheckDeg) * ChkHory2
                                        ChkHory2 = yOrigin + Sin(nCheckDeg) * ChkHory2
                                        If i > 1 Then
                                            'display the 70 deg to 0 deg to 110 deg angle curve
                                            Call gsbAddPlotLine(AngleColor(iVert), PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, ChkHorx1, ChkHory1, ChkHorx2, ChkHory2)
                                        End If
                                        ChkHorx1 = ChkHorx2
                                        ChkHory1 = ChkHory2

                                        If InclLabels = True And NextLabel = False Then
                                            If HorVal > 20.0 * iVert Then 'add a label at 40 deg
                                                If LabelColor = -1 Then
                                                    TextColor = AngleColor(iVert)
                                                Else
                                                    TextColor = LabelColor
                                                End If
                                                Call gsbAddPlotLabel(TextColor, LabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, ChkHorx1, ChkHory1, LabelStr(iVert))
                                                NextLabel = True
                                            End If
                                        End If 'InclLabels
                                    Next i

                                End If 'nHorFactor
                            End If 'nHorFactor
                        End If 'nHorFactor
                    End If 'nHorFactor

                End If
            Next iVert

        End If 'end Type C Curve

    End Sub

    ''' <summary>
    ''' <para>Calculates the total length of a curve or line or portion of a curve or line.</para>
    ''' </summary>
    ''' <param name="X">Input; double array; x coordinate or points in order</param>
    ''' <param name="Y">Input; double array; x coordinate or points in order</param>
    ''' <param name="Z">Input; double array; x coordinate or points in order</param>
    ''' <returns>Sum of lengths between all points</returns>
    ''' <remarks>
    ''' <para>This procedure can be used along with the Calculate Perpendicular from a Point to a Points (2D or 3D or 
    ''' Calculate Nearest Point on a Line (2D or 3D) functions.  By reviewing sucessive calculations, the length of a 
    ''' line or curve segment between two of the closest intercepting points can be easily calculated using this procedure</para>
    ''' </remarks>
    Public Function CalcTotalLength(ByRef X() As Double _
                                    , ByRef Y() As Double _
                                    , ByRef Z() As Double) As Double
        Dim Distance As Double
        Dim deltaX As Double
        Dim deltaY As Double
        Dim deltaZ As Double
        Dim nArray As Integer
        Dim i As Integer

        ' Points are read from index 1 to UBound(X), and index 0 is ignored. Y and Z must reach
        ' the same upper bound. With fewer than two points the loop does not run and 0 is
        ' returned. For example, (0,0,0), (3,4,0) and (3,4,12) give 5 + 12 = 17.
        nArray = UBound(X)
        For i = 1 To nArray - 1
            deltaX = X(i + 1) - X(i)
            deltaY = Y(i + 1) - Y(i)
            deltaZ = Z(i + 1) - Z(i)
            ' Distance starts at 0 because Visual Basic initialises a Double local to zero, so no
            ' explicit reset is needed.
            Distance = Distance + Sqrt((deltaX * deltaX) + (deltaY * deltaY) + (deltaZ * deltaZ))
        Next
        CalcTotalLength = Distance

    End Function

    ''' <summary>
    ''' <para>The purpose of this subroutine is to dump a formatted photometric data file to central memory and used if only totals are disclosed.</para>
    ''' <para>It is assumed that if totals are being input, then no real data is being input as a photometric data file to this subroutine, but will be randomized.</para>
    ''' <para>Therefore, the procedure will create two data files to be dumped.</para>
    ''' <para>One data file will represent the totals in the original photometric datafile output result.</para>
    ''' <para>The second data file will be a 5 degree symmetrical lateral data fixture of the same total. </para>
    ''' <para>The new data file will have the same data as the original photometric data file unless the photometric data set is 5 degree symmetric lateral</para>
    ''' <para>data to begin with.</para>
    ''' </summary>
    ''' <param name="PhotoFilename">Input; String; full path and file name of input photometric data</param>
    ''' <param name="RtnErrMsg">Output; String; detailed error description of error noted</param>
    ''' <returns>True if Totals data are calculated; otherwise false</returns>
    ''' <remarks>True if totals input is used.</remarks>
    Public Function DumpFormattedPhotoFile(ByRef PhotoFilename As String, _
                                           ByRef RtnErrMsg As String) As Boolean
        ' Both the return value and RtnErrMsg come entirely from gfnDumpFormattedPhotofile.
        DumpFormattedPhotoFile = gfnDumpFormattedPhotofile(PhotoFilename, RtnErrMsg)
    End Function

    ''' <summary>
    ''' <para>Will integrate the luminous zonal lumens from the photometric data zero to 180 degrees based on the ZoneLowerLimit and ZoneUpperLimit</para>
    ''' <para>The result is in total lumens based on the photometric data per lamp and not the total lumens of the fixture where lamp lumens are an input</para>
    ''' <para>This function can be used to calculate totals using fictitious (low lumen) lamp, subtract to get lamp and then add back with other common lamps</para>
    ''' </summary>
    ''' <param name="ZoneLowerLimit">Input; Single; lower limit of zone to sum (deg)</param>
    ''' <param name="ZoneUpperLimit">Input; Single; upper limit of zone to sum (deg)</param>
    ''' <returns>Result in total Zonal Lumens of the photometric data zero to 180 degeres</returns>
    ''' <remarks>
    ''' <para></para>
    ''' </remarks>
    Public Function CalcZonalLumensCustom(ByRef ZoneLowerLimit As Single, _
                                          ByRef ZoneUpperLimit As Single) As Single

        ' Only the two zone limits are passed. The candela data being integrated is not an
        ' argument of this call.
        CalcZonalLumensCustom = gfnCalcZonalLumensCustom(ZoneLowerLimit, ZoneUpperLimit)

    End Function

#Region "Input/Output Photometric Data"

    ''' <summary>
    ''' <para>Reads the photometric data input file as selected from the file name and path variable containing the extension of the photometric </para>
    ''' <para>data format for importing the data.  The case of the extent is not case sensitive.</para>
    ''' </summary>
    ''' <param name="FileName">Input; String; input of the photometric data file</param>
    ''' <param name="TiltInclude">Output; Boolean; True if Tilt data exists and is stored as angles for interpolationp; otherwise False</param>
    ''' <param name="Keywords">Output; String array; file keywords as used by the photometric manufacturer</param>
    ''' <param name="LampGeo">Output; Integer; single lamp (1), 2 lamps (2 - side by side), 2 lamp (3 - end to end) [if Type B or C data]</param>
    ''' <param name="TiltAngles">Output; single array; tilt angle datum (degrees) used in the photometrics taken</param>
    ''' <param name="TiltFactors">Output; single array; tilt factor used in the photometrics taken</param>
    ''' <param name="NumberLamps">Output; Integer; number of lamps used in the photometric</param>
    ''' <param name="LumensPerLamp">Output; Single; for each lamp used in the photometric (lm)</param>
    ''' <param name="Multiplier">Output; Single; photometric data file field</param>
    ''' <param name="PhotoType">Output; integer; photometric type (1 = C, 2 = B, 3 = A)</param>
    ''' <param name="UnitsType">Output; integer; 1 indicates feet/lumens, 2 indicates meters/lumens lamps</param>
    ''' <param name="LumWidth">Output; single; width of the lumiuare being tested (0 for point source data)</param>
    ''' <param name="LumLength">Output; single; length of the lumiuare being tested (0 for point source data)</param>
    ''' <param name="LumHeight">Output; single; height of the lumiuare being tested (0 for point source data)</param>
    ''' <param name="BallastFactor">Output; single; ballast 1 factor in data file (usually 1.0 for RP-8-00)</param>
    ''' <param name="Watts">Output; single; input wattage of the lamp</param>
    ''' <param name="VertAngles">Output; single array; list of vertical angles (C for Types B and C; A and B for Type A) used in the photometrics taken</param>
    ''' <param name="HorAngles">Output; single array; list of horizontal angles (A for Types B and C; C for Type A) used in the photometrics taken</param>
    ''' <param name="Candela">Output; double array; x dimesion is vertical angle; y dimension is horizontal angle (in array position, not as a list) </param>
    ''' <param name="MaxCD">Output; double; maximum cd value for the data (assumes one lamp multiplier factor; usually 1.0)</param>
    ''' <param name="MaxCdVertAngle">Output; single; vertical angle at max cd (same for all stP_LIBMAN_xx files; differs for granita_xx files)</param>
    ''' <param name="MaxCdHorAngle">Output; single; horizontal angle at max cd</param>
    ''' <param name="RtnErrMsg">Output; String; detailed error description of error noted</param>
    ''' <returns>True if photometric data is retrieved and placed in memory; otherwise returns False.</returns>
    ''' <remarks>
    ''' <para>Use this function to open, read and then place the photometric data into main memory to be utilized in the subsequent light interior 
    ''' illumination calculations.  All that is needed to successfully use this function is the FileName argument.  The .ERR, .FMT, .IES, .STP, .ATR
    ''' (grd file), .ASC (granita), .DAT, .JDB and .IP file extensions are internally supported.  The function will not look for any other data 
    ''' except the data identified in the calling arguments of this function.  For example, if a Type B photometric data collection is identified 
    ''' as a Type C to be used in the calculations, then all data in this function's arguments is searched and copied.  It is solely up to the
    ''' calling sub to understand this conversion and make sure that calculated results are correct.</para>
    ''' <para>To convert very specific pieces of data into another photometric data structure, use the FindFileType Sub argument as a subroutine
    ''' of this general purpose function.</para> 
    ''' <para>The language of photometric data portion was built around Visual Basic 6.</para>
    ''' <para></para>
    ''' <para>The following example opens, reads and preps, a photometric data input file. Note that Keyword array and angle arrays are overdimensioned 
    ''' to 360 degrees (maximum size for all Types A, B and C photometric data file formats.</para>
    ''' <para>Note that the same angles can be used as for the input arguments above except for vertical angles being returned as single (arithmetic) 
    ''' angles versus a paired complementary angles.</para>
    ''' <para>Example</para>
    ''' <para><![CDATA['Visual Basic.NET
    ''' 'Open, read and prepare area load calculations; input "AreaClass.cs" is user edited
    '''
    ''' Imports QuavoTia
    ''' Dim rtn As Boolean
    ''' 
    ''' Sub PhotoIn()
    '''    Dim utils As New QuavoTia.utilities
    '''
    ''' Dim PhotoFileName As String
    '''     PhotoFileName = CommonPath & "data\" & frmMain.lstFixtype.List(frmMain.lstFixtype.ListIndex) & ".ies"
    '''
    '''     'initial defaults
    '''     Dim PhotoKeyword(64) As String
    '''     Dim PhotoTiltIncl As Boolean = True
    '''     Dim PhotoLampgeo As Short = 1
    '''     Dim PhotoTiltAngles(18) As Single
    '''     Dim PhotoTiltFactors(18) As Single
    '''     PhotoTiltAngles(0) = 0.0
    '''     PhotoTiltFactors(0) = 1.0 'done so that one initial luminaire can be opened using 
    ''' 
    '''     Dim NumPhotoLamps = 1 'initial settings for input file
    '''     Dim PhotoLumensPerlamp = 0 'initial settings for input file
    '''     Dim PhotoMultiplier = 0 'initial settings for input file
    '''     Dim PhotoType As Short = 2
    '''     Dim PhotoUnitsType As Short = 1 'initial setting is feet/some abberrant units
    '''
    '''     Dim PhotoLumwidth As Single = 0 'assume a point source and not in feet/some abberrant units
    '''    Dim PhotoLumLength As Single = 0 'assume a point source and not in feet/some abberrant units
    '''    Dim PhotoLumheight As Single = 0 'assume a point source and not in feet/some abberrant units
    '''
    '''    Dim PhotoBallastfactor As Single = 0.0
    '''    Dim PhotoWatts As Single = 0.0
    '''
    '''    Dim PhotoVertAngles(360) As Single
    '''    Dim PhotoHorAngles(360) As Single
    '''    Dim PhotoCandela(360, 360) As Double
    '''    Dim PhotoMaxCd As Double = 0.0
    '''    Dim PhotoMaxCDVertAngle As Single = 0.0
    '''    Dim PhotoMaxCDHorAngle As Single = 0.0
    '''
    '''    Dim errMsg as String
    '''    rtn = utils.InputPhotoFileUniversal(PhotoFileName, _
    '''                                      PhotoKeyword, _
    '''                                      PhotoTiltIncl, _
    '''                                      PhotoLampgeo, _
    '''                                      PhotoTiltAngles, _
    '''                                      PhotoTiltFactors, _
    '''                                      NumPhotoLamps, _
    '''                                      PhotoLumensPerlamp, _
    '''                                      PhotoMultiplier, _
    '''                                      PhotoType, _
    '''                                      PhotoUnitsType, _
    '''                                      PhotoLumwidth, _
    '''                                      PhotoLumLength, _
    '''                                      PhotoLumheight, _
    '''                                      PhotoBallastfactor, _
    '''                                      PhotoWatts, _
    '''                                      PhotoVertAngles, _
    '''                                      PhotoHorAngles, _
    '''                                      PhotoCandela, _
    '''                                      PhotoMaxCd, _
    '''                                      PhotoMaxCDVertAngle, _
    '''                                      PhotoMaxCDHorAngle, _
    '''                                      ErrMsg)
    '''    If rtn = False Then Exit Sub 'handle the error as you wish
    ''' End Sub 
    ''' ]]>
    ''' </para>
    ''' </remarks>
    Public Function InputPhotoFileUniversal(ByRef FileName As String, _
                                           ByRef Keywords() As String, _
                                           ByRef TiltInclude As Boolean, _
                                           ByRef LampGeo As Short, _
                                           ByRef TiltAngles() As Single, _
                                           ByRef TiltFactors() As Single, _
                                           ByRef NumberLamps As Short, _
                                           ByRef LumensPerLamp As Single, _
                                           ByRef Multiplier As Single, _
                                           ByRef PhotoType As Short, _
                                           ByRef UnitsType As Short, _
                                           ByRef LumWidth As Single, _
                                           ByRef LumLength As Single, _
                                           ByRef LumHeight As Single, _
                                           ByRef BallastFactor As Single, _
                                           ByRef Watts As Single, _
                                           ByRef VertAngles() As Single, _
                                           ByRef HorAngles() As Single, _
                                           ByRef Candela(,) As Double, _
                                           ByRef MaxCD As Double, _
                                           ByRef MaxCdVertAngle As Single, _
                                           ByRef MaxCdHorAngle As Single, _
                                           ByRef RtnErrMsg As String) As Boolean

        Dim FileDrive As String
        Dim FilePath As String
        ' The parentheses turn FileName into an expression, so it goes in as a copy and
        ' gsbSplitFilename cannot change the caller's string. FileDrive is then compared with
        ' extensions that include their leading dot.
        Call gsbSplitFilename((FileName), FilePath, FileDrive)
        ' UCase makes the extension match case-insensitive, so .ldt and .LDT take the same reader.
        Select Case UCase(FileDrive)
            Case ".CIB", ".TML", ".C1S", ".CC" 'using CIBSE Tape3 Datafile
                ' All three readers take the same arguments in the same order. Adding a format
                ' means adding a Case whose reader matches this list.
                InputPhotoFileUniversal = InputPhotoFileTM14(FileName _
                                           , Keywords, TiltInclude, LampGeo _
                                           , TiltAngles, TiltFactors _
                                           , NumberLamps, LumensPerLamp _
                                           , Multiplier, PhotoType, UnitsType _
                                           , LumWidth, LumLength, LumHeight _
                                           , BallastFactor, Watts _
                                           , VertAngles, HorAngles, Candela, MaxCD _
                                           , MaxCdVertAngle, MaxCdHorAngle, RtnErrMsg)
            Case ".EXL", ".LDT" 'using Eulumdat (ELGE LDT) Datafile
                InputPhotoFileUniversal = InputPhotoFileEulumdat(FileName _
                                           , Keywords, TiltInclude, LampGeo _
                                           , TiltAngles, TiltFactors _
                                           , NumberLamps, LumensPerLamp _
                                           , Multiplier, PhotoType, UnitsType _
                                           , LumWidth, LumLength, LumHeight _
                                           , BallastFactor, Watts _
                                           , VertAngles, HorAngles, Candela, MaxCD _
                                           , MaxCdVertAngle, MaxCdHorAngle, RtnErrMsg)
            ' Every extension not listed above goes to InputPhotoFile, including an empty or
            ' unrecognised one. Any rejection has to come from that reader's return value and
            ' RtnErrMsg.
            Case Else
                InputPhotoFileUniversal = InputPhotoFile(FileName _
                                       , Keywords, TiltInclude, LampGeo _
                                       , TiltAngles, TiltFactors _
                                       , NumberLamps, LumensPerLamp _
                                       , Multiplier, PhotoType, UnitsType _
                                       , LumWidth, LumLength, LumHeight _
                                       , BallastFactor, Watts _
                                       , VertAngles, HorAngles, Candela, MaxCD _
                                       , MaxCdVertAngle, MaxCdHorAngle, RtnErrMsg)
        End Select

    End Function

#End Region 'Input/Output Photometric Data

#End Region 'Photometrics Procedures

End Class
