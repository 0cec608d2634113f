''' <summary>
''' Checks that a Flat button fades between its normal and hot faces rather than switching at once,
''' by sampling pixel (4, 4) of its cached buffer while the message loop runs. HotFace is Face moved
''' a fifth of the way to white: 0 becomes 51 and 200 becomes 211. Midway through a fade only red is
''' checked, and AssertBetween needs at least 4 levels from each end, so a fade that has finished or
''' not started fails. EndAnimation and AnimateTransitions off must jump straight to the new face,
''' and ClearCachedRenders must fade from the old cached face to a fresh one.
''' </summary>
Public Class ButtonFadeTests

    Private Shared ReadOnly Face As Color = Color.FromArgb(0, 0, 200)
    Private Shared ReadOnly HotFace As Color = Color.FromArgb(51, 51, 211)

    Private Shared Function NewButton() As UserDrawnButton
        Return New UserDrawnButton With {.ButtonStyle = UserDrawnButton.Style.Flat, .Text = "", .BackColor = Face, .DrawFocus = False, .Size = New Size(80, 30)}
    End Function

    Private Shared Sub AssertBetween(Low As Integer, High As Integer, Actual As Color)
        Assert.InRange(CInt(Actual.R), Low + 4, High - 4)
    End Sub

    <Fact>
    Public Sub StateChangeFadesIntoTheNewFace()
        Dim Button As UserDrawnButton = NewButton()
        Using Host As Form = Show(Button)
            Fire(Button, "OnMouseEnter", EventArgs.Empty)
            Pump(Milliseconds:=400)
            AssertColor(HotFace, Buffer(Button).GetPixel(4, 4))
            Fire(Button, "OnMouseLeave", EventArgs.Empty)
            Pump(Milliseconds:=200)
            AssertBetween(Face.R, HotFace.R, Buffer(Button).GetPixel(4, 4))
            Pump(Milliseconds:=500)
            AssertColor(Face, Buffer(Button).GetPixel(4, 4))
        End Using
    End Sub

    <Fact>
    Public Sub EndAnimationAndAnimateTransitionsOffShowTheNewFaceAtOnce()
        Dim Button As UserDrawnButton = NewButton()
        Using Host As Form = Show(Button)
            Fire(Button, "OnMouseEnter", EventArgs.Empty)
            Pump(Milliseconds:=400)
            Fire(Button, "OnMouseLeave", EventArgs.Empty)
            Button.EndAnimation()
            AssertColor(Face, Buffer(Button).GetPixel(4, 4))

            Button.AnimateTransitions = False
            Fire(Button, "OnMouseEnter", EventArgs.Empty)
            AssertColor(HotFace, Buffer(Button).GetPixel(4, 4))
        End Using
    End Sub

    <Fact>
    Public Sub ClearCachedRendersRedrawsTheFaces()
        Dim Fill As Color = Color.Black
        Dim Button As UserDrawnButton = NewButton()
        Button.ButtonStyle = UserDrawnButton.Style.None
        AddHandler Button.RenderButtonState, Sub(Sender As Object, g As Graphics, State As VisualStyles.PushButtonState, Focused As Boolean) g.Clear(Fill)
        Using Host As Form = Show(Button)
            Fill = Color.White
            Button.InvalidateBuffer()
            Pump()
            AssertColor(Color.Black, Buffer(Button).GetPixel(4, 4))
            Button.ClearCachedRenders(True, True)
            Pump(Milliseconds:=250)
            AssertBetween(0, 255, Buffer(Button).GetPixel(4, 4))
            Pump(Milliseconds:=400)
            AssertColor(Color.White, Buffer(Button).GetPixel(4, 4))
        End Using
    End Sub

End Class
