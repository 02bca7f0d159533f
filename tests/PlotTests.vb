Imports Xunit
Imports QuavoTia

''' <summary>
''' Plots on a 200 pixel square: polar plots have their origin at (100,100) and full scale at a
''' radius of 100.
''' </summary>
Public Class PlotTests

    <Fact>
    Public Sub TypeCPolarAndCartesianPlots()
        Dim u As New utilities()
        Assert.True(Web.Read(u, "point.ies").Ok)
        ' Four rings of 250 cd each, labelled above the origin every 25 pixels.
        Dim p As New Plot
        u.PlotPolar(200, 4, 5, True, p.X1, p.Y1, p.X2, p.Y2, p.Color, True, 1000, 6, 0, p.Label, p.LabelX, p.LabelY, p.LabelColor, p.LabelFont)
        Assert.Equal({"", "250", "500", "750", "1000"}, p.Label)
        Assert.Equal(150F, p.LabelY(2))
        Assert.True(p.Find(0, 0, 200, 0) > 0)
        ' Plane 0 goes right of the origin and its 180 partner left: 1000 cd at nadir is (100,0),
        ' 950 at 22.5 is 95 pixels out, (100 + 95·sin 22.5, 100 - 95·cos 22.5) = (136.4, 12.2).
        p = New Plot
        u.PlotTypeC(200, 0, {0F, 0F}, {0, 7}, p.X1, p.Y1, p.X2, p.Y2, p.Color, False, 6, 0, {"", "C0"}, 1000, p.Label, p.LabelX, p.LabelY, p.LabelColor, p.LabelFont)
        Assert.Equal(8, UBound(p.X1))
        Assert.Equal(1, p.Find(100, 0, 136.4, 12.2))
        Assert.Equal(5, p.Find(100, 0, 63.6, 12.2))
        For i = 1 To 4
            Assert.True(p.X2(i) >= 100 And p.X2(i + 4) <= 100)
        Next
        ' Curves at 30 degrees on a 400 pixel plot, 1200 cd at radius 200: plane 0 (1200 cd) is
        ' (400,200) and plane 90 (800 cd) is (200,333.3), and the first segment joins the two.
        Dim Row = Function(cd As Double) New Double() {0, cd, 0}
        Web.Load(u, 1, {0, 30, 90}, {0, 90, 180, 270, 360}, {Row(1200), Row(800), Row(600), Row(900), Row(1200)})
        p = New Plot
        u.PlotTypeC(400, 1, {0F, 30F}, {0, 7}, p.X1, p.Y1, p.X2, p.Y2, p.Color, False, 6, 0, {"", "30"}, 1200, p.Label, p.LabelX, p.LabelY, p.LabelColor, p.LabelFont)
        Assert.Equal(1, p.Find(400, 200, 200, 333.33))
        ' A quadrant web of 600 cd at 30 degrees draws four arcs, every point 100 pixels out.
        Web.Load(u, 1, {0, 30, 90}, {0, 45, 90}, {Row(600), Row(600), Row(600)})
        p = New Plot
        u.PlotTypeC(400, 1, {0F, 30F}, {0, 7}, p.X1, p.Y1, p.X2, p.Y2, p.Color, False, 6, 0, {"", "30"}, 1200, p.Label, p.LabelX, p.LabelY, p.LabelColor, p.LabelFont)
        Assert.Equal(8, UBound(p.X1))
        For i = 1 To 8
            Assert.Equal(100, Math.Sqrt((p.X1(i) - 200) ^ 2 + (p.Y1(i) - 200) ^ 2), 1)
            Assert.Equal(100, Math.Sqrt((p.X2(i) - 200) ^ 2 + (p.Y2(i) - 200) ^ 2), 1)
        Next
        ' So do the round web and those ending at 180 and at 270.
        For Each hor In {New Single() {0}, New Single() {0, 90, 180}, New Single() {90, 180, 270}}
            Web.Load(u, 1, {0, 30, 90}, hor, hor.Select(Function(a) Row(600)).ToArray())
            p = New Plot
            u.PlotTypeC(400, 1, {0F, 30F}, {0, 7}, p.X1, p.Y1, p.X2, p.Y2, p.Color, False, 6, 0, {"", "30"}, 1200, p.Label, p.LabelX, p.LabelY, p.LabelColor, p.LabelFont)
            Assert.True(UBound(p.X1) > 1)
            For i = 1 To UBound(p.X1)
                Assert.Equal(100, Math.Sqrt((p.X1(i) - 200) ^ 2 + (p.Y1(i) - 200) ^ 2), 1)
            Next
        Next
        ' Cartesian: -90..90 across 200 pixels from x -100, candela labels up the middle.
        p = New Plot
        u.PlotCartesian(200, 5, True, p.X1, p.Y1, p.X2, p.Y2, p.Color, True, 1000, 6, 0, p.Label, p.LabelX, p.LabelY, p.LabelColor, p.LabelFont)
        Assert.Equal({"", "0", "250", "500", "750", "1000", "-90", "-60", "-30", "30", "60", "90"}, p.Label)
        Assert.True(p.Find(-100, 0, 100, 0) > 0)
    End Sub

    <Fact>
    Public Sub TypeBPlotsAndIsoContourGrid()
        Dim u As New utilities()
        ' Type B, flat across H at 1000 cd on the V 0 axis; along V 0, 500, 1000, 500, 0.
        Dim row = New Double() {0, 500, 1000, 500, 0}
        Web.Load(u, 2, {-90, -45, 0, 45, 90}, {-90, 0, 90}, {row, row, row})
        ' Along H the three points all lie at full scale: left, top and right of the origin.
        Dim p As New Plot
        u.PlotTypeBPolar(200, 0, 5, p.X1, p.Y1, p.X2, p.Y2, p.Color, True, 6, 0, "H", 1000, p.Label, p.LabelX, p.LabelY, p.LabelColor, p.LabelFont)
        Assert.Equal(1, p.Find(0, 100, 100, 0))
        Assert.Equal(2, p.Find(100, 0, 200, 100))
        p = New Plot
        u.PlotTypeBCartesian(200, 0, 5, p.X1, p.Y1, p.X2, p.Y2, p.Color, True, 6, 0, "H", 1000, p.Label, p.LabelX, p.LabelY, p.LabelColor, p.LabelFont)
        Assert.Equal(1, p.Find(-100, 200, 0, 200))
        ' The iso-contour grid samples V -90..90 by 2.5 (73 rows) and H 0..90 by 2.5 (37 columns).
        Dim ill(,) As Single = Nothing
        u.IsoContourTypeB(ill)
        Assert.Equal({73, 37}, {UBound(ill, 1), UBound(ill, 2)})
        Assert.Equal(1000, ill(37, 1), 1)
        Assert.Equal(500, ill(19, 1), 1)
        Assert.Equal(1000, ill(37, 37), 1)
        ' Photometry type 1 with V -90..90: V -45 reads its own 500 cd, (500 + 62.5)·200/1062.5 up.
        Web.Load(u, 1, {-90, -45, 0, 45, 90}, {0}, {New Double() {0, 500, 1000, 500, 0}})
        p = New Plot
        u.PlotTypeBCartesian(200, 1, 5, p.X1, p.Y1, p.X2, p.Y2, p.Color, False, 6, 0, "V", 1000, p.Label, p.LabelX, p.LabelY, p.LabelColor, p.LabelFont)
        Assert.Equal(1, p.Find(-100, 11.76, -50, 105.88))
    End Sub

    <Fact>
    Public Sub LcsPlots()
        Dim u As New utilities()
        Dim p As New Plot
        u.PlotPolarLCS(200, 0, 4, 0, 1000, 5, True, p.X1, p.Y1, p.X2, p.Y2, p.Color, True, 6, 0, True, 6, 0, True, 6, 0, p.Label, p.LabelX, p.LabelY, p.LabelColor, p.LabelFont)
        Assert.Contains("Front", p.Label)
        Assert.Contains("Back", p.Label)
        Assert.Contains("Uplight", p.Label)
        ' FL at half of the maximum fills its zone to half the radius, 50 pixels; the empty zones
        ' have no length.
        p = New Plot
        u.PlotLCSData(200, 0, 4, 0, 1000, 500, 1, 0, 2, 0, 3, 0, 4, 0, 5, 0, 6, 0, 7, 0, 8, 0, 9, 0, 10, p.X1, p.Y1, p.X2, p.Y2, p.Color)
        Assert.Contains(1, p.Color)
        For i = 1 To UBound(p.X1)
            Assert.Equal(If(p.Color(i) = 1, 50, 0), Math.Sqrt((p.X2(i) - 100) ^ 2 + (p.Y2(i) - 100) ^ 2), 1)
        Next
    End Sub

    <Fact>
    Public Sub PlotImageIsABitmap()
        Dim bytes = New utilities().BuildPlotImage(50, {0F, 0}, {0F, 25}, {0F, 50}, {0F, 25}, {0, 0})
        Assert.Equal("BM", Text.Encoding.ASCII.GetString(bytes, 0, 2))
        Using image As New Drawing.Bitmap(New IO.MemoryStream(bytes))
            Assert.Equal(50, image.Width)
            Assert.Equal(50, image.Height)
            ' The black line at plot y 25 is image row 50 - 25.
            Assert.Equal(Drawing.Color.Black.ToArgb(), image.GetPixel(10, 25).ToArgb())
            Assert.Equal(Drawing.Color.White.ToArgb(), image.GetPixel(10, 10).ToArgb())
        End Using
    End Sub
End Class
