' Reads an IES photometric file into caller-supplied arrays and values, checks it, and hands the
' result on through gsbPhotometricData. It also derives zonal lumens for a given tilt, roll and
' spin, and turns zonal lumen values into backlight, uplight and glare ratings using limit tables
' from a rating file. InputPhotoFile collects every validation failure in RtnErrMsg and returns
' False if any were found, so callers must check the message as well as the result. CalcBUGRating
' keeps the parsed rating tables in the shared LCSRating structure and reads the file only while
' its description is empty, so later calls reuse the tables first loaded. Arrays are filled from
' index 1, and index 0 is left unused.
Imports Microsoft.VisualBasic.FileIO
Imports System.Math
Imports System.Drawing.Imaging

Partial Public Class utilities
    Implements IDisposable

    '-------------------------------------------------------------------------------------------------------------------------------
    ' errors related to Read data from the IES photometric file - locally defined errors (errors 5000 to 5099)

    '========================================================================================================================================================
    '========================================================================================================================================================
    Public Function InputPhotoFile(ByRef FileName As String, ByRef Keywords() As String, ByRef TiltInclude As Boolean, _
            ByRef LampGeo As Short, ByRef TiltAngles() As Single, ByRef TiltFactors() As Single, ByRef NumberLamps As Short, _
            ByRef LumensPerLamp As Single, ByRef Multiplier As Single, ByRef PhotoType As Short, ByRef UnitsType As Short, ByRef LumWidth As Single, _
            ByRef LumLength As Single, ByRef LumHeight As Single, ByRef BallastFactor As Single, ByRef Watts As Single, _
            ByRef VertAngles() As Single, ByRef HorAngles() As Single, ByRef Candela(,) As Double, _
            ByRef MaxCD As Double, ByRef MaxCdVertAngle As Single, ByRef MaxCdHorAngle As Single, _
            ByRef RtnErrMsg As String) As Boolean

        Dim I As Integer, J As Integer, k As Integer, Max As Short, TiltNumPts As Integer, NumKeywords As Integer
        Dim BadPhotoFile As Boolean, TotalLumens As Single
        Dim FileNum As Short, TempStr As String, CenterBeamCD As Double
        Dim ErrStr As String = Nothing, TempVar As Object = Nothing
        Dim keywordString As String
        Dim UplightZero As Boolean, UplightNonZero As Boolean, DownlightZero As Boolean

        InputPhotoFile = False

        RtnErrMsg = ""

        ' An exception inside, such as a conversion failure when a field is not numeric, goes to
        ' the Catch, which adds agiPhotoErr23, closes the file and returns False.
        Try
            ' open the photometric file
            FileNum = FreeFile()
            FileOpen(FileNum, FileName, OpenMode.Input)

            ' read the keywords, if any, and load them into an array (starting at Keywords(1) ... Keywords(NumKeywords)
            NumKeywords = 0
            ' Header lines are read whole until the TILT= line. A line containing ']' is stored as
            ' the bracketed part followed by the trimmed text after it (at most 255 characters,
            ' passed through gfnRemoveChr with "|"). Any other line is stored unchanged. Keywords
            ' grows by one per line, so Keywords(0) stays unused.
            Do While Not EOF(FileNum)
                BadPhotoFile = False
                TempStr = LineInput(FileNum)
                Max = InStr(TempStr, "]")
                If Max > 0 Then
                    keywordString = Trim(Mid(TempStr, Max + 1, 255))
                    keywordString = gfnRemoveChr(keywordString, "|", "", "")
                    ErrStr = Mid(TempStr, 1, Max)
                    NumKeywords = NumKeywords + 1
                    ReDim Preserve Keywords(NumKeywords)
                    Keywords(NumKeywords) = ErrStr & keywordString
                Else
                    ' Only the TILT= line ends the header loop. INCLUDE is tested on the seven
                    ' characters after the equals sign and NONE on four, and any other text
                    ' records agiPhotoErr2.
                    If Left(TempStr, 5) = "TILT=" Then
                        If Trim(Mid(TempStr, 6, 7)) = "INCLUDE" Then
                            TiltInclude = True
                        ElseIf Trim(Mid(TempStr, 6, 4)) = "NONE" Then
                            TiltInclude = False
                        Else
                            RtnErrMsg = RtnErrMsg & agiPhotoErr2
                            Exit Do
                        End If
                        Exit Do
                    Else
                        NumKeywords = NumKeywords + 1
                        ReDim Preserve Keywords(NumKeywords)
                        Keywords(NumKeywords) = TempStr
                    End If
                End If
            Loop

            ' The tilt block holds the lamp geometry, the count of tilt points, then all angles
            ' followed by all factors. Both arrays are sized to the count and filled from index 1.
            If TiltInclude Then
                ' input the Tilt angle data
                Input(FileNum, TempVar)
                LampGeo = CInt(TempVar)
                Input(FileNum, TempVar)
                TiltNumPts = CType(TempVar, Integer)
                ReDim TiltAngles(TiltNumPts)
                ReDim TiltFactors(TiltNumPts)
                For J = 1 To TiltNumPts
                    Input(FileNum, TempVar)
                    TiltAngles(J) = CType(TempVar, Single)
                Next
                For J = 1 To TiltNumPts
                    Input(FileNum, TempVar)
                    TiltFactors(J) = CType(TempVar, Single)
                Next
            End If

            ' input lamp, photometric and physical dimensional data
            Input(FileNum, TempVar)
            ' The lamp count is read as Single so a fractional value can be reported. The
            ' conversion to Short then rounds a tie to the nearest even integer, so 2.5 records
            ' agiPhotoErr27 and stores 2.
            Dim tempNumberLamps As Single = CType(TempVar, Single)
            If tempNumberLamps <> Int(tempNumberLamps) Then
                RtnErrMsg = RtnErrMsg & agiPhotoErr27
            End If
            NumberLamps = CType(tempNumberLamps, Short)
            If NumberLamps <= 0 Then RtnErrMsg = RtnErrMsg & agiPhotoErr3

            Input(FileNum, TempVar)
            LumensPerLamp = CType(TempVar, Single)
            ' Only positive lumens or exactly -1 pass. A value of -1 later makes the total come
            ' from CalcLuminaireLumens instead of lumens times lamps. A value of 0 or -2 records
            ' agiPhotoErr4.
            If LumensPerLamp > 0 Or LumensPerLamp = -1 Then
            Else
                RtnErrMsg = RtnErrMsg & agiPhotoErr4
            End If

            Input(FileNum, TempVar)
            Multiplier = CType(TempVar, Single)
            If Multiplier <= 0 Then RtnErrMsg = RtnErrMsg & agiPhotoErr5

            Input(FileNum, TempVar)
            ' NumV and NumH size the angle and candela arrays below, so they must be read before
            ' those arrays are dimensioned.
            Dim NumV As Integer = CType(TempVar, Integer)
            Input(FileNum, TempVar)
            Dim NumH As Integer = CType(TempVar, Integer)

            'read photometric coordinate type
            Input(FileNum, TempVar)
            ' In the checks below, 1 is treated as type C and 2 as type B; any other value records
            ' agiPhotoErr6.
            Dim TempShort As Short = CType(TempVar, Short)
            If TempShort = 1 Then TempShort = 1
            If TempShort = 2 Then TempShort = 2
            PhotoType = CType(TempShort, Short)
            If PhotoType <> 1 And PhotoType <> 2 Then RtnErrMsg = RtnErrMsg & agiPhotoErr6

            Input(FileNum, TempVar)
            UnitsType = CType(TempVar, Short)
            Input(FileNum, TempVar)
            LumWidth = CType(TempVar, Single)
            Input(FileNum, TempVar)
            LumLength = CType(TempVar, Single)
            ' LineInput, not Input, takes the last field of a line so the line ending is consumed
            ' and the next Input starts on the following line. The same pattern ends every line
            ' group below.
            TempVar = LineInput(FileNum)
            LumHeight = CType(TempVar, Single)

            Input(FileNum, TempVar)
            BallastFactor = CType(TempVar, Single)
            If BallastFactor <= 0 Then RtnErrMsg = RtnErrMsg & agiPhotoErr7

            ' The middle field of this line is read into TempShort and not kept; watts are taken
            ' from the rest of the line.
            Input(FileNum, TempVar)
            TempShort = CType(TempVar, Short)
            TempVar = LineInput(FileNum)
            Watts = CType(TempVar, Single)

            ' input the vertical angles
            ReDim VertAngles(NumV), HorAngles(NumH), Candela(NumH, NumV)
            ' Vertical angles must rise strictly. Each angle that is not above its predecessor
            ' records agiPhotoErr9, but reading goes on. Running out of data jumps to
            ' ExitInputPhotoFile, which skips the remaining checks.
            For k = 1 To NumV
                If EOF(FileNum) Then
                    RtnErrMsg = RtnErrMsg & agiPhotoErr8
                    GoTo ExitInputPhotoFile
                End If
                If k <> NumV Then
                    Input(FileNum, TempVar)
                    VertAngles(k) = CType(TempVar, Single)
                Else
                    TempVar = LineInput(FileNum)
                    VertAngles(k) = CType(TempVar, Single)
                End If
                If k > 1 Then
                    If VertAngles(k) <= VertAngles(k - 1) Then RtnErrMsg = RtnErrMsg & agiPhotoErr9
                End If
            Next
            ' For type C, Max picks the vertical angle where all horizontal planes meet. With
            ' angles 0 to 90 it is index 1 (0 degrees); with 90 to 180 it is index NumV (180
            ' degrees). The first angle must be 0 or 90 and the last must be 90 or 180.
            If PhotoType = 1 Then
                ' determine which angle is nadir for a type C photometric file
                If VertAngles(1) = 90 Then
                    Max = NumV
                Else
                    Max = 1
                End If
                If VertAngles(1) <> 0 And VertAngles(1) <> 90 Then RtnErrMsg = RtnErrMsg & agiPhotoErr10
                If VertAngles(NumV) <> 90 And VertAngles(NumV) <> 180 Then RtnErrMsg = RtnErrMsg & agiPhotoErr11
            ElseIf PhotoType = 2 Then
                ' Type B vertical angles must start at 0 or -90 and end at 90.
                If VertAngles(1) <> 0 And VertAngles(1) <> -90 Then RtnErrMsg = RtnErrMsg & agiPhotoErr12
                If VertAngles(NumV) <> 90 Then RtnErrMsg = RtnErrMsg & agiPhotoErr13
            End If

            ' input the horizontal angles
            For k = 1 To NumH
                If EOF(FileNum) Then
                    RtnErrMsg = RtnErrMsg & agiPhotoErr14
                    GoTo ExitInputPhotoFile
                End If
                If k <> NumH Then
                    Input(FileNum, TempVar)
                    HorAngles(k) = CType(TempVar, Single)
                Else
                    TempVar = LineInput(FileNum)
                    HorAngles(k) = CType(TempVar, Single)
                End If
                If k > 1 Then
                    If HorAngles(k) <= HorAngles(k - 1) Then RtnErrMsg = RtnErrMsg & agiPhotoErr15
                End If
            Next
            ' Type C horizontal angles start at 0 or 90. A start at 90 must end at 270, and a
            ' start at 0 may end only at 0, 90, 180 or 360; for example, 0 to 180 covers half the
            ' luminaire.
            If PhotoType = 1 Then
                If HorAngles(1) <> 0 And HorAngles(1) <> 90 Then RtnErrMsg = RtnErrMsg & agiPhotoErr16
                If HorAngles(1) = 90 And HorAngles(NumH) <> 270 Then RtnErrMsg = RtnErrMsg & agiPhotoErr17
                If HorAngles(1) = 0 Then
                    If HorAngles(NumH) <> 0 And HorAngles(NumH) <> 90 And HorAngles(NumH) <> 180 And HorAngles(NumH) <> 360 Then RtnErrMsg = RtnErrMsg & agiPhotoErr18
                End If
            ElseIf PhotoType = 2 Then
                ' Type B horizontal angles must start at 0 or -90 and end at 90. A breach records
                ' agiPhotoErr25 or agiPhotoErr19 respectively.
                If HorAngles(1) <> 0 And HorAngles(1) <> -90 Then RtnErrMsg = RtnErrMsg & agiPhotoErr25
                If HorAngles(NumH) <> 90 Then RtnErrMsg = RtnErrMsg & agiPhotoErr19
            End If

            ' input the candela data and apply the multiplier factor
            BadPhotoFile = False
            ' The flag becomes True on any positive candela value in the whole table, so
            ' agiPhotoErr32 is recorded only when every value is zero.
            UplightNonZero = False
            ' Values are read one horizontal plane at a time, NumV values each. The last value of
            ' each plane is taken with LineInput, so every plane must end its line. Candela is
            ' indexed (horizontal, vertical); for example, Candela(2, 5) is the fifth vertical
            ' angle of the second plane.
            For J = 1 To NumH
                For I = 1 To NumV
                    If EOF(FileNum) Then
                        RtnErrMsg = RtnErrMsg & agiPhotoErr20
                        GoTo ExitInputPhotoFile
                    End If
                    If I <> NumV Then
                        Input(FileNum, TempVar)
                        Candela(J, I) = CType(TempVar, Double)
                    Else
                        TempVar = LineInput(FileNum)
                        Candela(J, I) = CType(TempVar, Double)
                    End If
                    ' error if Candela(I,J) < zero (negative) 
                    If Candela(J, I) < 0 Then
                        RtnErrMsg = RtnErrMsg & agiPhotoErr21
                        GoTo ExitInputPhotoFile
                    End If
                    ' note any non-zero candela value
                    If Candela(J, I) > 0 Then UplightNonZero = True
                    ' The multiplier is applied before the maximum search, so MaxCD is in scaled
                    ' units. For example, a raw 400 with multiplier 1.5 becomes 600.
                    Candela(J, I) = Candela(J, I) * Multiplier

                    ' compute MaxCd, MaxCdVertAngle, MaxCdHorizAngle
                    If Candela(J, I) > MaxCD Then
                        MaxCD = Candela(J, I)
                        MaxCdVertAngle = VertAngles(I)
                        MaxCdHorAngle = HorAngles(J)
                    ElseIf Candela(J, I) = MaxCD Then
                        If VertAngles(I) > MaxCdVertAngle Then
                            MaxCD = Candela(J, I)
                            MaxCdVertAngle = VertAngles(I)
                            MaxCdHorAngle = HorAngles(J)
                        End If
                    End If

                    ' error if value of Candela(J,Max) varies as "J" varies and PhotoType=1.  This means that intensity varies at nadir.  This is unacceptable.
                    If PhotoType = 1 Then
                        If J = 1 And I = Max Then
                            CenterBeamCD = Candela(J, I)
                        Else
                            If I = Max Then
                                If Candela(J, I) <> CenterBeamCD Then BadPhotoFile = True
                            End If
                        End If

                    End If
                Next I
            Next J

            If BadPhotoFile = True Then RtnErrMsg = RtnErrMsg & agiPhotoErr22
            If UplightNonZero = False Then RtnErrMsg = RtnErrMsg & agiPhotoErr32
