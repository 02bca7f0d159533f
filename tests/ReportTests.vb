Imports Xunit
Imports QuavoTia

''' <summary>
''' Classification reports.
''' </summary>
Public Class ReportTests

    <Fact>
    Public Sub IndoorThenRoadReport()
        Dim u As New utilities()
        Assert.True(Web.Read(u, "point.ies").Ok)
        Dim cie As String = ""
        u.ReportDataIndoor(cie)
        Assert.Equal("Direct", cie)
        Dim ies As String = "", longClass As String = "", cutoff As String = ""
        Dim maxCd, maxCd80, maxCd90 As Double
        u.ReportDataRoad(ies, longClass, cutoff, maxCd, maxCd80, maxCd90)
        ' 80 degrees lies between 500 at 67.5 and 100 at 90: 500 - 400·12.5/22.5 = 277.8. 100 cd at
        ' 90 is above 5% of 1000 lm: Non-Cutoff. One plane with its peak at nadir: Type V, Very Short.
        Assert.Equal(1000, maxCd)
        Assert.Equal(277.8, maxCd80, 1)
        Assert.Equal(100, maxCd90)
        Assert.Equal("Non-Cutoff", cutoff)
        Assert.Equal("Type V", ies)
        Assert.Equal("Very Short", longClass)

        ' An even sphere sends half its light up: General Diffuse.
        Web.Load(u, 1, {0, 90, 180}, {0}, {New Double() {100, 100, 100}})
        u.ReportDataIndoor(cie)
        Assert.Equal("General Diffuse", cie)
    End Sub

    <Fact>
    Public Sub FloodBeamAndFieldAngles()
        Dim u As New utilities()
        ' Type B, flat across H; along V 0, 500, 1000, 500, 0 at -90, -45, 0, 45, 90.
        Dim row = New Double() {0, 500, 1000, 500, 0}
        Web.Load(u, 2, {-90, -45, 0, 45, 90}, {-90, 0, 90}, {row, row, row})
        Dim typeH As String = "", typeV As String = "", beamH, beamV, fieldH, fieldV As Single
        u.ReportDataFlood(typeH, typeV, beamH, beamV, fieldH, fieldV)
        ' Field at 10%: 100 cd is reached at ±(90 - 45·100/500) = ±81; beam at 50%: ±45.
        ' Across H nothing falls below either level, which is reported as 180.
        Assert.Equal(162, fieldV, 1)
        Assert.Equal(90, beamV, 1)
        Assert.Equal(180, fieldH)
        Assert.Equal(180, beamH)
    End Sub
End Class
