''' <summary>
''' Checks the image helpers by drawing small known images and sampling single pixels: nine-patch
''' stretching and fading, box and bilinear blurs, and drawing a control tree into a bitmap.
''' NinePatch builds a 30x30 source that Patched stretches into a 100x50 target, so each expected
''' colour shows which source square lands at a given target point.
''' </summary>
Public Class ImageTests

    ''' <summary>
    ''' Index i goes to column i Mod 3 and row i \ 3, so Red is top-left, Blue top-right, Cyan
    ''' centre, White bottom-left and Gray bottom-right.
    ''' </summary>
    Private Shared ReadOnly Grid As Color() = {Color.Red, Color.Lime, Color.Blue, Color.Yellow, Color.Cyan, Color.Magenta, Color.White, Color.Black, Color.Gray}

    ''' <summary>
    ''' A 30x30 image of nine 10x10 squares, row by row in the colours of Grid.
    ''' </summary>
    Private Shared Function NinePatch() As Bitmap
        Return Draw(30, 30, Sub(g)
                                For i As Integer = 0 To 8
                                    g.FillRectangle(New SolidBrush(Grid(i)), (i Mod 3) * 10, (i \ 3) * 10, 10, 10)
                                Next
                            End Sub)
    End Function

    Private Shared Function Patched(Margins As Padding, Optional Fade As Single = 1) As Bitmap
        Return Draw(100, 50, Sub(g) Draw9Patch(g, New Rectangle(0, 0, 100, 50), NinePatch(), Margins, Fade))
    End Function

    ''' <summary>
    ''' libgdiplus leaves out a section stretched in one direction only, so the edges are not
    ''' checked here: the corners keep their size and the centre stretches both ways.
    ''' </summary>
    <Fact>
    Public Sub NinePatchKeepsCornersAndStretchesTheCentre()
        Dim Bmp As Bitmap = Patched(New Padding(10))
        ' Each of the four outer points lies 5 pixels inside a corner, within the 10-pixel
        ' margins, so it must show the matching source corner; (50,25) lies in the stretched
        ' centre.
        Dim Points As Point() = {New Point(5, 5), New Point(95, 5), New Point(50, 25), New Point(5, 45), New Point(95, 45)}
        Dim Colours As Color() = {Color.Red, Color.Blue, Color.Cyan, Color.White, Color.Gray}
        For i As Integer = 0 To Points.Length - 1
            AssertColor(Colours(i), Bmp.GetPixel(Points(i).X, Points(i).Y))
        Next
        Dim Faded As Color = Patched(New Padding(10), 0.5!).GetPixel(50, 25)
        ' Half fade is expected to give an alpha near 128; the range allows for rounding.
        Assert.InRange(CInt(Faded.A), 120, 135)
        AssertColor(Color.Cyan, Faded)

        ' Padding's order is left, top, right, bottom, so only the left margin is zero here and
        ' the right-hand corners must still appear at x=95.
        Bmp = Patched(New Padding(0, 10, 10, 10))
        AssertColor(Color.Blue, Bmp.GetPixel(95, 5))
        AssertColor(Color.Gray, Bmp.GetPixel(95, 45))
    End Sub

    <Fact>
    Public Sub BoxBlurAveragesTheWindowWithRepeatedEdges()
        Dim Bmp As Bitmap = Filled(5, 5, Color.Black)
        Bmp.SetPixel(2, 2, Color.White)
        Bmp.SetPixel(0, 0, Color.White)
        Assert.Equal(Color.White.ToArgb, BlurImage_Box(Bmp, 1).GetPixel(2, 2).ToArgb)
        Dim Blurred As Bitmap = BlurImage_Box(Bmp, 2)
        ' The expected values match a 3x3 mean with edge pixels repeated: one white pixel in nine
        ' gives 255/9, about 28. At (0,0) the clamped window counts the white corner four times,
        ' giving 4*255/9, about 113.
        AssertColor(Color.FromArgb(28, 28, 28), Blurred.GetPixel(2, 2), 1)
        AssertColor(Color.FromArgb(28, 28, 28), Blurred.GetPixel(3, 3), 1)
        AssertColor(Color.FromArgb(0, 0, 0), Blurred.GetPixel(4, 4), 1)
        AssertColor(Color.FromArgb(113, 113, 113), Blurred.GetPixel(0, 0), 1)
        Assert.Equal(255, CInt(Blurred.GetPixel(4, 0).A))
    End Sub

    <Fact>
    Public Sub BilinearBlurShrinksAndPadsTheImage()
        Dim Bmp As Bitmap = Filled(200, 100, Color.Red)
        Dim Small As Bitmap = BlurImage_Bilinear(Bmp, 4, True, 1)
        ' The expected size is a quarter of 200x100, which is 50x25, plus 20 in each direction.
        Assert.Equal(New Size(70, 45), Small.Size)
        AssertColor(Color.Red, Small.GetPixel(35, 22), 3)
        Assert.Equal(255, CInt(Small.GetPixel(35, 22).A))
        ' Changing only the last argument from 1 to 0 makes the same centre pixel an expected gray
        ' of 79 instead of red.
        AssertColor(Color.FromArgb(79, 79, 79), BlurImage_Bilinear(Bmp, 4, True, 0).GetPixel(35, 22), 2)
    End Sub

    <Fact>
    Public Sub DrawToBitmap2DrawsVisibleChildrenAtTheirOffsets()
        Dim Root As New Panel With {.BackColor = Color.White, .Size = New Size(100, 80)}
        Dim Child As New Panel With {.BackColor = Color.Red, .Location = New Point(20, 10), .Size = New Size(30, 20)}
        Child.Controls.Add(New Panel With {.BackColor = Color.Blue, .Location = New Point(5, 5), .Size = New Size(10, 10)})
        Root.Controls.Add(Child)
        Root.Controls.Add(New Panel With {.BackColor = Color.Lime, .Location = New Point(60, 50), .Size = New Size(20, 20), .Visible = False})
        Using Host As Form = Show(Root)
            Dim Bmp As New Bitmap(120, 100)
            DrawToBitmap2(Root, Bmp, New Rectangle(10, 10, 100, 80))
            ' The target rectangle starts at (10,10). The child panel is expected at (30,20), its
            ' nested panel at (35,25), and the hidden panel's spot at (70,60) stays white. Pixel
            ' (5,5) lies outside the target and keeps the new bitmap's zero alpha.
            AssertColor(Color.White, Bmp.GetPixel(12, 12))
            AssertColor(Color.Red, Bmp.GetPixel(32, 22))
            AssertColor(Color.Blue, Bmp.GetPixel(37, 27))
            AssertColor(Color.White, Bmp.GetPixel(72, 62))
            Assert.Equal(0, CInt(Bmp.GetPixel(5, 5).A))
        End Using
    End Sub

End Class
