Imports Xunit
Imports QuavoTia

''' <summary>
''' Indoor: room cavity ratio, coefficient of utilisation and spacing criteria.
''' </summary>
Public Class IndoorTests

    <Fact>
    Public Sub RoomCavityAndUtilisation()
        Dim u As New utilities()
        ' RCR = 5·3·(10 + 20) / 200 = 2.25; no ceiling or floor cavity leaves both reflectances.
        Dim ceiling As Single = 0.8, wall As Single = 0.5, floor As Single = 0.2, rcr, area As Single
        u.CalcRCR(10, 20, 3, 0, 0, ceiling, wall, floor, rcr, area)
        Assert.Equal({2.25F, 200, 0.8F, 0.2F}, {rcr, area, ceiling, floor})
        ' A 1 m ceiling cavity with darker walls gives an effective ceiling between the two.
        u.CalcRCR(10, 20, 3, 1, 0, ceiling, wall, floor, rcr, area)
        Assert.InRange(ceiling, 0.5F, 0.79F)

        ' RCR 0: CU = (down + ρc·up) / (1 - ρc·ρf), 0.8 down and 0.1 up in a 0.8/0.2 room: 1.0476.
        Assert.Equal(1.0476, u.CalcCUShort(0, 0.8, 0.5, 0.2, 0.6, 0.1, 0.8), 4)
        ' A black room keeps only the direct part: direct ratio 0.6 of 0.8 down.
        Assert.Equal(0.48, u.CalcCUShort(2, 0, 0, 0, 0.6, 0.1, 0.8), 4)

        ' point.ies sends 2π·Σ|Δcos|·mean I = 3704 lm down against its rated 1000 lm: at RCR 0,
        ' 3.7044 / (1 - 0.8·0.2) = 4.41. Its light falls to half at 0.68 sideways from 1 up
        ' (I·cos³: 493 against 1000), so both spacing criteria are 1.36.
        Assert.True(Web.Read(u, "point.ies").Ok)
        Dim cu, sx, sy, down, up As Single
        u.CalcCU(0.8, 0.5, 0.2, 0, cu, sx, sy, down, up)
        Assert.Equal(3.7044, down, 3)
        Assert.Equal(4.41, cu, 2)
        Assert.Equal({1.36F, 1.36F}, {sx, sy})
        ' In a black room at RCR 2 only the share reaching the floor directly is left.
        u.CalcCU(0, 0, 0, 2, cu, sx, sy, down, up)
        Assert.InRange(cu, 0.1F, down - 0.1F)
    End Sub

    <Fact>
    Public Sub SpacingCriteria()
        Dim u As New utilities()
        Assert.True(Web.Read(u, "point.ies").Ok)
        ' Half the nadir value at 0.68 along each axis; four luminaires at the corners of a 1.52
        ' square give 4·244 at its centre (r = 1.075), at most the nadir value for the first time.
        Dim sx, sy, diameter As Single
        u.CalcSpcCriteria(1, sx, sy, diameter)
        Assert.Equal({1.36F, 1.36F}, {sx, sy})
        Assert.Equal(1.52, diameter, 2)
        ' Less than 60% down: no criteria.
        u.CalcSpcCriteria(0.5, sx, sy, diameter)
        Assert.Equal({0F, 0F, 0F}, {sx, sy, diameter})
        ' Nothing straight down has no half value either, here and in CalcCU.
        Web.Load(u, 1, {0, 30, 60, 90, 180}, {0}, {New Double() {0, 800, 400, 100, 0}})
        u.CalcSpcCriteria(1, sx, sy, diameter)
        Assert.Equal({0F, 0F, 0F}, {sx, sy, diameter})
        Dim cu As Single
        u.CalcCU(0.8, 0.5, 0.2, 0, cu, sx, sy)
        Assert.Equal({0F, 0F}, {sx, sy})
    End Sub
End Class
