Imports Xunit
Imports QuavoTia

''' <summary>
''' Converting and combining photometry, mirrors and luminous shapes.
''' </summary>
Public Class ConvertTests

    Private Shared Function Table(u As utilities, ByRef photoType As Short) As Double(,)
        Dim nv, nh As Short, v() As Single = Nothing, h() As Single = Nothing, c(,) As Double = Nothing
        u.PhotometricDataRetrieve(photoType, nv, nh, v, h, c)
        Return c
    End Function

    <Fact>
    Public Sub ConvertCToBAndBack()
        Dim u As New utilities(), t As Short
        Assert.True(Web.Read(u, "point.ies").Ok)
        ' Type B at H 0: V -45, 0, 45 look at gamma 45, 0, 45 of the round web: 800, 1000, 800.
        u.ConvertPhotoData(1, "0, 0, 1", "-45, 45, 45")
        Dim c = Table(u, t)
        Assert.Equal(2S, t)
        Assert.Equal({800.0, 1000, 800}, {c(1, 1), c(1, 2), c(1, 3)})
        ' Back to type C on gamma 0 and 45 of plane 0.
        u.ConvertPhotoData(0, "0, 0, 1", "0, 45, 45")
        c = Table(u, t)
        Assert.Equal(1S, t)
        Assert.Equal({1000.0, 800}, {c(1, 1), c(1, 2)})
    End Sub

    <Theory>
    <InlineData(1.0F)>
    <InlineData(2.0F)>
    Public Sub CombineOneSurfaceGivesTheTableBack(testDistance As Single)
        Dim u As New utilities(), t As Short
        Assert.True(Web.Read(u, "point.ies").Ok)
        u.InitPTxPT(0, 0, 0)
        ' One surface at (0,0,TestDistance), no turn, factor 1, cut-off 180, sampled on planes 0
        ' and 180 at 0, 45, 90; the level samples lie at the surface's height and get no meter.
        Dim pw() As Double = Nothing
        u.CombinePhotoData(pw, "0, 180, 180", "0, 90, 45", 0, testDistance, {0.0, 0}, {0.0, 0}, {0.0, testDistance}, {0.0F, 0}, {0.0F, 0}, {0.0F, 0}, {0.0F, 0}, {0.0F, 1}, {0.0F, 180})
        Dim c = Table(u, t)
        Assert.Equal({1000.0, 800, 100}, {c(1, 1), c(1, 2), c(1, 3)})
        Assert.Equal({1000.0, 800, 100}, {c(2, 1), c(2, 2), c(2, 3)})
    End Sub

    <Fact>
    Public Sub CombineCountsWholeStepsAndKeepsDecimalsUnderACommaLocale()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim u As New utilities(), t As Short
            Web.Load(u, 1, {0, 45, 90}, {0}, {New Double() {1000.25, 800.5, 100.75}})
            u.InitPTxPT(0, 0, 0)
            ' Planes 0 to 10 by 4 are 0, 4 and 8; the candela keep their two decimals.
            Dim pw() As Double = Nothing, nv, nh As Short, v() As Single = Nothing, h() As Single = Nothing, c(,) As Double = Nothing
            u.CombinePhotoData(pw, "0, 10, 4", "0, 90, 45", 0, 1, {0.0, 0}, {0.0, 0}, {0.0, 1}, {0.0F, 0}, {0.0F, 0}, {0.0F, 0}, {0.0F, 0}, {0.0F, 1}, {0.0F, 180})
            u.PhotometricDataRetrieve(t, nv, nh, v, h, c)
            Assert.Equal({0F, 0, 4, 8}, h)
            Assert.Equal({1000.25, 800.5}, {c(1, 1), c(3, 2)})
            ' Lengths are rounded to 0.001 whatever the locale: 0.3-0.4 is 0.5 long.
            Dim o, rad, tilt, l As Single
            u.CalcOrientTilt(0, 0, 0, 0.3, 0.4, 0, o, rad, tilt, l)
            Assert.Equal(0.5F, l)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub MirrorsAndLuminousBox()
        Dim u As New utilities()
        ' A 45 degree mirror through the origin sends (2,0) to (0,2) and orientation 30 to 60.
        Dim x, y, ax, ay As Double, o As Single
        u.MirrorValues(0, 0, 1, 1, 2, 0, 30, 3, 0, x, y, o, ax, ay)
        Assert.Equal({0.0, 2.0, 0.0, 3.0}, {Math.Round(x, 9), Math.Round(y, 9), Math.Round(ax, 9), Math.Round(ay, 9)})
        Assert.Equal(60F, o)
        ' Mirrors along y = 0 and x = 0 give three images of (2,3) aimed at 30 degrees: (2,-3) at
        ' 330, (-2,3) at 150 and, the first image mirrored again, (-2,-3) at 210.
        Dim n As Short, mx(), my(), mAx(), mAy() As Double, mo() As Single
        u.ParaMirror(2, {0.0, 0, 0}, {0.0, 0, -1}, {0.0, 1, 0}, {0.0, 0, 1}, 2, 3, 30, 4, 3, n, mx, my, mo, mAx, mAy)
        Assert.Equal(3S, n)
        Assert.Equal({0.0, 2, -2, -2}, mx)
        Assert.Equal({0.0, -3, 3, -3}, my)
        Assert.Equal({0F, 330, 150, 210}, mo)
        ' A 1 x 0.5 x 0.2 luminaire is a box centred on the origin.
        Dim x1, y1, z1, x2, y2, z2 As Single, kind As Short
        u.LuminousBox(0.5, 1, 0.2, x1, y1, z1, x2, y2, z2, kind)
        Assert.Equal(3S, kind)
        Assert.Equal({-0.5F, -0.25F, -0.1F, 0.5F, 0.25F, 0.1F}, {x1, y1, z1, x2, y2, z2})
        ' A negative width with no length and the same height is a vertical circle, flat in X.
        u.LuminousBox(-1, 0, -1, x1, y1, z1, x2, y2, z2, kind)
        Assert.Equal(7S, kind)
        Assert.Equal({0F, -0.5F, -0.5F, 0F, 0.5F, 0.5F}, {x1, y1, z1, x2, y2, z2})
    End Sub
End Class
