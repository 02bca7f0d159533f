Imports Xunit

Public Class ContourTests

    ' Runs CONTOUR on a grid, orientation 0, tilt 0, no offsets, by default spacing 1 and level 5 in colour 7.
    Private Shared Function Contour(grid(,) As Single, ByRef x1() As Double, ByRef y1() As Double, ByRef x2() As Double, ByRef y2() As Double, ByRef colors() As Integer, ByRef labels() As String, Optional spcLr As Single = 1, Optional spcTb As Single = 1, Optional levels() As Single = Nothing) As Integer
        Dim z1() As Double = Nothing, z2() As Double = Nothing, lx() As Double = Nothing, ly() As Double = Nothing, lz() As Double = Nothing
        Dim lc() As Integer = Nothing
        Call New DalmeVia.Utilities().CONTOUR(grid, 0, 0, 0, 0, 0, spcLr, spcTb, If(levels, New Single() {0, 5}), New Integer() {0, 7, 7}, True, 1, x1, y1, z1, x2, y2, z2, colors, lx, ly, lz, lc, labels, 0.5)
        Return UBound(x1)
    End Function

    <Fact>
    Public Sub PeakGivesClosedDiamondAndNullOpensIt()
        Dim grid(3, 3) As Single
        grid(2, 2) = 10
        Dim x1() As Double = Nothing, y1() As Double = Nothing, x2() As Double = Nothing, y2() As Double = Nothing
        Dim colors() As Integer = Nothing, labels() As String = Nothing
        Assert.Equal(4, Contour(grid, x1, y1, x2, y2, colors, labels))
        ' Level 5 lies halfway between the centre (1,1) and each neighbour at distance 1.
        Dim corners As New List(Of String) From {"0.5,1", "1,1.5", "1.5,1", "1,0.5"}
        Dim P = Function(x As Double, y As Double) Math.Round(x, 6) & "," & Math.Round(y, 6)
        For i = 1 To 4
            Assert.Equal(7, colors(i))
            Assert.Contains(P(x1(i), y1(i)), corners)
            ' Each segment ends where the next begins, and the last one closes on the first.
            Assert.Equal(P(x2(i), y2(i)), P(x1(i Mod 4 + 1), y1(i Mod 4 + 1)))
        Next
        Assert.Equal(New String() {Nothing, "5", "5"}, labels)

        grid(2, 3) = -99
        Assert.Equal(3, Contour(grid, x1, y1, x2, y2, colors, labels))
    End Sub

    <Fact>
    Public Sub EachTraceStartsItsOwnLine()
        ' Every row runs 20 10 0 10 20 at X = 0, 2, 4, 6, 8 and rows lie 3 apart: level 5 is the
        ' two lines X = 3 and X = 5, three segments each, and nothing along the border.
        Dim grid(4, 5) As Single
        For r = 1 To 4
            For c = 1 To 5
                grid(r, c) = 10 * Math.Abs(c - 3)
            Next
        Next
        Dim x1() As Double = Nothing, y1() As Double = Nothing, x2() As Double = Nothing, y2() As Double = Nothing
        Dim colors() As Integer = Nothing, labels() As String = Nothing
        Assert.Equal(6, Contour(grid, x1, y1, x2, y2, colors, labels, 2, 3))
        For i = 1 To 6
            Assert.Equal(x1(i), x2(i), 6)
            Assert.Contains(Math.Round(x1(i), 6), {3.0, 5.0})
            Assert.Equal(3, Math.Abs(y2(i) - y1(i)), 6)
        Next

        ' Rising 0 to 40 across: levels 12 and 35 are X = 2.4 and X = 7, each drawn once.
        For r = 1 To 4
            For c = 1 To 5
                grid(r, c) = 10 * (c - 1)
            Next
        Next
        Assert.Equal(6, Contour(grid, x1, y1, x2, y2, colors, labels, 2, 3, New Single() {0, 12, 35}))
        Dim spans As New HashSet(Of String)
        For i = 1 To 6
            Assert.True(spans.Add(Math.Round(x1(i), 6) & "," & Math.Min(y1(i), y2(i))))
        Next
    End Sub
End Class
