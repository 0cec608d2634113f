''' <summary>
''' One form that uses every control of the library: a button of each style, a container whose
''' background worker adds two numbers, and an animated glass surface.
''' </summary>
Public Class ExampleForm
    Inherits Form

    Private WithEvents WorkArea As New UserDrawnContainer With {.Location = New Point(130, 10), .Size = New Size(220, 80), .BackColor = Color.Lavender}
    Private WithEvents AddButton As New UserDrawnButton With {.Text = "Add 2 + 3", .Location = New Point(10, 10), .Size = New Size(100, 28)}
    Private SumLabel As New Label With {.Text = "Sum: ?", .Location = New Point(10, 48), .AutoSize = True}
    ''' <summary>
    ''' The render handler below takes the tile's size from the clock rather than from any field, so
    ''' each new render shows a new size.
    ''' </summary>
    Private WithEvents Surface As New UserDrawnSurface With {.Location = New Point(130, 100), .Size = New Size(220, 130), .BackColor = Color.White, .Animated = True}

    Public Sub New()
        Text = "Uninstaller controls"
        ClientSize = New Size(360, 250)
        ' Each style button is 28 px tall, so stepping Top by 34 leaves a 6 px gap: the first
        ' button sits at 10 and the second at 44.
        Dim Top As Integer = 10
        ' GetValues yields the enum's values in order, giving one button per style with the
        ' style's name as its text.
        For Each ButtonStyle As UserDrawnButton.Style In [Enum].GetValues(GetType(UserDrawnButton.Style))
            Dim Button As New UserDrawnButton With {.ButtonStyle = ButtonStyle, .Text = ButtonStyle.ToString, .Location = New Point(10, Top), .Size = New Size(100, 28)}
            ' Button is declared inside the loop body, so each lambda captures that iteration's
            ' button and prints its own text.
            AddHandler Button.Click, Sub(Sender As Object) Console.WriteLine("Click " & Button.Text)
            AddHandler Button.RightClick, Sub(Sender As Object) Console.WriteLine("RightClick " & Button.Text)
            ' Only the None style gets DrawOwnFace.
            If ButtonStyle = UserDrawnButton.Style.None Then AddHandler Button.RenderButtonState, AddressOf DrawOwnFace
            ' The System-style button becomes the form's AcceptButton, so pressing Enter on the
            ' form clicks it.
            If ButtonStyle = UserDrawnButton.Style.System Then AcceptButton = Button
            Controls.Add(Button)
            Top += 34
        Next
        WorkArea.Controls.AddRange(New Control() {AddButton, SumLabel})
        Controls.AddRange(New Control() {WorkArea, Surface})
    End Sub

    'The None style leaves the whole face to this handler
    Private Sub DrawOwnFace(ByVal Sender As Object, ByVal Graphics As Graphics, ByVal ButtonState As VisualStyles.PushButtonState, ByVal Focused As Boolean)
        Dim Button As UserDrawnButton = Sender
        Dim Bounds As New Rectangle(0, 0, Button.Width, Button.Height)
        ' The blend factor picks the fill: Pressed gives 1 (DarkOrange), Hot gives 0.5 (halfway
        ' between), and any other state gives 0 (Gold). IIf returns Object, so CSng converts the
        ' chosen number for Color_Lerp.
        Graphics.Clear(Color_Lerp(Color.Gold, Color.DarkOrange, CSng(IIf(ButtonState = VisualStyles.PushButtonState.Pressed, 1, IIf(ButtonState = VisualStyles.PushButtonState.Hot, 0.5, 0)))))
        ' DrawRectangle covers Width+1 by Height+1 pixels, so the minus ones keep the right and
        ' bottom edges inside the button.
        Graphics.DrawRectangle(Pens.DarkOrange, 0, 0, Bounds.Width - 1, Bounds.Height - 1)
        ' The text is drawn with no shadow and no image, over the fill just cleared.
        DrawButtonText(Graphics, Bounds, Button.ForeColor, Button.Font, Button.Text, ButtonState, False, False, Nothing)
        ' The focus cue is drawn last so it sits on top of the text.
        If Focused Then DrawButtonFocus(Graphics, Bounds, Color.Gold)
    End Sub

    Private Sub AddButton_Click(ByVal Sender As Object) Handles AddButton.Click
        ' The two numbers become Work.Args in WorkArea_WorkerDoWork. The click returns at once,
        ' and the sum arrives later through WorkerFinished.
        WorkArea.Worker_Start(2, 3)
    End Sub

    'Runs on the worker's thread
    Private Sub WorkArea_WorkerDoWork(ByVal Work As UserDrawnContainer.WorkUnit) Handles WorkArea.WorkerDoWork
        ' Only Result is set here; the label is updated in WorkerFinished. Args holds Objects, so
        ' CInt converts each one before adding.
        Work.Result = CInt(Work.Args(0)) + CInt(Work.Args(1))
    End Sub

    Private Sub WorkArea_WorkerFinished(ByVal Work As UserDrawnContainer.WorkUnitResult) Handles WorkArea.WorkerFinished
        Console.WriteLine("Sum " & Work.Result.ToString)
        ' For the 2 and 3 started by AddButton, the label reads "Sum: 5".
        SumLabel.Text = "Sum: " & Work.Result.ToString
    End Sub

    'A glass tile that grows and shrinks
    Private Sub Surface_Render(ByVal Sender As Object, ByVal Graphics As Graphics, ByVal ClipBounds As RectangleF, ByRef RenderAgain As Boolean) Handles Surface.Render
        Graphics.Clear(Surface.BackColor)
        ' The clock phase is eased and then mapped onto a side length between 30 and 110 px.
        Dim Side As Single = Scalar_Lerp(30, 110, Scalar_Ease(EasingFunction.QuadEaseInOut, Scalar_GetTimeSaw(2)))
        ' The tile is centred: with Side 110 on the 220 by 130 surface, its corner lands at (55,
        ' 10).
        DrawGlass(Graphics, New RectangleF((Surface.Width - Side) / 2, (Surface.Height - Side) / 2, Side, Side), GlassShape.RectangleRounded, Color.SteelBlue, Color.Transparent, 0.5!, True, False)
    End Sub

    <STAThread>
    Public Shared Sub Main()
        ' Visual styles must be enabled before the first form and its controls are created.
        Application.EnableVisualStyles()
        Application.Run(New ExampleForm)
    End Sub

End Class
