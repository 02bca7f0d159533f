Imports Xunit
Imports QuavoTia

''' <summary>
''' Point-by-point illuminance. point.ies is one type C plane: 1000, 950, 800, 500, 100 cd at 0,
''' 22.5, 45, 67.5 and 90 degrees.
''' </summary>
Public Class PointTests

    Private Shared Function Placed(Optional units As Short = 0, Optional limit As Single = 0, Optional tilt As Single = 0) As utilities
        Dim u As New utilities()
        Assert.True(Web.Read(u, "point.ies").Ok)
        u.InitPTxPT(units, 0, limit)
        u.LuminaireLocation(0, 0, 10, 0, tilt, 0, 0, 1)
        Return u
    End Function

    <Fact>
    Public Sub IlluminanceBelowAndAtFortyFiveDegrees()
        Dim u = Placed()
        ' Nadir: 1000 cd / 10² on the very first call with a horizontal meter.
        Assert.Equal(10.0F, u.CalcPtxPt(0, 0, 0, 0, 0), 3)
        ' 45 degrees: 800 cd at distance √200, cosine 0.7071: 800·cos³45 / 100 = 2.828.
        Dim cd As Double
        Assert.Equal(2.828F, u.CalcPtxPt(10, 0, 0, 0, 0, cd), 3)
        Assert.Equal(800, cd, 3)
        ' The siblings work on their first call too; without the cosine the 45 degree point gets 800 / 200.
        u.InitPTxPT(0, 0, 0)
        Assert.Equal(4.0F, u.CalcPtxPtNoCosCorrection(10, 0, 0, 0, 0), 3)
        u.InitPTxPT(0, 0, 0)
        Assert.True(u.CalcPtxPtHemiIllum(0, 0, 0, 0, 0) > 0)
        ' Level with the light, 100 cd at 10 on all sides: 100·2 / (4·10²) = 0.5.
        Assert.Equal(0.5F, u.CalcPtxPtHemiIllum(10, 0, 10, -99, -99), 3)
        ' Semi-cylindrical, the meter turned 30 degrees from the light's plane:
        ' 800·(1 + cos 30)·cos²45·sin 45 / (π·10²) = 1.680.
        u.InitPTxPT(0, 0, 0)
        Assert.Equal(1.68F, u.CalcPtxPtSemiIllum(10, 0, 0, 30, 90), 3)
        ' Facing the light straight on: 800·2·cos²45·sin 45 / (π·10²) = 1.801.
        u.InitPTxPT(0, 0, 0)
        Assert.Equal(1.801F, u.CalcPtxPtSemiIllum(10, 0, 0, 0, 90), 3)
    End Sub

    <Fact>
    Public Sub UnitsLimitAndTilt()
        ' Metres with footcandles wanted: lux / 10.76.
        Assert.Equal(10 / 10.76, Placed(2).CalcPtxPt(0, 0, 0, 0, 0), 3)
        ' Limit 5: nadir (10) stays, the 45 degree point (2.83) is cut off.
        Dim u = Placed(0, 5)
        Assert.Equal(10.0F, u.CalcPtxPt(0, 0, 0, 0, 0), 3)
        Assert.Equal(0F, u.CalcPtxPt(10, 0, 0, 0, 0))
        ' Tilt 30 sends the nadir to the aim point 10·tan 30 = 5.77 along +X.
        u = Placed(0, 0, 30)
        Dim ax, ay, az As Double, cd As Double
        u.CalcAimPt(0, 0, 10, 0, 30, ax, ay, az)
        Assert.Equal(5.774, ax, 3)
        u.CalcPtxPt(ax, ay, az, -99, -99, cd)
        Assert.Equal(1000, cd, 1)
    End Sub

    <Fact>
    Public Sub PhotometricDataKeepsAndConvertsTheWeb()
        Dim u As New utilities()
        Dim v() As Single = {0, 0, 45, 90}, h() As Single = {0, 0, 90}
        Dim c(2, 3) As Double
        c(1, 1) = 100 : c(1, 2) = 300 : c(1, 3) = 50
        c(2, 1) = 100 : c(2, 2) = 300 : c(2, 3) = 20
        Dim maxCd As Double, maxV, maxH As Single
        u.PhotometricData(1, 1000, 1, 3, 2, v, h, c, 1, 1000, 2, 0, 0, 0, 1, 0, maxCd, maxV, maxH)
        ' Two equal maxima: the first plane's stays, its angle is 45.
        Assert.Equal(300, maxCd)
        Assert.Equal(45, maxV)
        Assert.Equal(0, maxH)
        Dim t, nv, nh As Short, rv() As Single = Nothing, rh() As Single = Nothing, rc(,) As Double = Nothing
        u.PhotometricDataRetrieve(t, nv, nh, rv, rh, rc)
        Assert.Equal(3, nv)
        Assert.Equal(c(2, 3), rc(2, 3))
        Assert.Equal(90, rv(3))
        u.PhotometricData(1, 1000, 1, 3, 2, v, h, c, 1, 1000, 2, 0, 0, 0, 1, 0, maxCd, maxV, maxH, False, True)
        u.PhotometricDataRetrieve(t, nv, nh, rv, rh, rc)
        Assert.Equal(2S, t)
        Assert.Equal(73S, nv)
    End Sub

    <Fact>
    Public Sub ReaderErrors()
        Dim u As New utilities()
        Assert.Contains("|23", Web.Read(u, "missing.ies").Err)
        Dim w = Web.Read(u, "nolamps.ies")
        Assert.False(w.Ok)
        Assert.Contains("|3", w.Err)
    End Sub
End Class
