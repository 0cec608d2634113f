' Pins the arithmetic of the colour helpers to exact expected values. The checks cover blending,
' adding and fading colours, the saturation ColorMatrix, and the HLS value that keeps a Color and
' its hue, lightness and saturation in step.
Imports System.Drawing.Imaging

Public Class ColourTests

    <Fact>
    Public Sub LerpAddAndFadeFollowTheirRules()
        ' Halfway from 0 to 255 is 127.5, and the expected 128 rounds it up; alpha stays at 255.
        Assert.Equal(Color.FromArgb(255, 128, 128, 128), Color_Lerp(Color.Black, Color.White, 0.5!))
        Dim Half As Color = Color.FromArgb(100, 0, 0, 0)
        ' The last argument decides alpha: False keeps the first colour's 100, while True blends
        ' alpha too, reaching 255 at 1.
        Assert.Equal(Color.FromArgb(100, 255, 255, 255), Color_Lerp(Half, Color.White, 1, False))
        Assert.Equal(Color.FromArgb(255, 255, 255, 255), Color_Lerp(Half, Color.White, 1, True))

        Dim Grey As Color = Color.FromArgb(100, 100, 100)
        ' The added colour is weighted by its alpha: red gains 200 × 128 / 255 ≈ 100, giving 200.
        Assert.Equal(Color.FromArgb(200, 100, 100), Color_Add(Grey, Color.FromArgb(128, 200, 0, 0)))
        ' With full alpha and factor 1.5, red would reach 100 + 300 and is clamped at 255; green
        ' gets 100 + 75 = 175, and blue adds 0.
        Assert.Equal(Color.FromArgb(255, 175, 100), Color_Add(Grey, Color.FromArgb(255, 200, 50, 0), 1.5!))
        Assert.Equal(Grey, Color_Add(Grey, Color.FromArgb(0, 200, 0, 0)))
        ' Zero alpha or a negative factor adds nothing, so Grey comes back unchanged.
        Assert.Equal(Grey, Color_Add(Grey, Color.Red, -1))

        Dim Faded As Color = Color_Fade(Color.FromArgb(200, 1, 2, 3), 0.5!)
        ' Fade scales alpha only: 200 × 0.5 = 100. A factor above 1 keeps 200, and one below 0
        ' gives 0.
        Assert.Equal(Color.FromArgb(100, 1, 2, 3), Faded)
        Assert.Equal(200, Color_Fade(Color.FromArgb(200, 1, 2, 3), 1.5!).A)
        Assert.Equal(0, Color_Fade(Color.White, -1).A)
    End Sub

    <Fact>
    Public Sub SaturationMatrixGreysTintsAndFadesAlpha()
        Dim Identity As ColorMatrix = ColorMatrix_Saturation(1, 0.5!)
        ' Saturation 1 leaves the colour rows as identity; the second argument lands in Matrix33,
        ' the alpha scale.
        Assert.Equal({1.0!, 0, 0, 1, 0, 0, 1, 0.5!}, {Identity.Matrix00, Identity.Matrix01, Identity.Matrix10, Identity.Matrix11, Identity.Matrix20, Identity.Matrix21, Identity.Matrix22, Identity.Matrix33})
        Dim Tinted As ColorMatrix = ColorMatrix_Saturation(1, 1, Color.FromArgb(255, 128, 0))
        ' A tint multiplies each diagonal entry by its channel over 255: 255 gives 1, 128 gives
        ' 128/255, and 0 gives 0.
        Assert.Equal({1.0!, 128 / 255.0!, 0}, {Tinted.Matrix00, Tinted.Matrix11, Tinted.Matrix22})
        Dim Grey As ColorMatrix = ColorMatrix_Saturation(0, 1)
        ' At saturation 0, each input channel's row holds one weight in all three output columns,
        ' so every output channel gets the same weighted sum. The weights add up to 1, so white
        ' stays white.
        Assert.Equal({0.3086!, 0.3086!, 0.3086!, 0.6094!, 0.6094!, 0.082!, 0.082!}, {Grey.Matrix00, Grey.Matrix01, Grey.Matrix02, Grey.Matrix10, Grey.Matrix11, Grey.Matrix20, Grey.Matrix22})
    End Sub

    <Fact>
    Public Sub HlsKeepsColourAndHueLightnessSaturationInStep()
        Dim Value As New HLS With {.Color = Color.Red}
        ' Pure red has hue 0, saturation 1 and lightness 0.5. Hue is a fraction of a turn, so
        ' yellow is 1/6 and blue is 2/3.
        Assert.Equal({0, 1, 0.5}, {Value.H, Value.S, Value.L})
        Value.G = 255
        Assert.Equal(1 / 6, Value.H, 6)
        Value.Color = Color.Blue
        Assert.Equal(2 / 3, Value.H, 6)

        Value.Color = Color.Red
        Value.L = 0.25
        ' Lightness 0.25 halves full red; 127.5 is expected as 127.
        Assert.Equal(Color.FromArgb(127, 0, 0), Value.Color)
        Value.H = 1 / 3
        Assert.Equal(Color.FromArgb(0, 127, 0), Value.Color)
        Value.A = 10
        ' Setting A keeps hue, lightness and saturation as they were.
        Assert.Equal(Color.FromArgb(10, 0, 127, 0), Value.Color)
        Assert.Equal(1 / 3, Value.H, 6)
        Value.S = 0
        ' Saturation 0 gives grey at lightness 0.25: 63.75 is expected as 63.
        Assert.Equal(Color.FromArgb(10, 63, 63, 63), Value.Color)

        Value.Color = Color.FromArgb(128, 128, 128)
        ' A grey has no hue, so both H and S come back as 0.
        Assert.Equal({0, 0}, {Value.H, Value.S})
    End Sub

End Class
