<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Puts controls on a shown Form, as a program does, and reads back what they draw.
''' </summary>
Module Common

    Function Show(ParamArray Controls() As Control) As Form
        Dim Host As New Form With {.Width = 400, .Height = 300, .BackColor = Color.White}
        Host.Controls.AddRange(Controls)
        Host.Show()
        Pump()
        Return Host
    End Function

    ''' <summary>
    ''' Runs the message loop until Done is true or the time runs out.
    ''' </summary>
    Sub Pump(Optional Done As Func(Of Boolean) = Nothing, Optional Milliseconds As Integer = 300)
        Dim Watch As Stopwatch = Stopwatch.StartNew
        Do
            Application.DoEvents()
            If Done IsNot Nothing AndAlso Done() Then Exit Do
            Threading.Thread.Sleep(5)
        Loop While Watch.ElapsedMilliseconds < Milliseconds OrElse (Done IsNot Nothing AndAlso Watch.ElapsedMilliseconds < 5000)
    End Sub

    ''' <summary>
    ''' What the control shows: its own paint drawn into a bitmap.
    ''' </summary>
    Function Shown(Control As Control) As Bitmap
        Dim Bmp As New Bitmap(Control.Width, Control.Height)
        Control.DrawToBitmap(Bmp, New Rectangle(0, 0, Control.Width, Control.Height))
        Return Bmp
    End Function

    ''' <summary>
    ''' The surface's cached buffer, copied out with RenderSelf.
    ''' </summary>
    Function Buffer(Surface As UserDrawnSurface) As Bitmap
        Return Draw(Surface.Width, Surface.Height, AddressOf Surface.RenderSelf)
    End Function

    Function Draw(Width As Integer, Height As Integer, Painter As Action(Of Graphics)) As Bitmap
        Dim Bmp As New Bitmap(Width, Height)
        Using g As Graphics = Graphics.FromImage(Bmp)
            Painter(g)
        End Using
        Return Bmp
    End Function

    Function Filled(Width As Integer, Height As Integer, Colour As Color) As Bitmap
        Return Draw(Width, Height, Sub(g) g.Clear(Colour))
    End Function

    Sub AssertColor(Expected As Color, Actual As Color, Optional Tolerance As Integer = 2)
        Dim Near As Boolean = Math.Abs(CInt(Expected.R) - Actual.R) <= Tolerance AndAlso Math.Abs(CInt(Expected.G) - Actual.G) <= Tolerance AndAlso Math.Abs(CInt(Expected.B) - Actual.B) <= Tolerance
        Assert.True(Near, "expected " & Expected.ToString & ", got " & Actual.ToString)
    End Sub


    ''' <summary>
    ''' Calls a control's protected input method, as Windows Forms does for real input.
    ''' </summary>
    Sub Fire(Control As Control, Method As String, e As EventArgs)
        GetType(Control).GetMethod(Method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Control, New Object() {e})
        Pump(Milliseconds:=50)
    End Sub

    ''' <summary>
    ''' How many pixels of Area are nearer to Target than Tolerance on every channel.
    ''' </summary>
    Function CountNear(Bmp As Bitmap, Area As Rectangle, Target As Color, Optional Tolerance As Integer = 40) As Integer
        Dim Count As Integer
        For x As Integer = Area.Left To Area.Right - 1
            For y As Integer = Area.Top To Area.Bottom - 1
                Dim c As Color = Bmp.GetPixel(x, y)
                If Math.Abs(CInt(c.R) - Target.R) < Tolerance AndAlso Math.Abs(CInt(c.G) - Target.G) < Tolerance AndAlso Math.Abs(CInt(c.B) - Target.B) < Tolerance Then Count += 1
            Next
        Next
        Return Count
    End Function

End Module
