Imports Xunit
Imports QuavoTia

''' <summary>
''' Calculation grids, meter aiming and the hand-over of a grid to CONTOUR.
''' </summary>
Public Class GridTests
    Private PtX(,), PtY(,), PtZ(,) As Double
    Private MtrO(,), MtrT(,) As Single
    Private Rows, Cols As Integer
    Private Orient, Tilt As Single

    Private Sub Grid(u As utilities, mtrType As Short, x2 As Double, z3 As Double, Optional aimX As Double = 0, Optional aimY As Double = 0, Optional aimZ As Double = 0)
        ' Corner 1 at the origin, corner 2 at (x2,0,0), corner 3 at (x2, 6 - z3, z3): a floor or a wall.
        u.CalcGrid(2, 2, mtrType, aimX, aimY, aimZ, 0, 0, 0, x2, 0, 0, x2, 6 - z3, z3, Rows, Cols, PtX, PtY, PtZ, MtrO, MtrT, Orient, Tilt)
    End Sub

    <Fact>
    Public Sub FloorGridRowsColumnsAndVariableMeters()
        Dim u As New utilities()
        Grid(u, 0, 10, 0)
        Assert.Equal(4, Rows)
        Assert.Equal(6, Cols)
        Assert.Equal({0.0, 0.0, 0.0}, {PtX(1, 1), PtY(1, 1), PtZ(1, 1)})
        Assert.Equal({10.0, 6.0, 0.0}, {PtX(4, 6), PtY(4, 6), PtZ(4, 6)})
        Assert.Equal({0F, 0F, 0F, 0F}, {Orient, Tilt, MtrO(2, 2), MtrT(2, 2)})

        ' Variable meters aimed at (4,2,10): the one below it looks straight up, and every meter
        ' faces it, so with a luminaire there the cosine is 1 and CalcPtxPt equals the no-cosine value.
        Grid(u, 3, 10, 0, 4, 2, 10)
        Assert.Equal({4.0, 2.0}, {PtX(2, 3), PtY(2, 3)})
        Assert.Equal(0F, MtrT(2, 3))
        Assert.True(Web.Read(u, "point.ies").Ok)
        u.InitPTxPT(0, 0, 0)
        u.LuminaireLocation(4, 2, 10, 0, 0, 0, 0, 1)
        Assert.Equal(u.CalcPtxPtNoCosCorrection(PtX(1, 1), PtY(1, 1), PtZ(1, 1), MtrO(1, 1), MtrT(1, 1)), u.CalcPtxPt(PtX(1, 1), PtY(1, 1), PtZ(1, 1), MtrO(1, 1), MtrT(1, 1)), 3)
    End Sub

    <Fact>
    Public Sub WallGridRoundTripsThroughContour()
        Grid(New utilities(), 0, 10, 6)
        Assert.Equal(90F, Tilt)
        ' Values rise with the row: level 2.5 lies halfway between rows 2 and 3, 1.5 spacings = 3 up the wall.
        Dim values(Rows, Cols) As Single
        For i = 1 To Rows
            For j = 1 To Cols
                values(i, j) = i
            Next
        Next
        Dim x1(), y1(), z1(), x2(), y2(), z2(), lx(), ly(), lz() As Double
        Dim colors(), lc() As Integer, labels() As String = Nothing
        Call New DalmeVia.Utilities().CONTOUR(values, Orient, Tilt, PtX(1, 1), PtY(1, 1), PtZ(1, 1), 2, 2, New Single() {0, 2.5}, New Integer() {0, 1}, False, 0, x1, y1, z1, x2, y2, z2, colors, lx, ly, lz, lc, labels, 0)
        Assert.True(UBound(x1) > 0)
        For i = 1 To UBound(x1)
            Assert.Equal(0, y1(i), 6)
            Assert.Equal(3, z1(i), 6)
            Assert.Equal(3, z2(i), 6)
        Next
    End Sub

    <Fact>
    Public Sub TemplateDownIsALevelGridWithUpwardMeters()
        ' Distance 3 gives spacing 0.6 over a side of 6: eleven points, though 6 / 0.6 is just under 10 in Single.
        Dim spcLr, spcTb As Single
        Call New utilities().TemplateGrid(0, 3, 1, Rows, Cols, PtX, PtY, PtZ, MtrO, MtrT, Orient, Tilt, spcLr, spcTb, False, 0, 0, 0, 0, 0)
        Assert.Equal(11, Rows)
        Assert.Equal(11, Cols)
        Assert.Equal(-3, PtZ(6, 6))
        Assert.Equal(0F, MtrT(6, 6))
        Assert.Equal(0F, Tilt)
    End Sub

    <Fact>
    Public Sub TVAnglesAndLineMeters()
        Dim u As New utilities(), o, t As Single
        u.CalcTVAngles(0, 0, 10, 0, 0, 0, o, t)
        Assert.Equal(0F, t)
        u.CalcTVAngles(0, 0, 10, 10, 0, 10, o, t)
        Assert.Equal({0F, 90F}, {o, t})
        ' A line on the floor with meters aimed at (0,0,10): the first point is right below it.
        Dim n As Integer, px(), py(), pz() As Double, mo(), mt() As Single
        u.CalcPtsOnLine({0.0, 0, -10}, {0.0, 0, 0}, {0.0, 0, 0}, 5, 3, 0, 0, 10, n, px, py, pz, mo, mt)
        Assert.Equal(3, n)
        Assert.Equal(0F, mt(1))
        Assert.Equal(45F, mt(3))
        Assert.Equal(180F, mo(3))
    End Sub
End Class
