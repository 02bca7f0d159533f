Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.math

Partial Public Class utilities
    Implements System.IDisposable

    ''' <summary>
    ''' Reads one Eulumdat file into the ByRef outputs. Returns True on success. Returns False with
    ''' one or more "|n" codes in RtnErrMsg on failure. Keywords is refilled from index 1 on every
    ''' call and index 0 is never written.
    ''' </summary>
    Public Function InputPhotoFileEulumdat(ByRef FileName As String, _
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

        RtnErrMsg = ""

        Dim inFile As Short
        Dim i As Integer
        Dim i1 As Double
        Dim VertAdjust As Boolean
        Dim fileType As String
        Dim TestType As Short
        Dim NumDec As Short
        Dim FieldValue As Single
        Dim VertAng1 As Integer
        Dim MaxCandela1 As Double
        Dim InclCdlGT0 As Boolean
        Dim Factor As Single
        Dim FluxPerLamp As Single
        Dim LampsPerLum As Short
        Dim ixCnt As Integer
        Dim L1 As Integer
        Dim C1 As Integer
        Dim NumAi As Integer
        Dim NumAj As Integer
        Dim TempHorAngles() As Single
        Dim InputCdsArray(,) As Double
        Dim Av As Integer
        Dim AngleString As String
        Dim DecPoint As Short
        Dim MaxCdLumOutput As Single
        Dim PlotInit As Boolean
        Dim Multiplied As Boolean


        Try

            ' The same file number is closed at ErrorHandler and in the Catch block, so every exit
            ' after FileOpen releases it.
            inFile = FreeFile()
            FileOpen(inFile, FileName, OpenMode.Input)
            UnitsType = 2

            'assume flux is in real flux units.  See below for
            'assumptions applied when there is a nonzero Multiplier

            '**********************************************************
            ' Read in Title Block (Section 2) of Eulumdat file
            '***********************************************************
            ' Now read the next 20 lines because these are assumed to be 
            ' the ordered values in the Title Block preceded by extraneous
            ' headers in some cases.

            ' Manufacturer (row 3)
            fileType = LineInput(inFile)
            ' Text fields are read with LineInput so commas inside them stay in the value. Each
            ' field adds one Keywords slot through ReDim Preserve.
            i = i + 1
            ReDim Preserve Keywords(i)
            Keywords(i) = "[MANUFAC] " & fileType

            ' Type indicator (row 4) 
            fileType = LineInput(inFile)
            i = i + 1
            ReDim Preserve Keywords(i)
            Keywords(i) = "[_EULUMDAT_ITYP] " & fileType

            ' Input stops at the next comma or line end, and every read consumes the next field.
            ' Reordering or dropping any read shifts all later fields.
            Input(inFile, TestType)
            'TestType = 0 rotationally symmetric around line containing 0
            'TestType = 1 Asymmetric
            'TestType = 2 Rotationally symmetric around 90-270 line
            'TestType = 3 Bilaterally symmetric (full mirror)
            'TestType = 4 Bilaterally symmetric (quarter mirror field)
            Input(inFile, NumAj)  ' Number C-planes between 0 and 180 degrees

            'Horizontal angle distance between C-planes, degrees
            fileType = LineInput(inFile)
            i = i + 1
            ReDim Preserve Keywords(i)
            Keywords(i) = "[_EULUMDAT_HDIST] " & fileType
            ' NumAi is the count of vertical angles. It sizes VertAngles and every candela row
            ' read below.
            Input(inFile, NumAi)

            'Vertical angles, spacing between angles
            fileType = LineInput(inFile)
            i = i + 1
            ReDim Preserve Keywords(i)
            Keywords(i) = "[_EULUMD_VDIST] " & fileType

            ' Test Record Date/Number (row 9)
            fileType = LineInput(inFile)
            i = i + 1
            ReDim Preserve Keywords(i)
            Keywords(i) = "[TEST] " & fileType

            'Luminaire Header, (row 10)
            fileType = LineInput(inFile)
            i = i + 1
            ReDim Preserve Keywords(i)
            Keywords(i) = "[LUMINAIRE] " & fileType

            ' Loose-leaf spec # (row 11) rather arbitrary?? (but CIE says order) 
            fileType = LineInput(inFile)
            i = i + 1
            ReDim Preserve Keywords(i)
            Keywords(i) = "[LUMCAT] " & fileType

            ' Date and checked by (row 12) 
            fileType = LineInput(inFile)
            i = i + 1
            ReDim Preserve Keywords(i)
            Keywords(i) = "[_EULUM_FILENAME] " & fileType

            'Luminaire lamp (or photometric) file name (row 13) 
            fileType = LineInput(inFile)
            i = i + 1
            ReDim Preserve Keywords(i)
            Keywords(i) = "[ISSUEDATE] " & fileType

            '  The "effective length, width, and height"(rows 14, 15, & 16)
            ' have the unusual feature that both length and width (a & b) 
            '  cannot be given for rectangular sources (b = -a).
            Input(inFile, FieldValue)
            ' Divides millimetres by 1000 to get metres, e.g. 600 becomes 0.6. LumLength, LumWidth
            ' and LumHeight are assigned again from later fields, and only those later values
            ' reach the engine.
            LumLength = FieldValue / 1000    ' len, width, height in mm

            Input(inFile, FieldValue)
            LumWidth = FieldValue / 1000

            Input(inFile, FieldValue)
            LumHeight = FieldValue / 1000

            ' PCLight Descriptive fields
            ' Next three rows are total lamp flux in Lx*m^2 according to
            ' Eulumdat, but according to CIE 102-1993, they are simply
            ' "Downward luminous intensities in C0, C90, C180, and C270 planes".
            Input(inFile, FieldValue)
            i = i + 1
            ReDim Preserve Keywords(i)
            Keywords(i) = "[_EULUM_AREALENGTH] " & FieldValue
            LumLength = FieldValue / 1000

            Input(inFile, FieldValue)
            i = i + 1
            ReDim Preserve Keywords(i)
            Keywords(i) = "[_EULUM_AREAWIDTH] " & FieldValue
            LumWidth = FieldValue / 1000

            ' A zero width copies the negated length into both fields, e.g. length 0.3 gives width
            ' -0.3 and length -0.3.
            If LumWidth = 0 Then
                LumWidth = -LumLength
                LumLength = -LumLength
            End If

            Input(inFile, FieldValue)
            i = i + 1
            ReDim Preserve Keywords(i)
            Keywords(i) = "[_EULUM_C0_LUM] " & FieldValue
            LumHeight = FieldValue / 1000

            Input(inFile, FieldValue)
            i = i + 1
            ReDim Preserve Keywords(i)
            Keywords(i) = "[_EULUM_C90_LUM] " & FieldValue

            Input(inFile, FieldValue)
            i = i + 1
            ReDim Preserve Keywords(i)
            Keywords(i) = "[_EULUM_C180_LUM] " & FieldValue

            Input(inFile, FieldValue)
            i = i + 1
            ReDim Preserve Keywords(i)
            Keywords(i) = "[_EULUM_C270_LUM] " & FieldValue

            ' CIE 102 1993: "total luminous flux"
            Input(inFile, FieldValue)
            i = i + 1
            ReDim Preserve Keywords(i)
            Keywords(i) = "[_EULUM_DOWN_FLUX] " & FieldValue

            ' CIE 102 1993: Luminous efficacy in lumens/watt
            Input(inFile, FieldValue)
            i = i + 1
            ReDim Preserve Keywords(i)
            Keywords(i) = "[_EULUM_EFFICIENCY] " & FieldValue

            ' CIE file Luminous Efficiency Factor. PCLight Conversion Factor
            Input(inFile, FieldValue)

            i = i + 1
            ReDim Preserve Keywords(i)
            Keywords(i) = "[_EULUM_CONV] " & FieldValue

            ' The conversion factor becomes the candela multiplier. A zero value is replaced by 1
            ' further down.
            Multiplier = FieldValue

            '  tilt of lamp/reflector during measurement as per CIE 
            ' "single value giving tilt of source when measured"
            Input(inFile, FieldValue)
            i = i + 1
            ReDim Preserve Keywords(i)
            Keywords(i) = "[_EULUM_TILT] " & FieldValue

            ' Number of lamp sets (row 25). 
            ' Eulumdat says lamp sets; CIE says just lamps.
            Input(inFile, LampsPerLum) ' Num lamp sets is weird!!! -- can be negative!
            ' The loop bound is taken once at the start. If the count is zero or negative, no lamp
            ' set is read and NumberLamps, LumensPerLamp and Watts keep the caller's values.
            For ixCnt = 1 To LampsPerLum
                ' Code (grouping) number for group of identical lamp types.
                Input(inFile, LampsPerLum) ' not used or saved in Lightscape yet.
                i = i + 1
                ReDim Preserve Keywords(i)
                Keywords(i) = "[_EULUM_LAMP_" & ixCnt & _
                                 "_NUM] " & LampsPerLum
                If ixCnt = 1 Then NumberLamps = LampsPerLum

                ' ASCII alphanumeric label of lamp type. 
                ' Eulumdat says lamp sets ; CIE says just lamps.
                fileType = LineInput(inFile)
                i = i + 1
                ReDim Preserve Keywords(i)
                Keywords(i) = "[_EULUM_LAMP_" & ixCnt & _
                                 "_TYPE] " & fileType

                ' Luminous flux of lamp (lumens)
                Input(inFile, FieldValue)
                i = i + 1
                ReDim Preserve Keywords(i)
                Keywords(i) = "[_EULUM_LAMP_" & ixCnt & _
                                 "_FLUX] " & FieldValue
                ' Only the first lamp set feeds the outputs. A negative count keeps the flux as a
                ' per-luminaire value. Otherwise it is split per lamp, e.g. 5000 lm over 2 lamps
                ' gives 2500. A count of 0 gives an infinite or NaN result, because Single
                ' division does not throw.
                If ixCnt = 1 Then
                    If NumberLamps < 0 Then
                        LumensPerLamp = FieldValue
                    Else    ' no negative flux tricks
                        LumensPerLamp = FieldValue / NumberLamps
                    End If
                End If

                ' The file has the code # from a truncated CIE color 
                ' classification list. 
                fileType = LineInput(inFile)
                i = i + 1
                ReDim Preserve Keywords(i)
                Keywords(i) = "[_EULUM_LAMP_" & ixCnt & _
                                 "_COLOR] " & fileType

                ' CRG = color rendering group
                ' "color rendering group", not truncated - from CIE 13.2
                fileType = LineInput(inFile)
                i = i + 1
                ReDim Preserve Keywords(i)
                Keywords(i) = "[_EULUM_LAMP_" & ixCnt & _
                                 "_CRG] " & fileType

                ' Eulumdat says wattage power consumption for all lamps in 
                ' set in watts; CIE says this is just the power consumption 
                ' of a single lamp.
                Input(inFile, FieldValue)
                i = i + 1
                ReDim Preserve Keywords(i)
                Keywords(i) = "[_EULUM_LAMP_" & ixCnt & _
                                 "_WATTS] " & FieldValue
                If ixCnt = 1 Then Watts = FieldValue
            Next

            ' Tilt does not fit here but belongs in type B photometry 
            BallastFactor = 1
            TiltInclude = False

            PhotoType = 1    ' type C photometry only available file type.

            ' Loop through light distribution flux depreciation factors DR1 
            ' through DR10.
            For ixCnt = 0 To 9
                Input(inFile, FieldValue)
                'DR(0) not used or saved in Lightscape yet.
                i = i + 1
                ReDim Preserve Keywords(i)
                Keywords(i) = "[_EULUM_DR_" & ixCnt & _
                                 "] " & FieldValue
            Next

            '*********************************************************
 
            '*********************************************************
            ' Begin Reading Section 6: Luminous Intensity data BEGIN
            '*********************************************************
            ReDim TempHorAngles(0 To NumAj)
            ' C-plane angles fill indexes 1 to NumAj and index 0 is unused. Running out of data
            ' before all angles are read gives |14.
            For C1 = 1 To NumAj
                If EOF(inFile) Then
                    RtnErrMsg = RtnErrMsg & agiPhotoErr14
                    GoTo ErrorHandler
                End If
                Input(inFile, TempHorAngles(C1))
            Next C1

            ' All NumAj angles have already been read by this point. Only the reduced count below
            ' is used for the candela block. Integer assignment from "/" uses banker's rounding.
            Select Case TestType
                Case 0 ' Rotationally symmetric around C0-C180 line
                    NumAj = NumAj
                Case 1 ' Rotationally symmetric around line from 90 to 270
                    NumAj = 1
                    ReDim TempHorAngles(0 To 1)
                    ReDim Preserve HorAngles(0 To 1)
                    TempHorAngles(1) = 0
                    HorAngles(1) = 0
                Case 2 ' Bilaterally symmetric
                    ' 24 planes give 24/2+1 = 13. 25 planes give 13.5, which rounds to 14.
                    NumAj = (NumAj / 2) + 1
                    ReDim Preserve TempHorAngles(0 To NumAj)
                    ReDim Preserve HorAngles(0 To NumAj)
                Case 3 ' Bilaterally symmetric (one quarter field)
                    ' This only derives a count of Av/2+1. With 24 planes, Sng1 = 19, Sng2 = 31
                    ' and NumAj = 13.
                    Av = NumAj
                    'Sng1 is angle at which data starts for first quarter field
                    Dim Sng1 As Integer = (3 * Av / 4) + 1
                    Dim Sng2 As Integer = Sng1 + Av / 2
                    NumAj = Sng2 - Sng1 + 1
                    ReDim Preserve TempHorAngles(0 To NumAj)
                    ReDim Preserve HorAngles(0 To NumAj)
                Case 4 ' Bilaterally symmetric (one quarter field)
                    ' 24 planes give 24/4+1 = 7. ReDim Preserve keeps the first NumAj angles that
                    ' were read.
                    NumAj = (NumAj / 4) + 1
                    ReDim Preserve TempHorAngles(0 To NumAj)
                    ReDim Preserve HorAngles(0 To NumAj)
            End Select

            ' C-angles (degrees) 
            ' Remember that it is an assumption that VertAngles array is sorted.
            ReDim VertAngles(0 To NumAi)
            ' Vertical angles fill indexes 1 to NumAi. Running out of data gives |8.
            For L1 = 1 To NumAi
                If EOF(inFile) Then
                    RtnErrMsg = RtnErrMsg & agiPhotoErr8
                    GoTo ErrorHandler
                End If
                Input(inFile, VertAngles(L1))
            Next L1

            ' Reading continues after |11. The False result comes only after the file is closed at
            ' ErrorHandler.
            If (VertAngles(NumAi) <> 90) And (VertAngles(NumAi) <> 180) Then
                RtnErrMsg = RtnErrMsg & agiPhotoErr11
            End If

            ' CIE 102-1993 stipulates that for type 2 symmetry, the
            ' final vertical angle is 90 degrees, while the VALREFEN photometric file
            ' uses the final vertical angle of 180 by convention.

            If VertAngles(1) = 90 Then      ' Typically, this will fail!!
                ' VertAng1 selects which vertical index is checked for equal values across all
                ' C-planes. It is the last index when the first angle is 90, and the first index
                ' otherwise.
                VertAng1 = NumAi
            Else
                VertAng1 = 1
            End If

            ' Calculate the total lamp luminous flux, LumensPerLamp is >= 0
            If NumberLamps > 0 Then
                ' Eulumdat intensities are per 1000 lm, so scaling by kilolumens gives absolute
                ' candela. For example, 2 lamps of 2500 lm give 5.0.
                FluxPerLamp = LumensPerLamp * NumberLamps / 1000

            Else    ' NumberLamps is negative (results in negative LumsPerLamp)
                ' so this is a special case where the LumsPerLamp given 
                ' in the original file is a lumens per luminaire value
                ' and we therefore do not multiply by the number of lamps (of course
                ' the negative value problem is just a hack in PC-Light).
                NumberLamps = Math.Abs(NumberLamps)
                FluxPerLamp = (LumensPerLamp / 1000)
                ' -1 marks a per-luminaire flux. It is tested after the first engine call to
                ' choose how luminaire output is computed.
                LumensPerLamp = -1
            End If

            ' A zero Multiplier is treated as one
            If Multiplier = 0 Then Multiplier = 1

            ' Now get Candela data
            InclCdlGT0 = False
            ' Sized by the reduced NumAj, so only that many C-planes are read from the candela
            ' block.
            ReDim InputCdsArray(0 To NumAj, 0 To NumAi)

            ' Data must be in written  with values in sequence "in a row" 
            ' and first value in Candela(0,0) at start of file
            For C1 = 1 To NumAj
                For L1 = 1 To NumAi
                    If EOF(inFile) Then
                        RtnErrMsg = RtnErrMsg & agiPhotoErr20
                        GoTo ErrorHandler
                    End If

                    ' Input (on open file )
                    ' = Candela (untranslated for units or Multiplier)
                    Input(inFile, i1)

                    ' A negative intensity stops reading at once with |21.
                    If i1 < 0 Then
                        RtnErrMsg = RtnErrMsg & agiPhotoErr21
                        GoTo ErrorHandler
                    Else
                        If i1 > 0 Then InclCdlGT0 = True
                    End If

                    ' The decimal count comes from the value's text form, e.g. 123.45 keeps 2
                    ' places. With FluxPerLamp 5 and Multiplier 1 it is stored as 617.25.
                    AngleString = ToInvariantString(i1, "R")
                    ' Round the result to as many places past the decimal point
                    ' as the value read from the file has.
                    DecPoint = InStr(AngleString, ".")
                    If DecPoint > 0 Then
                        NumDec = Len(AngleString) - DecPoint
                    Else
                        NumDec = 0
                    End If

                    'include luminaire-generated flux in candela
                    InputCdsArray(C1, L1) = gfnRoundOverloadD(i1 * FluxPerLamp * Multiplier, NumDec)
                Next L1
            Next C1

            ' A table of all zeros is reported as |32 but is still read in full.
            If InclCdlGT0 = False Then
                RtnErrMsg = RtnErrMsg & agiPhotoErr32
            End If

' Reached both by GoTo on read errors and by falling through after a complete read. The file is
' closed in both cases before RtnErrMsg decides the result.
ErrorHandler:
            ' FileClose takes a parameter array of file numbers, so the single number is wrapped
            ' in an array.
            Dim tmpInt As Integer() = New Integer() {inFile}
            FileClose(tmpInt)

            If RtnErrMsg <> "" Then
                InputPhotoFileEulumdat = False
                Exit Function
            End If

            ' Rearrange imported data to the standard setup for
            ' HorAngles and Candela.

            Select Case TestType
                Case 0 ' Rotationally symmetric around 0-degree line.
                    ' Also in Type C photometry available for current release
                    ' 2/95.
                    If TempHorAngles(NumAj) <> 360 Then
                        ' With planes 0 to 345 in steps of 15 (24 planes), a 25th plane at 360 is
                        ' appended and given the C0 intensities.
                        NumAj = NumAj + 1    ' create an implied last value of 360
                        ReDim Preserve HorAngles(0 To NumAj)
                        ReDim Candela(0 To NumAj, 0 To NumAi)
                        For C1 = 1 To NumAj
                            'set last angle to 360
                            If C1 = NumAj Then
                                HorAngles(C1) = 360
                            Else
                                HorAngles(C1) = TempHorAngles(C1)
                            End If
                            For L1 = 1 To NumAi
                                'set last value same as first value
                                If C1 = NumAj Then
                                    Candela(C1, L1) = InputCdsArray(1, L1)
                                Else
                                    Candela(C1, L1) = InputCdsArray(C1, L1)
                                End If
                            Next L1
                        Next C1
                    Else
                        ReDim HorAngles(0 To NumAj)
                        ReDim Candela(0 To NumAj, 0 To NumAi)
                        For C1 = 1 To NumAj
                            HorAngles(C1) = TempHorAngles(C1)
                            For L1 = 1 To NumAi
                                Candela(C1, L1) = InputCdsArray(C1, L1)
                            Next L1
                        Next C1
                    End If
                Case 3
                    ' Type B symmetry is completely symmetric about easterly
                    ' and westerly directions and repeats itself six times.  Type C
                    ' photometry is three times symmetric about the 0-90 and 
                    ' 180-270 planes and repeats itself twice. For type B symmetry,
                    ' must go from Horizontal angles of 5 to 90 and transform to
                    ' type C symmetry and angles between 0 and 90 degrees.
                    ReDim HorAngles(0 To NumAj)
                    ReDim Candela(0 To NumAj, 0 To NumAi)
                    For C1 = 1 To NumAj
                        ' Angles are reversed and mapped as 270 minus the read angle. With 13
                        ' planes from 0 to 180, HorAngles(1) = 90 and HorAngles(13) = 270. The
                        ' candela rows keep their read order.
                        HorAngles(C1) = 270 - TempHorAngles(NumAj + 1 - C1)
                        For L1 = 1 To NumAi
                            Candela(C1, L1) = InputCdsArray(C1, L1)
                        Next
                    Next C1
                Case Else
                    ReDim HorAngles(0 To NumAj)
                    ReDim Candela(0 To NumAj, 0 To NumAi)
                    For C1 = 1 To NumAj
                        HorAngles(C1) = TempHorAngles(C1)
                        For L1 = 1 To NumAi
                            Candela(C1, L1) = InputCdsArray(C1, L1)
                        Next L1
                    Next C1
            End Select

            ' Look for non-circularly symmetric candela values
            VertAdjust = False
            ' MaxCD is not cleared first, so a value passed in above every candela is kept here;
            ' gsbPhotometricData below sets the maximum and angles that are returned. On a tie,
            ' the larger vertical angle wins.
            For C1 = 1 To NumAj
                For L1 = 1 To NumAi
                    If Candela(C1, L1) > MaxCD Then
                        MaxCD = Candela(C1, L1)
                        MaxCdVertAngle = VertAngles(L1)
                        MaxCdHorAngle = HorAngles(C1)
                    ElseIf Candela(C1, L1) = MaxCD Then
                        If VertAngles(L1) > MaxCdVertAngle Then
                            MaxCD = Candela(C1, L1)
                            MaxCdVertAngle = VertAngles(L1)
                            MaxCdHorAngle = HorAngles(C1)
                        End If
                    End If
                    ' Get max candela value at 0 degree vertical angle
                    If (C1 = 1) And (L1 = VertAng1) Then
                        MaxCandela1 = Candela(C1, L1)
                    Else
                        'get candela at nadir
                        If (L1 = VertAng1) Then
                            If Candela(C1, L1) <> MaxCandela1 Then
                                VertAdjust = True
                            End If
                        End If
                    End If
                Next L1
            Next C1

            'do not allow mult planes so that illum and cd values correspond
            If VertAdjust Then
                ' This exit comes after the file was already closed at ErrorHandler.
                RtnErrMsg = RtnErrMsg & agiPhotoErr22
                InputPhotoFileEulumdat = False
                Exit Function
            End If

            ' Get luminance values
            Factor = 1
            ' MaxCdLumOutput is still 0 on this first call. The second call repeats it with the
            ' computed output.
            Call Module1.gsbPhotometricData(NumberLamps, LumensPerLamp, PhotoType, _
                NumAi, NumAj, VertAngles, HorAngles, Candela, Factor, MaxCdLumOutput, UnitsType, _
                LumLength, LumWidth, LumHeight, BallastFactor, Watts, MaxCD, _
                MaxCdVertAngle, MaxCdHorAngle, PlotInit, Multiplied)

            If LumensPerLamp = -1 Then
                MaxCdLumOutput = CalcLuminaireLumens()
            Else
                ' For example, 2 lamps of 2500 lm give 5000.
                MaxCdLumOutput = LumensPerLamp * NumberLamps
            End If
            Call Module1.gsbPhotometricData(NumberLamps, LumensPerLamp, PhotoType, _
                NumAi, NumAj, VertAngles, HorAngles, Candela, Factor, MaxCdLumOutput, UnitsType, _
                LumLength, LumWidth, LumHeight, BallastFactor, Watts, MaxCD, _
                MaxCdVertAngle, MaxCdHorAngle, PlotInit, Multiplied)

            InputPhotoFileEulumdat = True
            Exit Function

        Catch ex As Exception
            ' Any exception, such as a missing file or an unparsable field, ends here with |23
            ' added to whatever codes were already present.
            InputPhotoFileEulumdat = False
            RtnErrMsg = RtnErrMsg & agiPhotoErr23
            Dim tmpInt1 As Integer() = New Integer() {inFile}
            FileClose(tmpInt1)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Reads one CIBSE TM14 file into the ByRef outputs, with the same contract as InputPhotoFile
    ''' and InputPhotoFileEulumdat: True on success, False with "|n" codes in RtnErrMsg otherwise.
    ''' </summary>
    Public Function InputPhotoFileTM14(ByRef FileName As String, _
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

        ' Fields read, in this order (CIBSE TM14 standard file format, 1988); text fields take a
        ' line each, numbers are separated by commas or line ends:
        '  1 to 5  test reference, manufacturer, luminaire reference, luminaire description and
        '          lamp description: Keywords [TEST], [MANUFAC], [LUMCAT], [LUMINAIRE], [LAMP]
        '  6       number of lamps, lamp flux in lm (per luminaire when the lamp count is
        '          negative), input watts, ballast factor (0 means 1)
        '  7       luminaire length, width and height in mm
        '  8       intensity units: 1 = cd per 1000 lm, 2 = cd
        '  9       symmetry: 0 none (C planes to 360), 1 rotational (C0 only), 2 about C0-C180
        '          (C0 to C180), 3 quadrant (C0 to C90)
        ' 10       number of C planes, number of gamma angles
        ' 11       C angles, then gamma angles, each ascending
        ' 12       intensities, the gamma angles of the first C plane first
        Dim inFile, NumC, NumG, C1, L1, IntensityUnits, Symmetry As Short
        Dim Keys() As String = {"[TEST] ", "[MANUFAC] ", "[LUMCAT] ", "[LUMINAIRE] ", "[LAMP] "}
        Dim FluxFactor, MaxCdLumOutput, Factor As Single
        Dim InclCdlGT0, Dummy As Boolean
        Dim i1 As Double

        RtnErrMsg = ""
        Try
            inFile = FreeFile()
            FileOpen(inFile, FileName, OpenMode.Input)
            ReDim Keywords(5)
            For C1 = 1 To 5
                Keywords(C1) = Keys(C1 - 1) & LineInput(inFile)
            Next C1
            Input(inFile, NumberLamps)
            Input(inFile, LumensPerLamp)
            Input(inFile, Watts)
            Input(inFile, BallastFactor)
            If BallastFactor = 0 Then BallastFactor = 1
            Input(inFile, LumLength)
            Input(inFile, LumWidth)
            Input(inFile, LumHeight)
            LumLength = LumLength / 1000
            LumWidth = LumWidth / 1000
            LumHeight = LumHeight / 1000
            Input(inFile, IntensityUnits)
            Input(inFile, Symmetry)
            Input(inFile, NumC)
            Input(inFile, NumG)
            If NumberLamps = 0 Then RtnErrMsg = RtnErrMsg & agiPhotoErr3
            If LumensPerLamp <= 0 Then RtnErrMsg = RtnErrMsg & agiPhotoErr4
            If IntensityUnits < 1 Or IntensityUnits > 2 Or Symmetry < 0 Or Symmetry > 3 Or NumC < 1 Or NumG < 1 Then RtnErrMsg = RtnErrMsg & agiPhotoErr6
            If RtnErrMsg <> "" Then GoTo ErrorHandler

            ReDim HorAngles(NumC), VertAngles(NumG), Candela(NumC, NumG)
            For C1 = 1 To NumC
                If EOF(inFile) Then
                    RtnErrMsg = RtnErrMsg & agiPhotoErr14
                    GoTo ErrorHandler
                End If
                Input(inFile, HorAngles(C1))
                If C1 > 1 AndAlso HorAngles(C1) <= HorAngles(C1 - 1) Then RtnErrMsg = RtnErrMsg & agiPhotoErr15
            Next C1
            For L1 = 1 To NumG
                If EOF(inFile) Then
                    RtnErrMsg = RtnErrMsg & agiPhotoErr8
                    GoTo ErrorHandler
                End If
                Input(inFile, VertAngles(L1))
                If L1 > 1 AndAlso VertAngles(L1) <= VertAngles(L1 - 1) Then RtnErrMsg = RtnErrMsg & agiPhotoErr9
            Next L1

            ' Intensities per 1000 lm are scaled by the flux in kilolumens, as for EULUMDAT.
            FluxFactor = 1
            If NumberLamps > 0 Then
                If IntensityUnits = 1 Then FluxFactor = LumensPerLamp * NumberLamps / 1000
            Else
                If IntensityUnits = 1 Then FluxFactor = LumensPerLamp / 1000
                NumberLamps = Math.Abs(NumberLamps)
                LumensPerLamp = -1
            End If
            For C1 = 1 To NumC
                For L1 = 1 To NumG
                    If EOF(inFile) Then
                        RtnErrMsg = RtnErrMsg & agiPhotoErr20
                        GoTo ErrorHandler
                    End If
                    Input(inFile, i1)
                    If i1 < 0 Then
                        RtnErrMsg = RtnErrMsg & agiPhotoErr21
                        GoTo ErrorHandler
                    End If
                    If i1 > 0 Then InclCdlGT0 = True
                    Candela(C1, L1) = i1 * FluxFactor
                Next L1
            Next C1
            If InclCdlGT0 = False Then RtnErrMsg = RtnErrMsg & agiPhotoErr32

ErrorHandler:
            FileClose(inFile)
            If RtnErrMsg <> "" Then
                InputPhotoFileTM14 = False
                Exit Function
            End If

            ' A full table that stops short of 360 gets a 360 plane equal to C0.
            If Symmetry = 0 And HorAngles(NumC) <> 360 Then
                Dim ReadCandela(,) As Double = Candela
                NumC = NumC + 1
                ReDim Preserve HorAngles(NumC)
                ReDim Candela(NumC, NumG)
                HorAngles(NumC) = 360
                For C1 = 1 To NumC
                    For L1 = 1 To NumG
                        Candela(C1, L1) = ReadCandela(If(C1 = NumC, 1, C1), L1)
                    Next L1
                Next C1
            End If

            Multiplier = 1
            PhotoType = 1
            UnitsType = 2
            TiltInclude = False
            Factor = 1
            Call Module1.gsbPhotometricData(NumberLamps, LumensPerLamp, PhotoType, NumG, NumC, VertAngles, HorAngles, Candela, Factor, MaxCdLumOutput, UnitsType, _
                LumLength, LumWidth, LumHeight, BallastFactor, Watts, MaxCD, MaxCdVertAngle, MaxCdHorAngle, Dummy, Dummy)
            If LumensPerLamp = -1 Then
                MaxCdLumOutput = CalcLuminaireLumens()
            Else
                MaxCdLumOutput = LumensPerLamp * NumberLamps
            End If
            Call Module1.gsbPhotometricData(NumberLamps, LumensPerLamp, PhotoType, NumG, NumC, VertAngles, HorAngles, Candela, Factor, MaxCdLumOutput, UnitsType, _
                LumLength, LumWidth, LumHeight, BallastFactor, Watts, MaxCD, MaxCdVertAngle, MaxCdHorAngle, Dummy, Dummy)
            InputPhotoFileTM14 = True

        Catch ex As Exception
            InputPhotoFileTM14 = False
            RtnErrMsg = RtnErrMsg & agiPhotoErr23
            FileClose(inFile)
        End Try
    End Function

    ''' <summary>
    ''' Appends the grid lines and labels for a Cartesian candela plot to the passed arrays. X spans
    ''' -90 to 90 degrees across PlotSize, and Y runs from 0 to PlotSize.
    ''' </summary>
    Public Sub PlotCartesian(ByRef PlotSize As Single, _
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

        ' Draw x and y axis lines in region centered around the
        ' origin of radius dimension "PlotSize".
        ' Divide x axis into 180/n+1 = degrees intervals where n is even.
        ' Divide y axis into n equal-length intervals.
        ' Draw lines parallel to y (vertical) axis for each degree mark
        ' along x (horizontal) axis.
        ' Draw lines for points which intersect a horizontal line from the
        ' vertical interval marks with a line drawn to the origin.

        Const n As Short = 4
        ' Label vertical and horizontal axes
        Dim i1 As Integer

        ' With PlotSize 4, xValPlot is 4/180 per degree, so 90 degrees lands on xtPlot = 2.
        Dim xoPlot As Single, yo1Plot As Single, xtPlot As Single, yt1Plot As Single
        Dim xValPlot As Single, yValPlot As Single, DgrIncr As Single, yFactor As Single
        Dim ValIncr As Single
        Dim X1 As Single, Y1 As Single, X2 As Single, Y2 As Single
        Dim DgrStep As Single, ValLine As Single, ValStep As Single

        'amount of the increment value added to 0 and Max CD for
        'number and labeling lines
        ValIncr = MaxCD / n / 4

        ' Leftmost point on x axis. One radius length left from
        ' origin at (0,0)
        xoPlot = -PlotSize / 2

        ' Rightmost point on x axis. One radius length right from
        ' origin at (0,0)
        xtPlot = PlotSize / 2
        yo1Plot = 0    ' Yo and yt are equal for x axis
        yt1Plot = PlotSize

        ' xValPlot and yvalPlot are the distance factors per degree and 
        ' per value increment.
        xValPlot = PlotSize / (180)
        ' MaxCD plus ValIncr maps to PlotSize. For MaxCD 1600, ValIncr is 100 and the scale is
        ' PlotSize/1700. A MaxCD of 0 makes the scale infinite rather than raising an error.
        yValPlot = PlotSize / (MaxCD + ValIncr)

        'Plot perimeter border, if True
        If InclBorder Then
            'draw top line
            X1 = xoPlot
            ' The four border lines are chained, each starting where the previous one ended.
            Y1 = yo1Plot
            X2 = xtPlot
            Y2 = yo1Plot
            Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, _
                X1, Y1, X2, Y2)

            'draw right side
            X1 = X2
            Y1 = Y2
            X2 = xtPlot
            Y2 = yt1Plot
            Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, _
                X1, Y1, X2, Y2)

            'draw bottom line
            X1 = X2
            Y1 = Y2
            X2 = xoPlot
            Y2 = yt1Plot
            Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, _
                X1, Y1, X2, Y2)

            'draw left side
            X1 = X2
            Y1 = Y2
            X2 = xoPlot
            Y2 = yo1Plot
            Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, _
                X1, Y1, X2, Y2)
        End If


        '*****************************************************************
        ' Put in the angle degree marks along the x axis (horizontal axis)
        ' and draw the radial lines from the zero point.
        '*****************************************************************
        DgrIncr = -90
        DgrStep = 30
        ' Draws seven vertical lines at -90, -60, ... 90 degrees, each running from the lowest
        ' grid line up to PlotSize.
        For i1 = 1 To 7
            ' Draw the radial lines from the zero point to the picture border.
            X1 = DgrIncr * xValPlot
            Y1 = (yo1Plot + ValIncr) * yValPlot
            X2 = DgrIncr * xValPlot
            Y2 = yt1Plot
            Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, _
                X1, Y1, X2, Y2)
            DgrIncr = DgrIncr + DgrStep
        Next i1

        '*****************************************************************
        ' Put in the degree marks along the y axis (vertical axis) in the 
        ' x plot line. Each increment value corresponds to one of the
        ' evenly spaced degree marks going from left to right. With type
        ' B photometry available, this should be evenly spaced from 5 
        ' on up to Max angle value.
        '*****************************************************************
        ValLine = ValIncr
        ValStep = MaxCD / 4
        ' Draws five horizontal lines at ValIncr + k*MaxCD/4. For MaxCD 1600 these sit at 100,
        ' 500, 900, 1300 and 1700, the last at the top edge.
        For i1 = 1 To 5
            X1 = xoPlot
            Y1 = ValLine * yValPlot
            X2 = xtPlot
            Y2 = ValLine * yValPlot
            Call gsbAddPlotLine(LineColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, _
                X1, Y1, X2, Y2)
            ValLine = ValLine + ValStep

            'this should plot for type B
            If InclLabels Then
                X1 = 0
                ' Y1 still holds the height of the line just drawn, so each label sits on its
                ' line. Labels show whole candela: 0, 400, 800, 1200, 1600.
                Call gsbAddPlotLabel(LabelColor, LabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, X1, Y1, gfnRoundOverloadD(MaxCD * ((i1 - 1) / 4), 0))
            End If

        Next i1


        '*********************************************************************
        ' Above axis: Label the angle measurement on the horizontal axis
        ' Note that #12 Arial narrow with border prints correctly 15 chars / inch
        ' Label interval is a .25 inches (3.75 chars) wide.
        '*********************************************************************
        If InclLabels Then
            DgrIncr = -90
            DgrStep = 30
            For i1 = 1 To 7
                ' The 0 label is skipped, but the jump still reaches the angle step.
                If DgrIncr = 0 Then GoTo NextLblPos

                ' Labels Lightscape may get 0 & 360 for  single label for both?
                If DgrIncr > 0 Then
                    ' Positive labels are moved 8.5 degrees left so their text ends near their
                    ' line. Negative labels start at their line.
                    X1 = ((DgrIncr - (0.5 * 17)) * xValPlot)
                Else
                    X1 = DgrIncr * xValPlot
                End If
                Y1 = (yo1Plot + ValIncr) * yValPlot
                Call gsbAddPlotLabel(LabelColor, LabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, X1, Y1, DgrIncr)
NextLblPos:
                DgrIncr = DgrIncr + DgrStep
            Next i1
        End If

    End Sub

    ''' <summary>
    ''' Traces one polar candela curve from the global angle tables, along the horizontal or
    ''' vertical axis. Lines and a single label are appended to the passed arrays.
    ''' </summary>
    Public Sub PlotTypeBPolar(ByRef PlotSize As Single, _
                             ByRef Axis As Short, _
                             ByRef AxisColor As Integer, _
                             ByRef PlotX1() As Single, _
                             ByRef PlotY1() As Single, _
                             ByRef PlotX2() As Single, _
                             ByRef PlotY2() As Single, _
                             ByRef PlotColor() As Integer, _
                             ByRef InclLabels As Boolean, _
                             ByRef LabelColor As Integer, _
                             ByRef LabelFontFlag As Integer, _
                             ByRef LabelStr As String, _
                             ByRef MaxCD As Double, _
                             ByRef PlotLabel() As String, _
                             ByRef PlotLabelX() As Single, _
                             ByRef PlotLabelY() As Single, _
                             ByRef PlotLabelColor() As Integer, _
                             ByRef PlotLabelFontFlag() As Integer)

        'PlotType A data reduction and Plotting subroutine for a type B
        'photometry file.

        '**********************************************************
        'Data Dictionary

        ' Zcd          Variable to hold data from subroutine returning
        '               the polar candela values to be plotted.  This
        '               allows the polar point to be translated *after*
        '               obtaining the polar candela value
        ' IsCdSet      Boolean value indicating whether the label has been
        '               placed at a plot point or not.
        Dim IsCdSet As Boolean
        Dim Zcd As Double
        Dim EndIndex As Short
        Dim CdIndex As Integer
        Dim AngleIndex As Short
        Dim HorAngle As Single
        Dim VertAngle As Single
        Dim Thetad As Single
        Dim Thetax As Single
        Dim CdZ As Single
        Dim seedx As Single        ' x coordinate of seed point
        Dim seedy As Single        ' y coordinate of seed point
        Dim PlotSetRaduis As Single
        Dim PlotOrigx As Single
        Dim PlotOrigy As Single
        Dim X1 As Single
        Dim Y1 As Single

        IsCdSet = False
        PlotSetRaduis = PlotSize
        ' The origin is the plot centre. The radius is scaled so that MaxCD reaches half of
        ' PlotSize.
        PlotOrigx = (PlotSetRaduis + 0) / 2
        PlotOrigy = (PlotSize + 0) / 2

        If Axis = 0 Then    '0 = Horizontal

            ' If the table does not start at -90, the loop first walks negative indexes to mirror
            ' the angles. With angles 0, 45 and 90, the indexes -3, -2, 1, 2, 3 give -90, -45, 0,
            ' 45, 90.
            If gsnHorAngles(1) <> -90 Then
                EndIndex = -ginNumberofHorAngles
            Else
                EndIndex = 1
            End If
            VertAngle = 0
            IsCdSet = False
            For CdIndex = EndIndex To ginNumberofHorAngles
                ' Changing the loop variable here makes the loop continue from 2, so the mirror of
                ' angle 1 is never drawn.
                If CdIndex = -1 Then CdIndex = 1        ' compensate for -0 (no negative zero value)

                ' Negative indexes mirror the horizontal angles.
                AngleIndex = Math.Abs(CdIndex)
                HorAngle = gsnHorAngles(AngleIndex)
                If CdIndex < 0 Then HorAngle = -HorAngle
                Thetax = HorAngle

                'get horizontal candela value for angle thetax.
                Module1.gsbGetCDValue(HorAngle, VertAngle, Zcd)

                ' Angle in radians
                Thetad = Thetax * CSng(pi / 180)

                'Translated candela value
                CdZ = Zcd * (PlotOrigx / MaxCD)

                ' Converting polar to rectangular coordinates relative to the origin.
                seedx = PlotOrigx + CSng(Math.Sin(Thetad)) * CdZ
                ' 0 degrees lies on the -y side of the origin and 90 degrees on the +x side. For
                ' PlotSize 4, MaxCD 1000 and Zcd 500, the point is 1 unit from the origin.
                seedy = PlotOrigy - CSng(Math.Cos(Thetad)) * CdZ

                ' If we have a seed point (first time through loop) and the
                ' end point and the point encountered here, add both points to the
                ' plotting arrays. Set the point encountered here as the
                ' new "seed point".
                If CdIndex > EndIndex Then
                    ' First proper plot point is encountered
                    Call gsbAddPlotLine(AxisColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, X1, Y1, seedx, seedy)
                End If
                ' The first point only seeds X1 and Y1. Each later point draws a line from the
                ' previous one.
                X1 = seedx        ' Sets current point as seed point.
                Y1 = seedy        ' Sets current point as seed point.

                ' Put a label on the first point past an angle
                ' of 20 degrees.
                If InclLabels And (Not IsCdSet And Thetax > 20) Then
                    Dim labelColr As Integer
                    If LabelColor = -1 Then
                        labelColr = AxisColor
                    Else
                        labelColr = LabelColor
                    End If
                    Call gsbAddPlotLabel(labelColr, LabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, X1, Y1, LabelStr)
                    IsCdSet = True
                End If

            Next CdIndex        ' End of Horizontal angle points plot loop.

        Else                    ' if Plot Axis is Vertical
            ' The vertical axis uses the same mirroring and index skip as the horizontal branch.
            If gsnVertAngles(1) <> -90 Then
                EndIndex = -ginNumberofVertAngles
            Else
                EndIndex = 1
            End If
            HorAngle = 0
            IsCdSet = False
            For CdIndex = EndIndex To ginNumberofVertAngles
                If CdIndex = -1 Then CdIndex = 1        ' compensate for -0 (no negative zero value)

                ' Negative indexes mirror the vertical angles.
                AngleIndex = Math.Abs(CdIndex)
                VertAngle = gsnVertAngles(AngleIndex)
                If CdIndex < 0 Then VertAngle = -VertAngle
                Thetax = VertAngle

                'get vertical candela value for angle thetax.
                Module1.gsbGetCDValue(HorAngle, VertAngle, Zcd)

                ' Angle requires to be in radians
                Thetad = Thetax * CSng(pi / 180)

                ' Translated candela value
                CdZ = Zcd * (PlotOrigx / MaxCD)

                ' Converting polar to rectangular coordinates relative to the
                '  origin.
                seedx = PlotOrigx + CSng(Math.Sin(Thetad)) * CdZ
                seedy = PlotOrigy - CSng(Math.Cos(Thetad)) * CdZ

                ' If we have a seed point (second time through loop) and the
                ' end point and the point encountered here, add both points to the
                ' plotting arrays. Set the point encountered here as the
                ' new "seed point".
                If CdIndex > EndIndex Then    ' First proper plot point is encountered
                    Call gsbAddPlotLine(AxisColor, PlotX1, PlotY1, PlotX2, PlotY2, PlotColor, X1, Y1, seedx, seedy)
                End If
                X1 = seedx        ' Sets current point as seed point.
                Y1 = seedy        ' Sets current point as seed point.
                ' The vertical curve is labelled at the first point beyond -30 degrees.
                If InclLabels And (Not IsCdSet And Thetax > -30) Then
                    Dim labelColr As Integer
                    If LabelColor = -1 Then
                        labelColr = AxisColor
                    Else
                        labelColr = LabelColor
                    End If
                    Call gsbAddPlotLabel(labelColr, LabelFontFlag, PlotLabelX, PlotLabelY, PlotLabel, PlotLabelColor, PlotLabelFontFlag, X1, Y1, LabelStr)
                    IsCdSet = True
                End If

            Next CdIndex    'End Of Vertical angle points plot loop.
        End If

    End Sub


End Class
