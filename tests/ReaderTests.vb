Imports Xunit
Imports QuavoTia

''' <summary>
''' The TM14 and EULUMDAT readers through InputPhotoFileUniversal, and writing a web out.
''' </summary>
Public Class ReaderTests

    <Fact>
    Public Sub TM14FileIsReadAndScaledByItsFlux()
        Dim u As New utilities()
        Dim w = Web.Read(u, "web.cib")
        Assert.True(w.Ok, w.Err)
        Assert.Equal({0F, 0F, 90F, 180F}, w.HorAngles)
        Assert.Equal({0F, 0F, 45F, 90F}, w.VertAngles)
        ' Intensities per 1000 lm times 2 klm: 500 becomes 1000 cd, 300 on C90 at 45 becomes 600.
        Assert.Equal(1000, w.Candela(1, 1))
        Assert.Equal(600, w.Candela(2, 2))
        Assert.Equal("[LUMINAIRE] Test luminaire", w.Keywords(4))
        Assert.Equal(2S, w.UnitsType)
        u.InitPTxPT(2, 1, 0)
        u.LuminaireLocation(0, 0, 10, 0, 0, 0, 0, 1)
        Assert.Equal(10.0F, u.CalcPtxPt(0, 0, 0, 0, 0), 3)

        w = Web.Read(u, "cut.cib")
        Assert.False(w.Ok)
        Assert.Equal("|20", w.Err)
    End Sub

    <Fact>
    Public Sub EulumdatFileScaledFromCandelaPerKilolumen()
        Dim u As New utilities()
        ' No symmetry: four planes read, a fifth at 360 copied from C0; 2000 lm makes 500 cd/klm 1000 cd.
        Dim w = Web.Read(u, "asym.ldt")
        Assert.True(w.Ok, w.Err)
        Assert.Equal({0F, 0F, 90F, 180F, 270F, 360F}, w.HorAngles)
        Assert.Equal(1000, w.Candela(1, 1))
        Assert.Equal(400, w.Candela(3, 2))
        Assert.Equal(800, w.Candela(5, 2))
        Assert.Equal("[LUMINAIRE] Test luminaire", w.Keywords(6))
        ' Rotational symmetry: one plane at 0.
        ' A larger maximum left in the caller's variable is replaced by this file's.
        w = Web.Read(u, "round.ldt", 5000)
        Assert.True(w.Ok, w.Err)
        Assert.Equal(1000, w.MaxCd)
        Assert.Equal({0F, 0F}, w.HorAngles)
        Assert.Equal({0.0, 1000, 800, 200}, {w.Candela(0, 0), w.Candela(1, 1), w.Candela(1, 2), w.Candela(1, 3)})
    End Sub

    <Fact>
    Public Sub WrittenWebReadsBack()
        Dim u As New utilities()
        Assert.True(Web.Read(u, "asym.ldt").Ok)
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".ies"), err As String = ""
        Assert.True(u.DumpFormattedPhotoFile(file, err), err)
        Dim back = Web.Read(u, file)
        IO.File.Delete(file)
        Dim w = Web.Read(New utilities(), "asym.ldt")
        Assert.True(back.Ok, back.Err)
        Assert.Equal(w.VertAngles, back.VertAngles)
        Assert.Equal(w.HorAngles, back.HorAngles)
        Assert.Equal(w.Candela, back.Candela)
    End Sub
End Class
