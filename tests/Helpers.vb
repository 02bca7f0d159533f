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

    ''' <summary>Reads data/Name through InputPhotoFileUniversal, MaxCd passed in as given.</summary>
    Public Shared Function Read(u As QuavoTia.utilities, name As String, Optional maxCd As Double = 0) As Web
        Dim w As New Web With {.MaxCd = maxCd}
        w.Ok = u.InputPhotoFileUniversal(IO.Path.Combine(Folder, name), w.Keywords, w.TiltInclude, w.LampGeo, w.TiltAngles, w.TiltFactors, w.Lamps, w.LumensPerLamp, w.Multiplier, w.PhotoType, w.UnitsType, w.Width, w.Length, w.Height, w.BallastFactor, w.Watts, w.VertAngles, w.HorAngles, w.Candela, w.MaxCd, w.MaxCdVert, w.MaxCdHor, w.Err)
        Return w
    End Function

    ''' <summary>Loads a web through PhotometricData: angles, and candela rows one per horizontal angle, 1000 lm.</summary>
    Public Shared Sub Load(u As QuavoTia.utilities, photoType As Short, vert() As Single, hor() As Single, rows()() As Double)
        Dim v(vert.Length) As Single, h(hor.Length) As Single, c(hor.Length, vert.Length) As Double
        Array.Copy(vert, 0, v, 1, vert.Length)
        Array.Copy(hor, 0, h, 1, hor.Length)
        For i = 0 To hor.Length - 1
            For j = 0 To vert.Length - 1
                c(i + 1, j + 1) = rows(i)(j)
            Next
        Next
        Dim maxCd As Double, maxV, maxH As Single
        u.PhotometricData(1, 1000, photoType, vert.Length, hor.Length, v, h, c, 1, 1000, 2, 0, 0, 0, 1, 100, maxCd, maxV, maxH)
    End Sub
End Class

''' <summary>
''' The line and label arrays a plot member appends to, each holding the unused slot 0.
''' </summary>
Public Class Plot
    Public X1() As Single = {0}, Y1() As Single = {0}, X2() As Single = {0}, Y2() As Single = {0}, Color() As Integer = {0}
    Public Label() As String = {""}, LabelX() As Single = {0}, LabelY() As Single = {0}, LabelColor() As Integer = {0}, LabelFont() As Integer = {0}

    ''' <summary>Index of the line from (x1,y1) to (x2,y2), both ways, within 0.5 pixel; -1 if none.</summary>
    Public Function Find(x1 As Single, y1 As Single, x2 As Single, y2 As Single) As Integer
        Dim near = Function(a As Single, b As Single) Math.Abs(a - b) <= 0.5
        For i = 1 To UBound(Me.X1)
            If near(Me.X1(i), x1) And near(Me.Y1(i), y1) And near(Me.X2(i), x2) And near(Me.Y2(i), y2) Then Return i
            If near(Me.X1(i), x2) And near(Me.Y1(i), y2) And near(Me.X2(i), x1) And near(Me.Y2(i), y1) Then Return i
        Next
        Return -1
    End Function
End Class
