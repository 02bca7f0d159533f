Imports Xunit
Imports QuavoTia

''' <summary>
''' Colour values, components, reflectance and transmittance.
''' </summary>
Public Class ColourTests

    <Fact>
    Public Sub ColoursReflectanceAndTransmittance()
        Dim u As New utilities()
        ' 660510 = 10·65536 + 20·256 + 30.
        Dim r, g, b As Integer
        u.RGBValues(660510, r, g, b)
        Assert.Equal({30, 20, 10}, {r, g, b})
        ' &HFF8000: low byte 0 to red, 128/255 green, top byte 255 to blue.
        Dim red, green, blue As Single
        u.RGBComponents(&HFF8000, red, green, blue)
        Assert.Equal({0F, 0.502F, 1}, {red, green, blue})
        ' Grey of luminance 0.5 scaled to a transmittance of 0.8.
        red = 0.5 : green = 0.5 : blue = 0.5
        u.RGBTransComponents(0.8, red, green, blue)
        Assert.Equal({0.8F, 0.8F, 0.8F}, {red, green, blue})
        ' Grey 130: 130/255 = 0.5098, rounded to 0.51 (a grey may reach 1).
        Dim reflect As Single
        u.Reflectance(130 + 130 * 256 + 130 * 65536, reflect)
        Assert.Equal(0.51F, reflect)
        ' (0.5, 0.25, 0) scales to (255, 128, 0): (0.2125·255 + 0.7154·128)·0.5 / 255 = 0.2858, cut to 0.28.
        Assert.Equal(0.28F, u.MaxTrans(0.5, 0.25, 0))
    End Sub
End Class
