Imports Xunit

' Module1 keeps one photometric web and one luminaire for the whole process, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What a photometric reader hands back, read the way a host reads a file.
''' </summary>
Public Class Web
    Public Ok As Boolean, Err As String, Keywords() As String, TiltInclude As Boolean, LampGeo As Short
    Public TiltAngles() As Single, TiltFactors() As Single, Lamps As Short, LumensPerLamp As Single, Multiplier As Single
    Public PhotoType As Short, UnitsType As Short, Width As Single, Length As Single, Height As Single
    Public BallastFactor As Single, Watts As Single, VertAngles() As Single, HorAngles() As Single, Candela(,) As Double
    Public MaxCd As Double, MaxCdVert As Single, MaxCdHor As Single

    Public Shared ReadOnly Folder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data") & "/"

    ''' <summary>Reads data/Name through InputPhotoFileUniversal.</summary>
    Public Shared Function Read(u As QuavoTia.utilities, name As String) As Web
        Dim w As New Web
        w.Ok = u.InputPhotoFileUniversal(Folder & name, w.Keywords, w.TiltInclude, w.LampGeo, w.TiltAngles, w.TiltFactors, w.Lamps, w.LumensPerLamp, w.Multiplier, w.PhotoType, w.UnitsType, w.Width, w.Length, w.Height, w.BallastFactor, w.Watts, w.VertAngles, w.HorAngles, w.Candela, w.MaxCd, w.MaxCdVert, w.MaxCdHor, w.Err)
        Return w
    End Function
End Class
