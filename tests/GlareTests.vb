Imports Xunit
Imports QuavoTia

''' <summary>
''' Glare and luminance.
''' </summary>
Public Class GlareTests

    <Fact>
    Public Sub GlareMarkAndRating()
        Dim u As New utilities()
        ' One plane: 1000 cd up to 80 degrees, 100 cd at 88.
        Web.Load(u, 1, {0, 80, 88, 90}, {0}, {New Double() {1000, 1000, 100, 0}})
        u.InitPTxPT(2, 1, 0)
        u.LuminaireLocation(0, 0, 10, 0, 0, 0, 0, 1)
        Dim sli, mark As Single
        u.CalcGlareMark(1, 0, 1, 10, sli, mark)
        ' SLI = 13.84 - 3.31·log 1000 + 1.3·√(log 10) - 0.08·log 10 + 1.29·log 1 = 5.13;
        ' G = SLI + 0.97·log 1 + 4.41·log 10 (height) - 1.46·log 10 (per km) = 8.08.
        Assert.Equal(5.13, sli, 2)
        Assert.Equal(8.08, mark, 2)
        ' More at 88 than at 80 takes the ratio as 1: SLI = 13.84 - 3.31·log 100 = 7.22, G = 10.17.
        Web.Load(u, 1, {0, 80, 88, 90}, {0}, {New Double() {1000, 100, 1000, 0}})
        u.CalcGlareMark(1, 0, 1, 10, sli, mark)
        Assert.Equal({7.22, 10.17}, {Math.Round(sli, 2), Math.Round(mark, 2)})
        ' TGR = 27 + 24·log(10·100 / 10) = 75; no surround gives the floor of 10.
        Assert.Equal(75, u.CalcGlareRating(100, 10), 3)
        Assert.Equal(10, u.CalcGlareRating(100, 0))
        ' (500·0.5/π·0.035)^0.9 = 2.785^0.9 = 2.514.
        Assert.Equal(2.514, u.CalcLuminanceEnviro(500, 0.5), 3)
    End Sub

    <Fact>
    Public Sub LuminanceOfALuminaireSeenFromTheEye()
        Dim u As New utilities()
        Assert.True(Web.Read(u, "point.ies").Ok)
        u.InitPTxPT(2, 1, 0)
        u.LuminaireLocation(20, 0, 10, 0, 0, 0, 0, 1)
        ' Eye at (0,0,1.5) looking level at (20,0,1.5): the luminaire is atan(8.5/20) = 23.03
        ' degrees off the line of sight and sends I(66.97) = 800 - 300·21.97/22.5 = 507 cd to the
        ' eye over 472.25 m² at cosine 20/21.73: E = 0.988 lx, divided by 23.03².
        Assert.Equal(0.001864, u.CalcLuminanceLum(0, 0, 1.5, 20, 0, 1.5), 5)
        ' Looking away from it, 180 - 23 degrees off the line of sight, counts nothing.
        Assert.Equal(0, u.CalcLuminanceLum(0, 0, 1.5, -20, 0, 1.5))
    End Sub

    <Fact>
    Public Sub ZoneIntensityAtTheZonesNormal()
        ' 31.4159 fL over π on a 2 x 2 zone is 40 cd along the normal, 20 at 60 degrees; the zone
        ' is away from the origin so the normal must be taken from the zone.
        Dim u As New utilities()
        Assert.Equal(40, u.CalcZoneIntensity(31.4159, 2, 10, 10, 0, 10, 10, 10, 0, 0, 1), 3)
        Assert.Equal(20, u.CalcZoneIntensity(31.4159, 2, 10, 10, 0, 10 + 10 * Math.Sqrt(3), 10, 10, 0, 0, 1), 3)
    End Sub

    <Fact>
    Public Sub LuminanceTableOfATypeBWeb()
        Dim u As New utilities()
        ' Type B: 1000 cd at H 0 rising to 1900 at H 90, the same at every V.
        Web.Load(u, 2, {0, 90}, {0, 90}, {New Double() {1000, 1000}, New Double() {1900, 1900}})
        Dim data(,) As Single = Nothing, kind As Short
        u.LuminaireLuminanceData(1, 1, 1, 0, kind, data)
        Assert.Equal(2S, kind)
        ' Row 2 is the 45 degree plane. At gamma 55: V' = atan(cos 45·tan 55) = 45.28,
        ' H' = atan(tan 45·sin V') = 35.40, I = 1354.0 cd; a 12 x 12 in face seen at 55 degrees
        ' is 144·cos 55 = 82.6 in², and the table holds I·452 / area·3.426 = 25385. At gamma 85:
        ' H' = 44.78, I = 1447.8, area 12.55: 178642.
        Assert.InRange(data(2, 2), 25385 - 25, 25385 + 25)
        Assert.InRange(data(2, 5), 178642 - 180, 178642 + 180)
        ' A negative height makes a domed cylinder (12), and a negative width with no length and
        ' the same height a vertical circle (7).
        u.LuminaireLuminanceData(1, -1, 2, -3, kind, data)
        Assert.Equal(12S, kind)
        u.LuminaireLuminanceData(1, -1, 0, -1, kind, data)
        Assert.Equal(7S, kind)
    End Sub
End Class
