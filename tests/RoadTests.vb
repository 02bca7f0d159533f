Imports Xunit
Imports QuavoTia

''' <summary>
''' Roadway r-tables and road luminance.
''' </summary>
Public Class RoadTests

    Private Shared Function R(u As utilities, beta As Single, tanGamma As Single) As Double
        Dim value As Double
        u.RValue(1, beta, tanGamma, value)
        Return value
    End Function

    <Fact>
    Public Sub LoadAndInterpolateRTables()
        Dim u As New utilities()
        Assert.True(u.LoadRTable(Web.Folder, "R3 standard", 0))
        Assert.Equal(294, R(u, 0, 0))
        ' Q.rtb: 100, 200 at tan gamma 0 and 300, 400 at 1, beta 0 and 10; the middle is their mean.
        Assert.True(u.LoadRTable(Web.Folder, "Q", 0))
        Assert.Equal(250, R(u, 5, 0.5), 6)
        Assert.Equal(0, R(u, 5, 1.5))
        ' Q 0.2 over Q0 0.1 doubles r; Q 0.5 is clamped to the largest allowed, 0.3.
        Assert.True(u.LoadRTable(Web.Folder, "Q", 0.2))
        Assert.Equal(500, R(u, 5, 0.5), 4)
        Assert.True(u.LoadRTable(Web.Folder, "Q", 0.5))
        Assert.Equal(750, R(u, 5, 0.5), 4)
        Assert.False(u.LoadRTable(Web.Folder & "none/", "R3", 0))
    End Sub

    <Fact>
    Public Sub RoadLuminanceIsRTimesIntensityOverHeightSquared()
        Dim u As New utilities()
        Assert.True(Web.Read(u, "point.ies").Ok)
        Assert.True(u.LoadRTable(Web.Folder, "R3 standard", 0))
        u.InitPTxPT(2, 1, 0)
        u.LuminaireLocation(0, 0, 10, 0, 0, 0, 0, 1)
        ' The point (10,0,0) sees 800 cd at tan gamma 1; the observer behind it gives beta 180,
        ' where R3 holds r = 100: L = 100·800 / (10000·10²) = 0.08 cd/m².
        Dim cd As Double
        u.CalcPtxPt(10, 0, 0, -99, -99, cd)
        Assert.Equal(0.08, u.CalcRoadLuminance(10, 0, 0, -50, 0, 1.5, cd), 4)
    End Sub

    <Fact>
    Public Sub VeilingTargetAndVisibility()
        Dim u As New utilities()
        Assert.True(Web.Read(u, "point.ies").Ok)
        u.InitPTxPT(2, 1, 0)
        ' Luminaire 50 m ahead of the eye, 3 m aside and 4 m above it: 5 m off the line of sight,
        ' θ = atan(5/50) = 5.711 degrees. K·Ev/θ² = 10·5/32.61 = 1.533; CIE 30: 0.003·Ev/θ² in
        ' radians = 1.510. Its elevation atan(4/50) = 4.57 is above a cut-off of 4.
        u.LuminaireLocation(50, 3, 5.5, 0, 0, 0, 0, 1)
        Assert.Equal(1.533, u.CalcRoadVeilLum(10, 0, 0, 0, 0, 1.5, 5, 0, 10, 90, False, True), 3)
        Assert.Equal(1.51, u.CalcRoadVeilLum(10, 0, 0, 0, 0, 1.5, 5, 0, 10, 90, True, True), 3)
        Assert.Equal(0, u.CalcRoadVeilLum(10, 0, 0, 0, 0, 1.5, 5, 0, 10, 4, False, True))

        ' Target 5 m from below a luminaire at 10 m, seen head-on: tilt 26.57, so
        ' 1000·cos²·sin·0.2 / (π·(10 - 0.2·0.18)²) = 0.2294; straight below, sin 0 gives 0.
        u.LuminaireLocation(0, 0, 10, 0, 0, 0, 0, 1)
        Assert.Equal(0.2294, u.CalcTargetLum(5, 0, 0, -20, 0, 1.5, 0.18, 0.2, 1000), 4)
        Assert.Equal(0, u.CalcTargetLum(0, 0, 0, -20, 0, 1.5, 0.18, 0.2, 1000))

        ' Visibility is contrast over a threshold that, for a brighter target, does not depend on
        ' it: no contrast gives 0, twice the contrast twice the level, a darker target below 0.
        Dim vl1 = u.CalcVL(0.18, 83, 1, 1, 0.1, 1.1, 60, 0.2)
        Assert.Equal(0, u.CalcVL(0.18, 83, 1, 1, 0.1, 1, 60, 0.2))
        Assert.Equal(2 * vl1, u.CalcVL(0.18, 83, 1, 1, 0.1, 1.2, 60, 0.2), 4)
        Assert.True(vl1 > 0 And u.CalcVL(0.18, 83, 1, 1, 0.1, 0.9, 60, 0.2) < 0)
        ' 0.18 m at 83.07 m subtends 7.449 minutes of arc, which puts VL at 0.890.
        Assert.Equal(0.89, u.CalcVL(0.18, 83.07, 1, 1, 0.1, 1.2, 60, 0.2), 3)
        ' STV = -10·log10 of the mean of 10^(-VL/10): VL 10 and 20 give 12.6.
        Dim levels(1, 2) As Single
        levels(1, 1) = 10 : levels(1, 2) = -20
        Assert.Equal(12.596, u.CalcSTV(levels), 3)
    End Sub
End Class
