' Draws the shared painting helpers straight into bitmaps with Draw and checks chosen pixels, with
' no control involved. Glass layers are compared against each other to see which part each layer
' changes. The outlines from GetPath are probed point by point for each GlassShape. The plastic
' face, button text and focus cue are checked for corners, shading, placement and alpha.
' DrawParentBackground is tried with no parent, with a form as parent, and with no control at all.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.VisualStyles

Public Class DrawingTests

    ''' <summary>
    ''' Sum of the three channels, from 0 to 765, used only to compare which of two pixels is
    ''' lighter.
    ''' </summary>
    Private Shared Function Brightness(c As Color) As Integer
        Return CInt(c.R) + c.G + c.B
    End Function

    <Fact>
    Public Sub GlassIsGlossyOnTopAndRoundedAtTheCorners()
        Dim Bounds As New RectangleF(0, 0, 60, 30)
        ' The last two flags are off here. Framed and Focused below each turn on one of them, so
        ' their effect can be compared with this plain render.
        Dim Plain As Bitmap = Draw(60, 30, Sub(g) DrawGlass(g, Bounds, GlassShape.RectangleRounded, Color.SteelBlue, Color.Transparent, 0.5!, False, False))
        ' The rounded corner leaves (0, 0) fully transparent, while the centre is opaque.
        Assert.Equal(0, CInt(Plain.GetPixel(0, 0).A))
        Assert.Equal(255, CInt(Plain.GetPixel(30, 15).A))
        ' Rows 3 and 20 sit in the upper and lower halves of the 30 px height.
        Assert.True(Brightness(Plain.GetPixel(30, 3)) > Brightness(Plain.GetPixel(30, 20)), "upper half lighter")
        Dim Framed As Bitmap = Draw(60, 30, Sub(g) DrawGlass(g, Bounds, GlassShape.RectangleRounded, Color.SteelBlue, Color.Transparent, 0.5!, True, False))
        Dim Focused As Bitmap = Draw(60, 30, Sub(g) DrawGlass(g, Bounds, GlassShape.RectangleRounded, Color.SteelBlue, Color.Transparent, 0.5!, False, True))
        ' Row 1 lies on the edge where the frame and focus draw; the frame leaves the centre at
        ' (30, 15) as in the plain render.
        Assert.NotEqual(Plain.GetPixel(30, 1), Framed.GetPixel(30, 1))
        Assert.NotEqual(Plain.GetPixel(30, 1), Focused.GetPixel(30, 1))
        Assert.Equal(Plain.GetPixel(30, 15), Framed.GetPixel(30, 15))

        Dim Tinted As Bitmap = Draw(60, 30, Sub(g) DrawGlass_Back(g, Bounds, GlassShape.Rectangle, Color.SteelBlue, Color.Red, 0.5!))
        ' A solid Red tint is expected to show as red in the lower half.
        AssertColor(Color.Red, Tinted.GetPixel(30, 20))
        Dim Back As Bitmap = Draw(60, 30, Sub(g) DrawGlass_Back(g, Bounds, GlassShape.Rectangle, Color.SteelBlue, Color.Transparent, 0.5!))
        Dim Shone As Bitmap = Draw(60, 30, Sub(g)
                                               DrawGlass_Back(g, Bounds, GlassShape.Rectangle, Color.SteelBlue, Color.Transparent, 0.5!)
                                               ' The shone render adds the fore, frame and focus
                                               ' layers over the same back as Back, so any
                                               ' difference between the two comes from those
                                               ' layers.
                                               DrawGlass_Fore(g, Bounds, GlassShape.Rectangle, Color.SteelBlue, Color.Transparent, 1)
                                               DrawGlass_Frame(g, Bounds, GlassShape.Rectangle, Color.SteelBlue, Color.Transparent, 1)
                                               DrawGlass_Focus(g, Bounds, GlassShape.Rectangle, Color.SteelBlue)
                                           End Sub)
        ' Row 13 is just above the middle, and the fore layer lightens it.
        Assert.True(Brightness(Shone.GetPixel(30, 13)) > Brightness(Back.GetPixel(30, 13)), "haze over the upper half")
        ' The lower half is left exactly as the back layer drew it.
        Assert.Equal(Back.GetPixel(30, 20), Shone.GetPixel(30, 20))
        ' The left edge at (0, 15), where the frame is drawn, changes.
        Assert.NotEqual(Back.GetPixel(0, 15), Shone.GetPixel(0, 15))
    End Sub

    <Fact>
    Public Sub GlassIconDrawsTheIconInTheMiddle()
        ' An 8 × 8 solid red icon on a 32 × 32 glass, so any red pixel can only come from the
        ' icon.
        Dim Icon As Bitmap = Filled(8, 8, Color.Red)
        Dim Bounds As New RectangleF(0, 0, 32, 32)
        Dim WithIcon As Bitmap = Draw(32, 32, Sub(g) DrawGlassIcon(g, Bounds, GlassShape.Rectangle, Color.Gray, Color.Transparent, Icon, 0.5!))
        Dim Bare As Bitmap = Draw(32, 32, Sub(g) DrawGlassIcon(g, Bounds, GlassShape.Rectangle, Color.Gray, Color.Transparent, Nothing, 0.5!))
        ' Red is expected at (16, 24). Meanwhile (2, 24) at the side and (16, 29) near the bottom
        ' match the bare render, so the icon stays clear of those edges.
        Assert.True(WithIcon.GetPixel(16, 24).R > 200 AndAlso WithIcon.GetPixel(16, 24).G < 60, "icon inside")
        Assert.Equal(Bare.GetPixel(2, 24), WithIcon.GetPixel(2, 24))
        Assert.Equal(Bare.GetPixel(16, 29), WithIcon.GetPixel(16, 29))
        Dim Back As Bitmap = Draw(32, 32, Sub(g) DrawGlassIcon_Back(g, Bounds, GlassShape.Rectangle, Color.Gray, Color.Transparent, 0.5!))
        ' The icon back is darker at the top, the opposite of DrawGlass's lighter upper half.
        Assert.True(Brightness(Back.GetPixel(16, 3)) < Brightness(Back.GetPixel(16, 28)), "darker at the top")
        Dim Fore As Bitmap = Draw(32, 32, Sub(g) DrawGlassIcon_Fore(g, Bounds, GlassShape.Rectangle, Color.Gray, Color.Transparent, 0.5!))
        ' The shine is more than half opaque at row 4 and fully transparent at row 25.
        Assert.True(Fore.GetPixel(16, 4).A > 128 AndAlso Fore.GetPixel(16, 25).A = 0, "shine at the top only")
    End Sub

    <Fact>
    Public Sub EveryShapeHasItsOutline()
        Dim Bounds As New RectangleF(0, 0, 100, 30)
        For Each Shape As GlassShape In [Enum].GetValues(GetType(GlassShape))
            Dim Outline As GraphicsPath = GetPath(Bounds, Shape)
            Dim Box As RectangleF = Outline.GetBounds
            ' Every outline must fit within 99 by 29, one less than the bounds, and must contain
            ' the centre (50, 15).
            Assert.True(Box.Left >= 0 AndAlso Box.Top >= 0 AndAlso Box.Right <= 99 AndAlso Box.Bottom <= 29, Shape.ToString & " inside its bounds")
            Assert.True(Outline.IsVisible(50, 15), Shape.ToString)
        Next
        Assert.True(GetPath(Bounds, GlassShape.Rectangle).IsVisible(1, 1))
        ' The plain rectangle spans exactly 0 to 99 across and 0 to 29 down.
        Assert.Equal(New RectangleF(0, 0, 99, 29), GetPath(Bounds, GlassShape.Rectangle).GetBounds)
        ' On 100 × 100 bounds the rounded corner excludes (2, 2); on the 100 × 30 bounds the top
        ' edge still includes (50, 1).
        Assert.False(GetPath(New RectangleF(0, 0, 100, 100), GlassShape.RectangleRounded).IsVisible(2, 2))
        Assert.True(GetPath(Bounds, GlassShape.RectangleRounded).IsVisible(50, 1))
        ' The soft shape cuts even the corner point (0.5, 1).
        Assert.False(GetPath(Bounds, GlassShape.RectangleSoft).IsVisible(0.5!, 1))
        Assert.False(GetPath(Bounds, GlassShape.RectangleRoundedArrowLeft).IsVisible(2, 2))
        ' The left arrow excludes the top-left corner but includes (2, 15) at mid-height, so its
        ' point reaches the left edge there. Its top-right corner at (98, 1) is cut as well.
        Assert.True(GetPath(Bounds, GlassShape.RectangleRoundedArrowLeft).IsVisible(2, 15))
        Assert.False(GetPath(Bounds, GlassShape.RectangleRoundedArrowLeft).IsVisible(98, 1))
        Assert.False(GetPath(Bounds, GlassShape.RectangleRoundedArrowRight).IsVisible(97, 2))
        ' The right arrow mirrors this: (97, 2) lies outside and (97, 15) inside.
        Assert.True(GetPath(Bounds, GlassShape.RectangleRoundedArrowRight).IsVisible(97, 15))
    End Sub

    <Fact>
    Public Sub PlasticCutsItsCornersAndDarkensWhenPressed()
        Dim Bounds As New Rectangle(0, 0, 72, 24)
        Dim Hot As Bitmap = Draw(72, 24, Sub(g) DrawPlastic(g, Bounds, Color.SteelBlue, PushButtonState.Hot))
        Dim Pressed As Bitmap = Draw(72, 24, Sub(g) DrawPlastic(g, Bounds, Color.SteelBlue, PushButtonState.Pressed))
        For Each Corner As Point In {New Point(0, 0), New Point(71, 0), New Point(0, 23), New Point(71, 23)}
            ' All four corner pixels of the plastic face are transparent.
            Assert.Equal(0, CInt(Hot.GetPixel(Corner.X, Corner.Y).A))
        Next
        ' The pixel beside the top-left corner is nearly opaque, so the cut there is a single
        ' pixel.
        Assert.True(Hot.GetPixel(1, 0).A > 200)
        ' Pressed darkens the centre compared with Hot, and within Hot, row 2 is lighter than row
        ' 21.
        Assert.True(Brightness(Hot.GetPixel(36, 12)) > Brightness(Pressed.GetPixel(36, 12)), "pressed is darker")
        Assert.True(Brightness(Hot.GetPixel(36, 2)) > Brightness(Hot.GetPixel(36, 21)), "lighter at the top")
        Dim Disabled As Bitmap = Draw(72, 24, Sub(g) DrawPlastic(g, Bounds, Color.SteelBlue, PushButtonState.Disabled))
        ' The disabled face has alpha 64 at its centre.
        Assert.Equal(64, CInt(Disabled.GetPixel(36, 12).A))
    End Sub

    <Fact>
    Public Sub ButtonTextIsCentredShiftedWhenPressedAndFadedWhenDisabled()
        Dim Bounds As New Rectangle(0, 0, 80, 24)
        Dim Font As New Font(FontFamily.GenericSansSerif, 9)
        ' Draws black "Go" in the given state, with both flags off and an optional image.
        Dim Text As Func(Of PushButtonState, Image, Bitmap) = Function(State, Image) Draw(80, 24, Sub(g) DrawButtonText(g, Bounds, Color.Black, Font, "Go", State, False, False, Image))
        Dim Normal As Bitmap = Text(PushButtonState.Normal, Nothing)
        Dim Inked As New List(Of Point)
        For x As Integer = 0 To 79
            For y As Integer = 0 To 23
                ' Pixels with alpha above 200 count as ink.
                If Normal.GetPixel(x, y).A > 200 Then Inked.Add(New Point(x, y))
            Next
        Next
        Assert.NotEmpty(Inked)
        ' An average ink column between 35 and 45 puts the text around the middle column, 40.
        Assert.InRange(Inked.Average(Function(p) p.X), 35, 45)
        Dim Pressed As Bitmap = Text(PushButtonState.Pressed, Nothing)
        ' Pressed moves every inked pixel down by exactly one row and leaves it otherwise
        ' unchanged.
        Assert.All(Inked, Sub(p) Assert.Equal(Normal.GetPixel(p.X, p.Y), Pressed.GetPixel(p.X, p.Y + 1)))
        ' Disabled text peaks at an alpha between 100 and 140, about half of full ink.
        Assert.InRange(Inked.Max(Function(p) CInt(Text(PushButtonState.Disabled, Nothing).GetPixel(p.X, p.Y).A)), 100, 140)

        Dim WithIcon As Bitmap = Text(PushButtonState.Normal, Filled(32, 32, Color.Red))
        ' Columns on row 12 that are exactly opaque red can only come from the 32 × 32 red image.
        Dim RedColumns As List(Of Integer) = Enumerable.Range(0, 80).Where(Function(x) WithIcon.GetPixel(x, 12) = Color.FromArgb(255, 255, 0, 0)).ToList
        ' There are 24 red columns, the height of the bounds, rather than the image's 32.
        Assert.Equal(24, RedColumns.Count)
        ' The range runs from just right of the last red column to column 79, where dark text must
        ' appear.
        Assert.True(Enumerable.Range(RedColumns.Max + 1, 79 - RedColumns.Max).Any(Function(x) WithIcon.GetPixel(x, 12).A > 200 AndAlso WithIcon.GetPixel(x, 12).R < 60), "text right of the icon")

        Dim Shadowed As Bitmap = Draw(80, 24, Sub(g) DrawButtonText(g, Bounds, Color.Black, Font, "Go", PushButtonState.Normal, False, True, Nothing))
        ' The second flag adds a shadow: some pixel left empty in Normal gets red 255 in Shadowed,
        ' a light shadow beside the black text.
        Assert.True(Enumerable.Range(0, 80).Any(Function(x) Enumerable.Range(0, 24).Any(Function(y) Normal.GetPixel(x, y).A = 0 AndAlso Shadowed.GetPixel(x, y).A > 0 AndAlso Shadowed.GetPixel(x, y).R = 255)), "white shadow beside dark text")
    End Sub

    <Fact>
    Public Sub FocusCueAndParentBackground()
        Dim Focus As Bitmap = Draw(80, 24, Sub(g) DrawButtonFocus(g, New Rectangle(0, 0, 80, 24), Color.SteelBlue))
        ' The cue is inked 2 px in from the edges, at (2, 2), (77, 21) and (40, 2).
        Assert.True(Focus.GetPixel(2, 2).A > 0 AndAlso Focus.GetPixel(77, 21).A > 0 AndAlso Focus.GetPixel(40, 2).A > 0)
        ' Alphas are never negative, so a sum of 0 means the pixels just outside the cue and the
        ' centre are all empty.
        Assert.Equal(0, CInt(Focus.GetPixel(1, 1).A) + Focus.GetPixel(78, 22).A + Focus.GetPixel(40, 12).A)

        Dim Loose As New Button With {.BackColor = Color.Yellow}
        ' A control with no parent gets its own BackColor, yellow.
        AssertColor(Color.Yellow, Draw(10, 10, Sub(g) DrawParentBackground(g, New Rectangle(0, 0, 10, 10), Loose)).GetPixel(5, 5))
        Dim Parented As New Button With {.BackColor = Color.Yellow}
        Using Host As Form = Show(Parented)
            ' Once the button is on the white host, the parent's background is drawn instead of
            ' the button's yellow.
            AssertColor(Color.White, Draw(10, 10, Sub(g) DrawParentBackground(g, New Rectangle(0, 0, 10, 10), Parented)).GetPixel(5, 5))
        End Using
        ' With no control, nothing is drawn and the pixel stays transparent.
        Assert.Equal(0, CInt(Draw(10, 10, Sub(g) DrawParentBackground(g, New Rectangle(0, 0, 10, 10), Nothing)).GetPixel(5, 5).A))
    End Sub

End Class