ExitInputPhotoFile:

            ' The file is closed on both the normal and the early-exit paths before errors are
            ' checked. Any collected message returns False without passing data on.
            FileClose(FileNum)
            If RtnErrMsg <> "" Then
                InputPhotoFile = False
                Exit Function
            End If

            ' here we change the NumV/NumH values to those of the EPL file
            Dim multiplierTemp As Single = 1
            ' pass VertAngles, PhotoType, NumV, Candela, Multiplier, LumWidth, LumLength
            gsbPhotometricData(NumberLamps, LumensPerLamp, PhotoType, NumV, NumH, VertAngles, HorAngles, Candela, _
                 multiplierTemp, TotalLumens, UnitsType, LumLength, LumWidth, LumHeight, BallastFactor, Watts, MaxCD, _
                 MaxCdVertAngle, MaxCdHorAngle, UplightZero, DownlightZero)

            ' The candela values already carry the file multiplier, so both gsbPhotometricData
            ' calls pass a multiplier of 1. The first call comes before TotalLumens is set here;
            ' the second repeats it with the computed total. For example, 2 lamps of 1000 lumens
            ' give 2000.
            If LumensPerLamp = -1 Then
                TotalLumens = CalcLuminaireLumens()
            Else
                TotalLumens = LumensPerLamp * NumberLamps
            End If

            ' pass VertAngles, PhotoType, NumV, Candela, Multiplier, LumWidth, LumLength
            gsbPhotometricData(NumberLamps, LumensPerLamp, PhotoType, NumV, NumH, VertAngles, HorAngles, Candela, _
                multiplierTemp, TotalLumens, UnitsType, LumLength, LumWidth, LumHeight, BallastFactor, Watts, MaxCD, _
                MaxCdVertAngle, MaxCdHorAngle, UplightZero, DownlightZero)

            ' True is returned only when no validation message was collected and both handovers
            ' ran.
            InputPhotoFile = True
        Catch generatedExceptionName As Exception
            ' RtnErrMsg keeps any messages gathered before the exception, with agiPhotoErr23 added
            ' at the end.
            RtnErrMsg = RtnErrMsg & agiPhotoErr23
            FileClose(FileNum)
            InputPhotoFile = False
        End Try
    End Function

    '========================================================================================================================================================
    '========================================================================================================================================================
    Public Sub CalcUWLRLumens(ByRef Tilt As Single, ByRef Roll As Single, ByRef Spin As Single, ByRef RtnTotalLumens As Single, ByRef RtnUplightLumens As Single)
        ' it is assumed that the current photometric data is orientated at the 0, 0, 0 position,
        ' i.e., Tilt = 0, Roll = 0 and Spin = 0.
        Dim I As Short
        Dim NumberCandelaArrayPoints As Short, LumOrientAdder As Single
        Dim BeamLowAngle As Single
        Dim RtnFLLumens As Single, RtnFHLumens As Single
        Dim RtnBLLumens As Single, RtnBHLumens As Single
        Dim defHorAngles() As Single
        Dim VertAngles() As Single
        Dim defVertAngles() As Single, LatConvert As String
        Dim VertConvert As String
        Dim ZoneAngleWidth As Single

        ' make sure type C file has horizontal angles if Tilt <> 0
        If ginPhotoType = 1 And Tilt = 0 And Roll = 0 And Spin = 0 Then
            ' a type C file at the 0, 0, 0 position is used as it is
        Else
            ' write the current luminaire with its data to the temporary file.
            BeamLowAngle = 0
            ' Only a type C file with zero tilt, roll and spin skips conversion. Every other case,
            ' including type B at zero rotation, goes through gsbInitPTxPt and gsbConvertPhotoFile
            ' with range strings spanning 0 to 360 laterally and 0 to 180 vertically.
            Dim DisplayUnits As Short, NumericUnits As Short = 0
            gsbInitPTxPt(DisplayUnits, NumericUnits, BeamLowAngle)
            LatConvert = "0, 360, 5"
            VertConvert = "0, 180, 5"
            ' NumericUnits is set to 0 before the conversion, whatever its value after
            ' gsbInitPTxPt.
            NumericUnits = 0
            gsbConvertPhotoFile(LatConvert, VertConvert, NumericUnits, LumOrientAdder, Tilt, Roll, Spin)
        End If
        ' Twenty points are allocated. defHorAngles and VertAngles are not filled here, so they
        ' reach gsbCalcZonalLumensRoad holding only zeros.
        NumberCandelaArrayPoints = 20
        ReDim defHorAngles(NumberCandelaArrayPoints), VertAngles(NumberCandelaArrayPoints), defVertAngles(NumberCandelaArrayPoints)

        ZoneAngleWidth = 0.25!
        ' BeamLowAngle is reused as the running angle and restarts at one zone width.
        BeamLowAngle = ZoneAngleWidth

        ' defVertAngles(1) to defVertAngles(20) run from 0.25 to 5.0 in steps of 0.25: I=1 gives
        ' 0.25, I=2 gives 0.5, and I=20 gives 5.0.
        For I = 1 To NumberCandelaArrayPoints
            defVertAngles(I) = BeamLowAngle

            BeamLowAngle = BeamLowAngle + ZoneAngleWidth

        Next

        ' calc zone lumens
        gsbCalcZonalLumensRoad(defHorAngles, VertAngles, defVertAngles, RtnFLLumens, RtnFHLumens, RtnBLLumens, RtnBHLumens)

        ' The total adds all four zone results, while uplight adds only RtnFHLumens and
        ' RtnBHLumens.
        RtnTotalLumens = RtnFLLumens + RtnFHLumens + RtnBLLumens + RtnBHLumens
        RtnUplightLumens = RtnFHLumens + RtnBHLumens

    End Sub

    '========================================================================================================================================================
    '========================================================================================================================================================
    Public Function CalcBUGRating(ByRef LCSFilename As String, ByRef FL As Single, ByRef FM As Single, ByRef FH As Single, ByRef FVH As Single, _
            ByRef BL As Single, ByRef BM As Single, ByRef BH As Single, ByRef BVH As Single, ByRef UL As Single, ByRef UH As Single, ByRef IESClass As String, _
            ByRef BValue As Short, ByRef UValue As Short, ByRef GValue As Short, ByRef ErrMsg As String) As Boolean
        Dim fileNum As Short
        Dim I As Integer, j As Integer, k As Integer
        ' TotalQuadrant first holds the rating count per zone while reading, then the number of
        ' rating zones while rating. ConverstionRanges holds the LCS zone count of each rating
        ' zone.
        Dim TotalQuadrant As Integer, ConverstionRanges As Integer
        Dim NumberRatings As Integer
        Dim UseSymLimits As Boolean
        Dim NumberZones As Integer, I2 As Integer, J2 As Integer
        Dim LumenValue As Single
        Dim highestRatingNum As Integer

        Try
            ' The rating tables live in the shared LCSRating and are read only while RatingDesc is
            ' empty. Once they are loaded, later calls ignore LCSFilename.
            If LCSRating.RatingDesc = "" Then
                ' then need to read the rating zone keywords with their rating levels
                fileNum = FreeFile()
                FileOpen(fileNum, LCSFilename, OpenMode.Input)
                ' first input the BUG Zones and ratings for uplight, glare, back light
                LCSRating.RatingSysVer = LineInput(fileNum)
                LCSRating.RatingDesc = LineInput(fileNum)
                Input(fileNum, LCSRating.ZoneSeparator)
                Input(fileNum, NumberZones)
                ReDim LCSRating.LCSRatingZones(NumberZones)

                For I2 = 1 To NumberZones
                    LCSRating.LCSRatingZones(I2).Desc = LineInput(fileNum)
                    Input(fileNum, TotalQuadrant)
                    ReDim LCSRating.LCSRatingZones(I2).RatingID(TotalQuadrant)

                    LCSRating.LCSRatingZones(I2).NumberRatings = TotalQuadrant
                    For J2 = 1 To TotalQuadrant
                        Input(fileNum, LCSRating.LCSRatingZones(I2).RatingID(J2))
                    Next
                    Input(fileNum, ConverstionRanges)
                    ReDim LCSRating.LCSRatingZones(I2).LCSZoneID(ConverstionRanges)
                    LCSRating.LCSRatingZones(I2).NumberLCSZones = ConverstionRanges
                    For J2 = 1 To ConverstionRanges
                        Input(fileNum, LCSRating.LCSRatingZones(I2).LCSZoneID(J2))
                    Next

                    ' Both limit tables are indexed (LCS zone, rating) and read row by row, so
                    ' each row holds one limit per rating.
                    ReDim LCSRating.LCSRatingZones(I2).AsyLumLimits(ConverstionRanges, TotalQuadrant)

                    For J2 = 1 To ConverstionRanges
                        For I = 1 To TotalQuadrant
                            Input(fileNum, LCSRating.LCSRatingZones(I2).AsyLumLimits(J2, I))
                        Next
                    Next
                    ReDim LCSRating.LCSRatingZones(I2).SymLumLimits(ConverstionRanges, TotalQuadrant)

                    For J2 = 1 To ConverstionRanges
                        For I = 1 To TotalQuadrant
                            Input(fileNum, LCSRating.LCSRatingZones(I2).SymLumLimits(J2, I))
                        Next
                    Next
                Next
                FileClose(fileNum)
            End If
            ' Only the classes Type V and Type VS use the symmetric limits; any other IESClass,
            ' including an empty one, uses the asymmetric table.
            If IESClass = "Type V" Or IESClass = "Type VS" Then
                UseSymLimits = True
            Else
                UseSymLimits = False
            End If
            ' The number of rating zones comes from the array bound rather than NumberZones, so it
            ' also holds when the tables were loaded by an earlier call.
            TotalQuadrant = UBound(LCSRating.LCSRatingZones)

            For I = 1 To TotalQuadrant
                ' Starting at 1 means a rating zone with no LCS zones gets its first rating.
                highestRatingNum = 1
                ' loop through all LCS zones
                For j = 1 To LCSRating.LCSRatingZones(I).NumberLCSZones
                    ' Each LCS zone ID selects the matching lumen argument by exact text.
                    Select Case LCSRating.LCSRatingZones(I).LCSZoneID(j)
                        Case "FL"
                            LumenValue = FL
                        Case "FM"
                            LumenValue = FM
                        Case "FH"
                            LumenValue = FH
                        Case "FVH"
                            LumenValue = FVH
                        Case "BL"
                            LumenValue = BL
                        Case "BM"
                            LumenValue = BM
                        Case "BH"
                            LumenValue = BH
                        Case "BVH"
                            LumenValue = BVH
                        Case "UL"
                            LumenValue = UL
                        Case "UH"
                            LumenValue = UH
                    End Select

                    ' The rating is the first k whose limit is at least the lumen value. If no
                    ' limit is met, NumberRatings keeps the rating count, which is the last
                    ' rating. With limits 10, 50 and 100, both 60 lumens and 200 lumens give 3.
                    If UseSymLimits = True Then
                        NumberRatings = LCSRating.LCSRatingZones(I).NumberRatings
                        For k = 1 To LCSRating.LCSRatingZones(I).NumberRatings
                            If LumenValue <= LCSRating.LCSRatingZones(I).SymLumLimits(j, k) Then
                                NumberRatings = k
                                Exit For
                            End If
                        Next
                    Else
                        NumberRatings = LCSRating.LCSRatingZones(I).NumberRatings
                        For k = 1 To LCSRating.LCSRatingZones(I).NumberRatings
                            If LumenValue <= LCSRating.LCSRatingZones(I).AsyLumLimits(j, k) Then
                                NumberRatings = k
                                Exit For
                            End If
                        Next
                    End If
                    ' A rating zone takes the highest rating number found over its LCS zones.
                    If NumberRatings > highestRatingNum Then
                        highestRatingNum = NumberRatings
                    End If
                Next
                ' The first rating zone sets B, the second sets U, and every further zone writes
                ' G, so with more than three zones the last one wins. The value is the last
                ' character of the rating ID read through Val, so an ID ending in 3 gives 3 and a
                ' non-digit ending gives 0.
                If I = 1 Then
                    BValue = Val(Right(LCSRating.LCSRatingZones(I).RatingID(highestRatingNum), 1))
                ElseIf I = 2 Then
                    UValue = Val(Right(LCSRating.LCSRatingZones(I).RatingID(highestRatingNum), 1))
                Else
                    GValue = Val(Right(LCSRating.LCSRatingZones(I).RatingID(highestRatingNum), 1))
                End If
            Next
            CalcBUGRating = True
        Catch ex As Exception
            CalcBUGRating = False
            ' The file is closed, and a part-read rating is dropped so the next call reads it anew.
            FileClose(fileNum)
            LCSRating.RatingDesc = ""
            ' Err.Description carries the message of the caught exception. ErrMsg is replaced
            ' rather than appended, and it names LCSRating.txt whatever path was passed in.
            ErrMsg = "Unable to calculate LCS Rating - " & _
                "An error occurred while attempting to read the LCSRating.txt file: " & Err.Description & _
                ". Please contact Brightfield Labs for assistance."
        End Try

    End Function

End Class
