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
        Dim Bmp As New Bitmap(Surface.Width, Surface.Height)
        Using g As Graphics = Graphics.FromImage(Bmp)
            Surface.RenderSelf(g)
        End Using
        Return Bmp
    End Function

    Sub AssertColor(Expected As Color, Actual As Color, Optional Tolerance As Integer = 2)
        Dim Near As Boolean = Math.Abs(CInt(Expected.R) - Actual.R) <= Tolerance AndAlso Math.Abs(CInt(Expected.G) - Actual.G) <= Tolerance AndAlso Math.Abs(CInt(Expected.B) - Actual.B) <= Tolerance
        Assert.True(Near, "expected " & Expected.ToString & ", got " & Actual.ToString)
    End Sub

End Module
