Imports Xunit

Public Class ContourTests

    ' Runs CONTOUR on a 3x3 grid, orientation 0, tilt 0, spacing 1, no offsets, level 5 in colour 7.
    Private Shared Function Contour(grid(,) As Single, ByRef x1() As Double, ByRef y1() As Double, ByRef x2() As Double, ByRef y2() As Double, ByRef colors() As Integer, ByRef labels() As String) As Integer
        Dim z1() As Double = Nothing, z2() As Double = Nothing, lx() As Double = Nothing, ly() As Double = Nothing, lz() As Double = Nothing
        Dim lc() As Integer = Nothing
        Call New DalmeVia.Utilities().CONTOUR(grid, 0, 0, 0, 0, 0, 1, 1, New Single() {0, 5}, New Integer() {0, 7}, True, 1, x1, y1, z1, x2, y2, z2, colors, lx, ly, lz, lc, labels, 0.5)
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
End Class
