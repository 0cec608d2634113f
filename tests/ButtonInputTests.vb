' Drives a UserDrawnButton with mouse and keyboard calls made through Fire, and checks both its
' ButtonState and the order of the events it raises. xUnit makes a new instance for each test, so
' Events starts empty, and NewButton wires every button event into it. Mouse presses track whether
' the pointer is still inside the button. Space presses the button and Enter clicks it through key
' events. A disabled button raises nothing, and PerformClick passes DialogResult on to the host
' form.
Imports System.Windows.Forms.VisualStyles

Public Class ButtonInputTests

    ''' <summary>
    ''' Filled by the handlers NewButton attaches. The asserts compare it as an array of event names
    ''' in the order they were raised.
    ''' </summary>
    Private ReadOnly Events As New List(Of String)

    Private Function NewButton() As UserDrawnButton
        Dim Button As New UserDrawnButton With {.Text = "Go", .Size = New Size(72, 24)}
        AddHandler Button.ButtonDown, Sub(Sender As Object) Events.Add("Down")
        AddHandler Button.ButtonUp, Sub(Sender As Object) Events.Add("Up")
        AddHandler Button.Click, Sub(Sender As Object) Events.Add("Click")
        AddHandler Button.RightClick, Sub(Sender As Object) Events.Add("RightClick")
        Return Button
    End Function

    ''' <summary>
    ''' Clicks is 1 and the wheel delta is 0. Y is fixed at 5 and X defaults to 5, inside the 72 by
    ''' 24 button.
    ''' </summary>
    Private Shared Function Mouse(Button As MouseButtons, Optional X As Integer = 5) As MouseEventArgs
        Return New MouseEventArgs(Button, 1, X, 5, 0)
    End Function

    <Fact>
    Public Sub LeftClickRaisesDownUpAndClick()
        Dim Button As UserDrawnButton = NewButton()
        Using Host As Form = Show(Button)
            Assert.Equal(PushButtonState.Normal, Button.ButtonState)
            Fire(Button, "OnMouseEnter", EventArgs.Empty)
            Assert.Equal(PushButtonState.Hot, Button.ButtonState)
            Fire(Button, "OnMouseDown", Mouse(MouseButtons.Left))
            Assert.Equal(PushButtonState.Pressed, Button.ButtonState)
            Fire(Button, "OnMouseUp", Mouse(MouseButtons.Left))
            ' On release the state returns to Hot, not Normal, because the pointer is still over
            ' the button.
            Assert.Equal(PushButtonState.Hot, Button.ButtonState)
            Fire(Button, "OnMouseLeave", EventArgs.Empty)
            Assert.Equal(PushButtonState.Normal, Button.ButtonState)
            ' For a mouse press, Click comes after Up.
            Assert.Equal({"Down", "Up", "Click"}, Events.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub ReleaseOffTheButtonAndRightClickGiveNoClick()
        Dim Button As UserDrawnButton = NewButton()
        Using Host As Form = Show(Button)
            Fire(Button, "OnMouseEnter", EventArgs.Empty)
            Fire(Button, "OnMouseDown", Mouse(MouseButtons.Left))
            ' X 72 is the first column past the 72 px width, so the held button drops to Hot. At
            ' 71 the pointer is inside again, and the button is back to Pressed.
            Fire(Button, "OnMouseMove", Mouse(MouseButtons.Left, 72))
            Assert.Equal(PushButtonState.Hot, Button.ButtonState)
            Fire(Button, "OnMouseMove", Mouse(MouseButtons.Left, 71))
            Assert.Equal(PushButtonState.Pressed, Button.ButtonState)
            Fire(Button, "OnMouseMove", Mouse(MouseButtons.Left, -1))
            Fire(Button, "OnMouseUp", Mouse(MouseButtons.Left, -1))
            ' Down and Up follow the Pressed state seen above, and releasing outside the button
            ' gives no Click.
            Assert.Equal({"Down", "Up", "Down", "Up"}, Events.ToArray)

            Events.Clear()
            Fire(Button, "OnMouseEnter", EventArgs.Empty)
            ' The right button also shows Pressed, but releasing it inside raises RightClick
            ' instead of Click.
            Fire(Button, "OnMouseDown", Mouse(MouseButtons.Right))
            Assert.Equal(PushButtonState.Pressed, Button.ButtonState)
            Fire(Button, "OnMouseUp", Mouse(MouseButtons.Right))
            Assert.Equal({"Down", "Up", "RightClick"}, Events.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub SpaceAndEnterClick()
        Dim Button As UserDrawnButton = NewButton()
        Using Host As Form = Show(Button)
            Fire(Button, "OnKeyDown", New KeyEventArgs(Keys.Space))
            Assert.Equal(PushButtonState.Pressed, Button.ButtonState)
            ' A repeated KeyDown while Space is held adds no second Down.
            Fire(Button, "OnKeyDown", New KeyEventArgs(Keys.Space))
            Fire(Button, "OnKeyUp", New KeyEventArgs(Keys.Space))
            Assert.Equal(PushButtonState.Normal, Button.ButtonState)
            ' With Space, Click comes before Up, the reverse of the mouse order above.
            Assert.Equal({"Down", "Click", "Up"}, Events.ToArray)

            Events.Clear()
            ' Enter arrives as a KeyPress of a carriage return and clicks at once, without Down or
            ' Up. Other characters such as "a" do nothing.
            Fire(Button, "OnKeyPress", New KeyPressEventArgs(ControlChars.Cr))
            Fire(Button, "OnKeyPress", New KeyPressEventArgs("a"c))
            Assert.Equal({"Click"}, Events.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub DisabledButtonIgnoresInput()
        Dim Button As UserDrawnButton = NewButton()
        Using Host As Form = Show(Button)
            Fire(Button, "OnMouseEnter", EventArgs.Empty)
            Fire(Button, "OnMouseDown", Mouse(MouseButtons.Left))
            Button.Enabled = False
            Assert.Equal(PushButtonState.Disabled, Button.ButtonState)
            ' Clearing here drops the Down from the press above and anything raised by disabling,
            ' so only input given while disabled is counted.
            Events.Clear()
            Fire(Button, "OnMouseUp", Mouse(MouseButtons.Left))
            Fire(Button, "OnMouseDown", Mouse(MouseButtons.Right))
            Fire(Button, "OnMouseUp", Mouse(MouseButtons.Right))
            Fire(Button, "OnKeyDown", New KeyEventArgs(Keys.Space))
            Fire(Button, "OnKeyUp", New KeyEventArgs(Keys.Space))
            Fire(Button, "OnKeyPress", New KeyPressEventArgs(ControlChars.Cr))
            Assert.Empty(Events)
            Assert.Equal(PushButtonState.Disabled, Button.ButtonState)
            Button.Enabled = True
            ' There has been no MouseLeave since the enter, so on re-enabling the state comes back
            ' as Hot.
            Assert.Equal(PushButtonState.Hot, Button.ButtonState)
        End Using
    End Sub

    <Fact>
    Public Sub PerformClickPassesTheDialogResultToTheForm()
        Dim Button As UserDrawnButton = NewButton()
        Using Host As Form = Show(Button)
            Button.PerformClick()
            ' With DialogResult None, clicking leaves the form's result alone.
            Assert.Equal(DialogResult.None, Host.DialogResult)
            Button.DialogResult = DialogResult.OK
            ' This handler checks that the form's result is still None while Click runs, so the
            ' button sets it only after its Click handlers.
            AddHandler Button.Click, Sub(Sender As Object) Assert.Equal(DialogResult.None, Host.DialogResult)
            Button.PerformClick()
            Assert.Equal(DialogResult.OK, Host.DialogResult)
            ' Two entries, one per PerformClick, come from NewButton's handler; the handler added
            ' above records nothing.
            Assert.Equal({"Click", "Click"}, Events.ToArray)
        End Using
    End Sub

End Class
