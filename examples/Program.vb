' Reads the photometric file named on the command line, lights a 10 x 6 m floor from 3 m above its
' middle, and prints the floor's statistics and the iso-lines of two levels.
Module Program
    Sub Main(args() As String)
        Dim q As New QuavoTia.utilities()
        Dim keywords() As String = Nothing, tiltAngles() As Single = Nothing, tiltFactors() As Single = Nothing
        Dim tiltInclude As Boolean, lampGeo, lamps, photoType, unitsType As Short
        Dim lumens, multiplier, width, length, height, ballast, watts, maxV, maxH As Single
        Dim vert() As Single = Nothing, hor() As Single = Nothing, candela(,) As Double = Nothing
        Dim maxCd As Double, err As String = ""
        If Not q.InputPhotoFileUniversal(args(0), keywords, tiltInclude, lampGeo, tiltAngles, tiltFactors, lamps, lumens, multiplier, photoType, unitsType, width, length, height, ballast, watts, vert, hor, candela, maxCd, maxV, maxH, err) Then
            Console.WriteLine("Cannot read " & args(0) & ": " & err)
            Return
        End If

        ' Metres and lux; the luminaire points straight down.
        q.InitPTxPT(2, 1, 0)
        q.LuminaireLocation(5, 3, 3, 0, 0, 0, 0, 1)
        Dim rows, cols As Integer, orient, tilt As Single
        Dim x(,), y(,), z(,) As Double, mtrOrient(,), mtrTilt(,) As Single
        q.CalcGrid(1, 1, 0, 0, 0, 0, 0, 0, 0, 10, 0, 0, 10, 6, 0, rows, cols, x, y, z, mtrOrient, mtrTilt, orient, tilt)
        Dim lux(rows, cols) As Single
        For i = 1 To rows
            For j = 1 To cols
                lux(i, j) = q.CalcPtxPt(x(i, j), y(i, j), z(i, j), mtrOrient(i, j), mtrTilt(i, j))
            Next
        Next

        Dim avg, max, min, avgMin, maxMin, minAvg, minMax, maxAvg, cv, ug, maxLong, ugMax, ugMin As Single
        Dim ugRows() As Integer = Nothing, ugCols() As Integer = Nothing
        q.NumAnalysis(lux, avg, max, min, avgMin, maxMin, minAvg, minMax, maxAvg, False, cv, False, ug, maxLong, 1, 1, 2, ugRows, ugCols, ugMax, ugMin)
        Console.WriteLine("{0} x {1} points: average {2} lx, maximum {3} lx, minimum {4} lx, min/avg {5}", rows, cols, avg, max, min, minAvg)

        ' Iso-lines at half the average and at the average, in colours 1 and 2.
        Dim levels() As Single = {0, avg / 2, avg}
        Dim x1(), y1(), z1(), x2(), y2(), z2(), labelX(), labelY(), labelZ() As Double
        Dim colors(), labelColors() As Integer, labels() As String = Nothing
        Call New DalmeVia.Utilities().CONTOUR(lux, orient, tilt, x(1, 1), y(1, 1), z(1, 1), 1, 1, levels, New Integer() {0, 1, 2}, True, 5, x1, y1, z1, x2, y2, z2, colors, labelX, labelY, labelZ, labelColors, labels, 2)
        For level = 1 To 2
            Console.WriteLine("{0} lx: {1} segments, {2} labels", levels(level), Array.FindAll(colors, Function(c) c = level).Length, Array.FindAll(labelColors, Function(c) c = level).Length)
        Next
    End Sub
End Module
