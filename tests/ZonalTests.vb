Imports Xunit
Imports QuavoTia

''' <summary>
''' Zonal lumens and efficiency on an even sphere of 100 cd: 2π·100 = 628.3 lm a hemisphere.
''' </summary>
Public Class ZonalTests

    Private Shared Function Sphere() As utilities
        Dim u As New utilities()
        Web.Load(u, 1, {0, 45, 90, 135, 180}, {0}, {New Double() {100, 100, 100, 100, 100}})
        Return u
    End Function

    <Fact>
    Public Sub ZonalLumensOfAnEvenSphere()
        Dim u = Sphere()
        Dim up, down, totalDown As Single, direct As Double, zones() As Single = Nothing, cie As String = "", total As Single
        u.CalcZonalLumens(1, up, down, totalDown, direct, zones, cie, total)
        ' Fractions of the rated 1000 lm; the 0-45 band holds 2π·100·(1 - cos 45) = 184.0 lm.
        Assert.Equal({0.6283F, 0.6283F, 0.5F}, {CSng(Math.Round(up, 4)), CSng(Math.Round(down, 4)), totalDown})
        Assert.Equal(1256.6, total, 1)
        Assert.Equal(184.03, zones(5), 2)
        Assert.Equal("General Diffuse", cie)
        Assert.Equal(628.3, u.CalcZonalLumensCustom(0, 90), 1)
        Assert.Equal(1256.6, u.CalcZonalLumensCustom(0, 180), 1)
        Assert.Equal(1257, u.CalcLuminaireLumens())
        ' Every road quarter holds a quarter of the sphere.
        Dim hs(2), ss(2) As Single, a, b, c, d As Single
        u.CalcZonalLumensRoad(hs, ss, {0F, 1, 2}, a, b, c, d)
        Assert.Equal({314.16F, 314.16F, 314.16F, 314.16F}, {CSng(Math.Round(a, 2)), CSng(Math.Round(b, 2)), CSng(Math.Round(c, 2)), CSng(Math.Round(d, 2))})
        Assert.True(ss(2) > ss(1))
    End Sub

    <Fact>
    Public Sub EfficiencyRatingAndWholeSphere()
        Dim u = Sphere()
        ' Efficiency 1256.6 / 1000; LER = 1.2566·1000 lm·1 / 100 W = 12.6, rounded 13. Lamps of
        ' 2000 lm double the candela and the rating, and the web is put back afterwards.
        Dim eff, lumens As Single, newMax As Double
        Assert.Equal(13, u.CalcLER(1000, 1000, 1, 1, 100, 1, eff, lumens, newMax))
        Assert.Equal(1.2566, eff, 4)
        Assert.Equal(25, u.CalcLER(1000, 2000, 1, 1, 100, 1, eff, lumens, newMax))
        Assert.Equal({2513.0F, 200}, {lumens, CSng(newMax)})
        Assert.Equal(1257, u.CalcLuminaireLumens())
        ' The whole sphere is 4π·100 = 1256.6 lm with half of it up, however the luminaire is tilted.
        Dim total, up As Single
        u.CalcUWLRLumens(0, 0, 0, total, up)
        Assert.Equal({1256.6, 628.3}, {Math.Round(total, 1), Math.Round(up, 1)})
        u.CalcUWLRLumens(90, 0, 0, total, up)
        Assert.Equal({1256.6, 628.3}, {Math.Round(total, 1), Math.Round(up, 1)})
    End Sub

    <Fact>
    Public Sub FloodLumensOfATypeBHemisphere()
        Dim u As New utilities()
        ' Type B, 100 cd over H and V -90..90: one hemisphere, 628.3 lm, all within beam and field.
        Dim row = New Double() {100, 100, 100, 100, 100}
        Web.Load(u, 2, {-90, -45, 0, 45, 90}, {-90, 0, 90}, {row, row, row})
        Dim beam, field, total As Single, zones(,) As Single = Nothing, inField(,) As Boolean = Nothing, h, v As Short
        u.CalcZonalLumensFlood(beam, field, total, zones, inField, h, v)
        Assert.Equal({628.3, 628.3, 628.3}, {Math.Round(beam, 1), Math.Round(field, 1), Math.Round(total, 1)})
        ' Planes -85, -5, 5, 85 hold no plane 0: all are summed and copied, 2·100·π·2·sin 85.
        Web.Load(u, 2, {-90, -45, 0, 45, 90}, {-85, -5, 5, 85}, {row, row, row, row})
        total = 0
        u.CalcZonalLumensFlood(beam, field, total, zones, inField, h, v)
        Assert.Equal(1251.9, Math.Round(total, 1))
        Assert.Equal(0S, h)
    End Sub
End Class
