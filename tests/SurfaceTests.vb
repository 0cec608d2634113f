''' <summary>
''' Checks UserDrawnSurface, a control whose Render event draws into a buffer that is then shown.
''' The tests cover buffer fills, deferred and immediate invalidation, outside drawing and resizing,
''' timed animation, the Again flag and the face shown when a handler throws. NewSurface records
''' every clip passed to Render, and most tests then pump messages before checking what was drawn.
''' </summary>
Public Class SurfaceTests

    Private Shared Function NewSurface(Width As Integer, Height As Integer, Clips As List(Of RectangleF), Optional Fill As Func(Of Color) = Nothing) As UserDrawnSurface
        Dim Surface As New UserDrawnSurface With {.Size = New Size(Width, Height)}
        AddHandler Surface.Render, Sub(Sender As Object, g As Graphics, Clip As RectangleF, ByRef Again As Boolean)
                                       ' The handler and the test both lock Clips before touching
                                       ' the list.
                                       SyncLock Clips
                                           Clips.Add(Clip)
                                       End SyncLock
                                       ' Fill is read on every render, so changing the captured
                                       ' variable changes the next frame.
                                       g.Clear(If(Fill Is Nothing, Color.Blue, Fill()))
                                   End Sub
        Return Surface
    End Function

    <Fact>
    Public Sub RenderHandlerFillsTheBufferAndInvalidateBufferRedraws()
        Dim Fill As Color = Color.Blue
        Dim Surface As UserDrawnSurface = NewSurface(60, 40, New List(Of RectangleF), Function() Fill)
        Using Host As Form = Show(Surface)
            Surface.Refresh()
            AssertColor(Color.Blue, Buffer(Surface).GetPixel(30, 20))
            Fill = Color.Lime
            Surface.InvalidateBuffer()
            ' InvalidateBuffer without arguments does not draw by itself; the new colour is
            ' expected only after pending messages are pumped.
            Pump()
            AssertColor(Color.Lime, Buffer(Surface).GetPixel(30, 20))
            AssertColor(Color.Lime, Shown(Surface).GetPixel(30, 20))
        End Using
    End Sub

    <Fact>
    Public Sub PendingRegionsAreUnitedAndImmediateRendersAtOnce()
        Dim Clips As New List(Of RectangleF)
        Dim Surface As UserDrawnSurface = NewSurface(60, 40, Clips)
        Using Host As Form = Show(Surface)
            Clips.Clear()
            Surface.InvalidateBuffer(New Rectangle(0, 0, 10, 10))
            Surface.InvalidateBuffer(New Rectangle(20, 20, 10, 10))
            ' An invalidation given a rectangle is deferred, so nothing has rendered yet.
            Assert.Empty(Clips)
            Pump()
            ' The two pending regions merge into their bounding box: (0,0) to (20+10, 20+10),
            ' which is 30x30.
            Assert.Equal(New RectangleF(0, 0, 30, 30), Clips(0))
            Clips.Clear()
            Surface.InvalidateBuffer(True)
            ' Passing True renders the whole 60x40 surface at once, before this line runs.
            Assert.Equal(New RectangleF(0, 0, 60, 40), Assert.Single(Clips))
        End Using
    End Sub

    <Fact>
    Public Sub OutsideDrawingAndResizeUseTheBuffer()
        Dim Clips As New List(Of RectangleF)
        Dim Surface As UserDrawnSurface = NewSurface(60, 40, Clips)
        Using Host As Form = Show(Surface)
            Surface.Graphics.FillRectangle(Brushes.Red, 0, 0, 10, 10)
            Surface.Refresh()
            AssertColor(Color.Red, Shown(Surface).GetPixel(5, 5))
            ' Drawing through Surface.Graphics is expected to show after a refresh, while pixels
            ' outside that rectangle keep the Render fill.
            AssertColor(Color.Blue, Buffer(Surface).GetPixel(30, 20))

            Dim OldBuffer As Graphics = Surface.Graphics
            Surface.Size = New Size(90, 70)
            ' A Graphics taken before the resize is expected to fail afterwards, so callers must
            ' fetch Surface.Graphics again after any size change.
            Assert.ThrowsAny(Of Exception)(Sub() OldBuffer.Clear(Color.Red))
            Surface.Refresh()
            ' The first render after the resize covers the full new size, 90x70.
            Assert.Equal(New RectangleF(0, 0, 90, 70), Clips(Clips.Count - 1))
            AssertColor(Color.Blue, Buffer(Surface).GetPixel(85, 65))
        End Using
    End Sub

    <Fact>
    Public Sub AnimatedSurfaceKeepsRendering()
        Dim Clips As New List(Of RectangleF)
        Dim Surface As UserDrawnSurface = NewSurface(60, 40, Clips)
        Surface.MinimumFrameTime = 20
        Using Host As Form = Show(Surface)
            Clips.Clear()
            Surface.Animated = True
            Pump(Milliseconds:=600)
            ' With a 20 ms minimum frame time, 600 ms allows at most about 30 frames; the range
            ' leaves room for timer slack.
            Assert.InRange(Clips.Count, 5, 40)

            Surface.SetRepeatedRenderRegion(New Rectangle(5, 5, 10, 10))
            Pump(Milliseconds:=200)
            SyncLock Clips
                ' xUnit's Single with a predicate requires exactly one recorded clip that equals
                ' the repeated region.
                Assert.Single(Clips, Function(c) c = New RectangleF(5, 5, 10, 10))
            End SyncLock

            Surface.Animated = False
            ' The first wait lets any frame already pending finish; after that, the count must not
            ' grow.
            Pump(Milliseconds:=100)
            Dim Stopped As Integer = Clips.Count
            Pump(Milliseconds:=300)
            Assert.Equal(Stopped, Clips.Count)
        End Using
    End Sub

    <Fact>
    Public Sub RenderAgainGivesOneMoreFrame()
        Dim Frames As Integer
        Dim Surface As New UserDrawnSurface With {.Size = New Size(60, 40), .MinimumFrameTime = 10}
        AddHandler Surface.Render, Sub(Sender As Object, g As Graphics, Clip As RectangleF, ByRef Again As Boolean)
                                       Frames += 1
                                       ' Again is True only on the first frame, so exactly one
                                       ' extra frame follows and the count stays at 2.
                                       Again = (Frames = 1)
                                   End Sub
        Using Host As Form = Show(Surface)
            Pump(Milliseconds:=400)
            Assert.Equal(2, Frames)
        End Using
    End Sub

    <Fact>
    Public Sub ThrowingRenderHandlerShowsTheErrorFace()
        Dim Faces As New List(Of Bitmap)
        ' The test expects a message starting with "Missing Key: " to draw the same face as the
        ' bare message, while a different prefix must change the face.
        For Each Message As String In {"Missing Key: boom", "boom", "Other: boom"}
            Dim Surface As New UserDrawnSurface With {.Size = New Size(120, 40)}
            AddHandler Surface.Render, Sub(Sender As Object, g As Graphics, Clip As RectangleF, ByRef Again As Boolean)
                                           Throw New InvalidOperationException(Message)
                                       End Sub
            Using Host As Form = Show(Surface)
                Surface.Refresh()
                Faces.Add(Shown(Surface))
                ' A throwing handler must not close or hide the host form.
                Assert.True(Host.Visible)
            End Using
        Next
        AssertColor(Color.OrangeRed, Faces(0).GetPixel(5, 35))
        ' The message is expected in DarkRed within the top 15 rows.
        Assert.True(CountNear(Faces(0), New Rectangle(0, 0, 120, 15), Color.DarkRed) > 0, "the message is drawn")
        Assert.Equal(Pixels(Faces(1)), Pixels(Faces(0)))
        Assert.NotEqual(Pixels(Faces(2)), Pixels(Faces(0)))
    End Sub

    ''' <summary>
    ''' Builds one string from the ARGB values, column by column, so a single Equal can compare two
    ''' bitmaps of the same size.
    ''' </summary>
    Private Shared Function Pixels(Bmp As Bitmap) As String
        Dim Text As New Text.StringBuilder
        For x As Integer = 0 To Bmp.Width - 1
            For y As Integer = 0 To Bmp.Height - 1
                Text.Append(Bmp.GetPixel(x, y).ToArgb).Append(","c)
            Next
        Next
        Return Text.ToString
    End Function

End Class
