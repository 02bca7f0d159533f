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
End Class
