Public Class SurfaceTests

    <Fact>
    Public Sub RenderHandlerFillsTheBufferAndInvalidateBufferRedraws()
        Dim Surface As New UserDrawnSurface With {.Size = New Size(60, 40)}
        Dim Fill As Color = Color.Blue
        AddHandler Surface.Render, Sub(Sender As Object, g As Graphics, Clip As RectangleF, ByRef Again As Boolean) g.Clear(Fill)
        Using Host As Form = Show(Surface)
            Surface.Refresh()
            AssertColor(Color.Blue, Buffer(Surface).GetPixel(30, 20))
            Fill = Color.Lime
            Surface.InvalidateBuffer()
            Pump()
            AssertColor(Color.Lime, Buffer(Surface).GetPixel(30, 20))
            AssertColor(Color.Lime, Shown(Surface).GetPixel(30, 20))
        End Using
    End Sub

    <Fact>
    Public Sub ThrowingRenderHandlerShowsTheErrorFace()
        Dim Surface As New UserDrawnSurface With {.Size = New Size(120, 40)}
        AddHandler Surface.Render, Sub(Sender As Object, g As Graphics, Clip As RectangleF, ByRef Again As Boolean)
                                       Throw New InvalidOperationException("Missing Key: boom")
                                   End Sub
        Using Host As Form = Show(Surface)
            Surface.Refresh()
            Dim Face As Bitmap = Shown(Surface)
            AssertColor(Color.OrangeRed, Face.GetPixel(5, 35))
            AssertColor(Color.OrangeRed, Buffer(Surface).GetPixel(5, 35))
            Dim DarkRed As Integer = 0
            For x As Integer = 0 To 119
                For y As Integer = 0 To 15
                    If Face.GetPixel(x, y).G < 40 Then DarkRed += 1
                Next
            Next
            Assert.True(DarkRed > 0, "the message is drawn")
            Assert.True(Host.Visible)
        End Using
    End Sub

End Class
