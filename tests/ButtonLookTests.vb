Public Class ButtonLookTests

    Private Shared ReadOnly Face As Color = Color.FromArgb(120, 170, 230)

    Private Shared Function NewButton(Style As UserDrawnButton.Style) As UserDrawnButton
        Return New UserDrawnButton With {.ButtonStyle = Style, .Text = "Flat", .BackColor = Face, .ForeColor = Color.Black, .AnimateTransitions = False, .Location = New Point(10, 10), .Size = New Size(80, 30)}
    End Function

    <Fact>
    Public Sub FlatButtonShowsItsFaceAndText()
        Dim Button As UserDrawnButton = NewButton(UserDrawnButton.Style.Flat)
        Using Host As Form = Show(Button)
            Dim Bmp As Bitmap = Shown(Button)
            AssertColor(Face, Bmp.GetPixel(4, 4))
            Assert.True(Bmp.GetPixel(0, 15).GetBrightness < Face.GetBrightness, "border darker than the face")
            Assert.True(CountNear(Bmp, New Rectangle(20, 5, 40, 20), Color.Black, 60) > 5, "text drawn")
        End Using
    End Sub

    <Fact>
    Public Sub FlatToolButtonShowsItsFaceOnlyWhenHot()
        Dim Button As UserDrawnButton = NewButton(UserDrawnButton.Style.FlatTool)
        Button.DrawFocus = False
        Using Host As Form = Show(Button)
            AssertColor(Color.White, Shown(Button).GetPixel(4, 4))
            Fire(Button, "OnMouseEnter", EventArgs.Empty)
            Assert.Equal(VisualStyles.PushButtonState.Hot, Button.ButtonState)
            Dim Hot As Color = Shown(Button).GetPixel(4, 4)
            Assert.True(Hot.B > Hot.R + 50, "face shown when hot: " & Hot.ToString)
        End Using
    End Sub

End Class
