' Checks what each button style paints, reading the control's drawn image through Shown over the
' white host form that Show creates. ParentPixels measures how much of that white shows through
' the face, which tells a hidden face from a drawn one. Every button made here has transitions
' off, so each redraw shows its final look without waiting for a fade. The tests cover the Render
' and RenderButtonState hooks and the rules for hiding the normal face and the focus cue. They
' also check that changes to text, colour, font, image and shape reach the drawn face.
Imports System.Windows.Forms.VisualStyles

Public Class ButtonLookTests

    ''' <summary>
    ''' Blue exceeds red by 110 levels, which FlatToolButtonShowsItsFaceOnlyWhenHot uses to tell the
    ''' face from white.
    ''' </summary>
    Private Shared ReadOnly Face As Color = Color.FromArgb(120, 170, 230)

    Private Shared Function NewButton(Style As UserDrawnButton.Style) As UserDrawnButton
        Return New UserDrawnButton With {.ButtonStyle = Style, .Text = "Flat", .BackColor = Face, .ForeColor = Color.Black, .AnimateTransitions = False, .Location = New Point(10, 10), .Size = New Size(80, 30)}
    End Function

    ' How much of the white parent shows inside the face: none where a face is drawn.
    Private Shared Function ParentPixels(Bmp As Bitmap) As Integer
        ' The area holds 72 × 22 = 1584 pixels. More than 1000 near-white pixels means the parent
        ' mostly shows through, and fewer than 100 means a face covers it. The tolerance of 3
        ' keeps light face pixels from counting as white.
        Return CountNear(Bmp, New Rectangle(4, 4, 72, 22), Color.White, 3)
    End Function

    <Fact>
    Public Sub EveryStyleDrawsAFaceAndRenderComesAfterIt()
        Dim States As New List(Of PushButtonState)
        Dim Buttons As New List(Of UserDrawnButton)
        For Each Style As UserDrawnButton.Style In [Enum].GetValues(GetType(UserDrawnButton.Style))
            Dim Button As UserDrawnButton = NewButton(Style)
            ' Even with HideNormal off, the loop below expects FlatTool alone to leave its face
            ' out.
            Button.HideNormal = False
            Button.Location = New Point(10, 10 + Buttons.Count * 34)
            AddHandler Button.Render, Sub(Sender As Object, g As Graphics, State As PushButtonState, Focused As Boolean, Clip As RectangleF, ByRef Again As Boolean)
                                          States.Add(State)
                                          ' Render draws a single red pixel at (78, 14). Finding
                                          ' it red afterwards shows that Render runs after the
                                          ' face is painted.
                                          g.FillRectangle(Brushes.Red, 78, 14, 1, 1)
                                      End Sub
            Buttons.Add(Button)
        Next
        ' Index 6 is the seventh style in enum order. The gold this handler clears to is expected
        ' to replace that style's face.
        AddHandler Buttons(6).RenderButtonState, Sub(Sender As Object, g As Graphics, State As PushButtonState, Focused As Boolean) g.Clear(Color.Gold)
        Using Host As Form = Show(Buttons.ToArray)
            For Each Button As UserDrawnButton In Buttons
                Dim Bmp As Bitmap = Shown(Button)
                Dim Hidden As Boolean = Button.ButtonStyle = UserDrawnButton.Style.FlatTool
                ' Only FlatTool is expected to show the white parent through its face.
                Assert.Equal(Hidden, ParentPixels(Bmp) > 1000)
                AssertColor(Color.Red, Bmp.GetPixel(78, 14))
            Next
            AssertColor(Color.Gold, Shown(Buttons(6)).GetPixel(40, 4))
            ' No button was hovered, pressed or disabled, so every Render call should report
            ' Normal.
            Assert.DoesNotContain(States, Function(s) s <> PushButtonState.Normal)
            ' For Buttons(5), the corner pixels (0, 0) and (79, 29) lie outside its Region while
            ' (1, 0) lies inside, so its region cuts single corner pixels. Buttons(4) keeps no
            ' Region at all.
            Assert.False(Buttons(5).Region.IsVisible(0, 0))
            Assert.False(Buttons(5).Region.IsVisible(79, 29))
            Assert.True(Buttons(5).Region.IsVisible(1, 0))
            Assert.Null(Buttons(4).Region)
        End Using
    End Sub

    <Fact>
    Public Sub FlatButtonShowsItsFaceAndText()
        Dim Button As UserDrawnButton = NewButton(UserDrawnButton.Style.Flat)
        Using Host As Form = Show(Button)
            Dim Bmp As Bitmap = Shown(Button)
            AssertColor(Face, Bmp.GetPixel(4, 4))
            ' (0, 15) is on the left border, halfway down.
            Assert.True(Bmp.GetPixel(0, 15).GetBrightness < Face.GetBrightness, "border darker than the face")
            ' Tolerance 60 also counts dark anti-aliased text pixels; more than 5 in the middle
            ' area means text was drawn.
            Assert.True(CountNear(Bmp, New Rectangle(20, 5, 40, 20), Color.Black, 60) > 5, "text drawn")
        End Using
    End Sub

    <Fact>
    Public Sub FlatToolButtonShowsItsFaceOnlyWhenHot()
        Dim Button As UserDrawnButton = NewButton(UserDrawnButton.Style.FlatTool)
        Button.DrawFocus = False
        Using Host As Form = Show(Button)
            ' A FlatTool button at rest shows the white parent.
            AssertColor(Color.White, Shown(Button).GetPixel(4, 4))
            Fire(Button, "OnMouseEnter", EventArgs.Empty)
            Assert.Equal(PushButtonState.Hot, Button.ButtonState)
            Dim Hot As Color = Shown(Button).GetPixel(4, 4)
            ' Face has blue 230 and red 120, so a shown face clears the 50-level margin, which
            ' white cannot.
            Assert.True(Hot.B > Hot.R + 50, "face shown when hot: " & Hot.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub HideNormalAndDrawFocusFollowTheStyleRules()
        Dim Glass As UserDrawnButton = NewButton(UserDrawnButton.Style.Glass)
        Dim Plastic As UserDrawnButton = NewButton(UserDrawnButton.Style.Plastic)
        Plastic.Location = New Point(10, 50)
        ' Both buttons hide their normal face. The asserts below show that focus keeps a Glass
        ' face but not a Plastic one.
        Glass.HideNormal = True
        Plastic.HideNormal = True
        Dim FocusEvents As New List(Of String)
        AddHandler Glass.GotFocus, Sub(Sender As Object, e As EventArgs) FocusEvents.Add("Got")
        AddHandler Glass.LostFocus, Sub(Sender As Object, e As EventArgs) FocusEvents.Add("Lost")
        Using Host As Form = Show(Glass, Plastic)
            Glass.Focus()
            Pump()
            Assert.True(ParentPixels(Shown(Glass)) < 100, "focused glass keeps its face")
            Plastic.Focus()
            Pump()
            ' Focusing Plastic takes focus from Glass, so Glass records Got and then Lost.
            Assert.Equal({"Got", "Lost"}, FocusEvents.ToArray)
            Assert.True(ParentPixels(Shown(Glass)) > 1000, "unfocused glass hides its face")
            Dim Focused As Bitmap = Shown(Plastic)
            Assert.True(ParentPixels(Focused) > 1000, "focus does not bring the plastic face back")
            Plastic.DrawFocus = False
            ' Focused was captured while Plastic had focus and its focus cue was on, so turning
            ' DrawFocus off must change the pixel at (2, 10).
            Assert.NotEqual(Focused.GetPixel(2, 10), Shown(Plastic).GetPixel(2, 10))
            Fire(Plastic, "OnMouseEnter", EventArgs.Empty)
            ' Hot brings the Plastic face back despite HideNormal.
            Assert.True(ParentPixels(Shown(Plastic)) < 100, "hot plastic shows its face")
        End Using
    End Sub

    <Fact>
    Public Sub LookPropertiesRedrawTheFaces()
        Dim Button As UserDrawnButton = NewButton(UserDrawnButton.Style.Flat)
        Button.Text = ""
        Using Host As Form = Show(Button)
            Dim Before As Bitmap = Shown(Button)
            ' With empty text, nothing near black is drawn in the inner area.
            Assert.Equal(0, CountNear(Before, New Rectangle(2, 2, 76, 26), Color.Black, 60))
            Button.Text = "Text"
            Assert.True(CountNear(Shown(Button), New Rectangle(2, 2, 76, 26), Color.Black, 60) > 5, "text")
            Button.ForeColor = Color.Red
            Assert.True(CountNear(Shown(Button), New Rectangle(2, 2, 76, 26), Color.Red, 60) > 5, "fore colour")
            Button.Font = New Font(Button.Font.FontFamily, 14)
            ' A 14-point font must give more than 30 red pixels, against the 5 asked of the
            ' default font.
            Assert.True(CountNear(Shown(Button), New Rectangle(2, 2, 76, 26), Color.Red, 60) > 30, "font")
            Button.BackColor = Color.Yellow
            AssertColor(Color.Yellow, Shown(Button).GetPixel(4, 4))
            Button.BackgroundImage = Filled(16, 16, Color.Lime)
            ' The 16 × 16 lime image has 256 pixels. Asking for at least 200 near-lime pixels
            ' allows for blended or covered edges.
            Assert.True(CountNear(Shown(Button), New Rectangle(2, 2, 76, 26), Color.Lime, 10) >= 200, "icon")
            Button.ButtonStyle = UserDrawnButton.Style.Glass
            ' Pixel (1, 1) lies in the curve of a rounded corner, so switching to a square shape
            ' must change it.
            Dim Rounded As Color = Shown(Button).GetPixel(1, 1)
            Button.GlassShape = GlassShape.Rectangle
            Assert.NotEqual(Rounded, Shown(Button).GetPixel(1, 1))
        End Using
    End Sub

End Class
