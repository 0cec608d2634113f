Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Threading

''' <summary>
''' Drawing goes through a cached buffer: Render handlers paint into grafx, OnPaint copies grafx to
''' the screen, and the buffer is re-rendered only when a region is pending or the first draw has
''' not happened.
''' </summary>
Public Class UserDrawnSurface
    Inherits UserControl

    'Raised when the user drawn surface needs to draw itself. 
    '   Sender: Object
    '   Graphics: Temporary Graphics fx to draw to
    '   ClipBounds; The clipped Graphics region to draw to
    '   RenderAgain; Whether to refresh the control next, default false.
    Public Event Render(ByVal Sender As Object, ByVal Graphics As System.Drawing.Graphics, ByVal ClipBounds As System.Drawing.RectangleF, ByRef RenderAgain As Boolean)

    'Indicates whether this control will redraw repeatedly until set to false. 
    Private boolAnimated As Boolean
    ''' <summary>
    ''' Passed ByRef as RenderAgain; a handler setting it True gets one more frame scheduled after
    ''' the paint, after which OnPaint clears it.
    ''' </summary>
    Private boolAnimated_SingleFrame As Boolean 'Once set the animation is drawn almost continually
    '   For a specified frameRate and duration.
    Private intMinimumFrameTime As Integer = 25 '(1000 \ 25 per second)
    'Bitmap cache 
    Private boolInitialDrawComplete As Boolean
    ''' <summary>
    ''' Region for the next scheduled frame; an empty rectangle means the whole control, and
    ''' ThreadProcess clears it after one use.
    ''' </summary>
    Private rRepeatedInvoke As Rectangle
    Private context As BufferedGraphicsContext
    Private grafx As BufferedGraphics
    'Buffer Invalidation
    Private rBufferInvalidation As System.Drawing.Rectangle
    ''' <summary>
    ''' Guards UserDrawnSurface_Resize against running inside itself; nested Resize events are
    ''' skipped and caught up by the size check at its end.
    ''' </summary>
    Private boolResizing As Boolean
    ''' <summary>
    ''' Tick value of the previous ThreadProcess run; 0 means no frame has been timed yet.
    ''' </summary>
    Private lngLastThreadTime As Long

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        'Change style of the control
        SetStyle(ControlStyles.UserPaint, value:=True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, value:=True)
        ' With UserPaint, AllPaintingInWmPaint and Opaque the background is not erased separately,
        ' so OnPaint alone fills every pixel from the buffer.
        SetStyle(ControlStyles.Opaque, True)
        UpdateStyles()
        'Initialise the graphics buffer
        context = BufferedGraphicsManager.Current()
        context.MaximumBuffer = New Size(Width + 1, Height + 1)
        ' This first buffer matches the size at construction; Resize replaces it once the control
        ' gets its real size.
        Using Target As System.Drawing.Graphics = Me.CreateGraphics
            grafx = context.Allocate(Target, New Rectangle(0, 0, Width, Height))
        End Using
    End Sub


#Region "Resizing and disposal"

    Private Sub UserDrawnSurface_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Try
            If grafx IsNot Nothing Then grafx.Dispose()
            If context IsNot Nothing Then context.Invalidate()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub UserDrawnSurface_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' The local shadows the field and is copied to Me.grafx only after allocation; at zero
        ' width or height it stays Nothing, which turns drawing off.
        Dim grafx As BufferedGraphics = Nothing
        If boolResizing = False Then
            'Resize cannot happen until any previous call has completed
            boolResizing = True
            Try
                ' The old buffer is released first, so its memory is freed and the context can
                ' give its own buffer to the new one.
                If Me.grafx IsNot Nothing Then Me.grafx.Dispose()
                If Width > 0 AndAlso Height > 0 Then
                    If context Is Nothing Then
                        context = BufferedGraphicsManager.Current
                    End If
                    'Create a new maximum buffer
                    context.MaximumBuffer = New Size(Width, Height)
                    'Create a new graphics buffer to be the right size
                    Using Target As System.Drawing.Graphics = Me.CreateGraphics
                        grafx = context.Allocate(Target, New Rectangle(0, 0, Width, Height))
                    End Using
                Else
                    context = Nothing
                End If
                'Replace the old buffer
                Me.grafx = grafx
                'Draw to screen
                boolInitialDrawComplete = False
            Catch ex As Exception
            End Try
            'Resizing can now occur again
            boolResizing = False
            'Check for success, fire again if needed
            If context IsNot Nothing Then
                ' If a Resize arrived while the guard was set, the buffer no longer matches Size;
                ' for example a 200x100 buffer on a control now 220x100 triggers one more pass.
                If context.MaximumBuffer.Equals(Me.Size) = False AndAlso Width > 0 AndAlso Height > 0 Then
                    'Something has happened where the resize has not completed. Try again.
                    UserDrawnSurface_Resize(sender, e)
                End If
            End If
        Else
            Console.WriteLine("Deferring resize")
        End If
    End Sub

#End Region

#Region "Rendering the control"

    'Handles the painting of the control
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        'First we must check we can draw
        If (Width > 0 And Height > 0) Then
            ' The current buffer is read once and used for the designer clear, the render and the
            ' copy to screen.
            Dim graphic As BufferedGraphics = grafx
            If DesignMode AndAlso boolInitialDrawComplete = False AndAlso graphic IsNot Nothing Then
                graphic.Graphics.Clear(Me.BackColor)
                ' Brightness test on the channel sum: a back colour of (30,30,30) sums to 90 and
                ' gets a faint white border, while white sums to 765 and gets a faint black one.
                Dim Total As Long = CType(Me.BackColor.R, Long) + CType(Me.BackColor.G, Long) + CType(Me.BackColor.B, Long)
                If Total < 100 Then
                    Using Border As New Pen(Color.FromArgb(50, 255, 255, 255))
                        graphic.Graphics.DrawRectangle(Border, 0, 0, Me.Width - 1, Me.Height - 1)
                    End Using
                Else
                    Using Border As New Pen(Color.FromArgb(50, 0, 0, 0))
                        graphic.Graphics.DrawRectangle(Border, 0, 0, Me.Width - 1, Me.Height - 1)
                    End Using
                End If
            End If
            'Attempt to draw - handle the exception to prevent a screen of death at runtime
            Try
                If IsNothing(Parent) = False Then
                    'Need to draw the canvas
                    If rBufferInvalidation.IsEmpty = False Or boolInitialDrawComplete = False Then
                        ' The buffer is rebuilt only when a region is pending or after Resize
                        ' cleared boolInitialDrawComplete; otherwise the cached image is copied
                        ' unchanged.
                        DrawBuffer(graphic, boolAnimated_SingleFrame) 'Repeated render request
                        rBufferInvalidation = Nothing
                    End If
                    'If the bitmap cache exists then cache it
                    If graphic IsNot Nothing Then graphic.Render(e.Graphics)
                End If
                'Now we have drawn the control, allow the base-class to add to the graphics
                '   event args (Default user control functionality)
                MyBase.OnPaint(e)
                ' The next frame is scheduled only after a successful first draw and never in the
                ' designer; with Animated True this repeats on every paint, forming the animation
                ' loop.
                If (boolAnimated Or boolAnimated_SingleFrame) And boolInitialDrawComplete And DesignMode = False Then
                    ' Cleared before scheduling so a single-frame request yields exactly one extra
                    ' frame unless a handler asks again.
                    boolAnimated_SingleFrame = False
                    'Call the paint event again to draw more frames if animated and not in design mode
                    e.Graphics.Flush(FlushIntention.Flush) 'Needed to draw? (grr buffering >-<;)
                    'I want to call a repeated paint request on another thread to keep this thread free
                    RepeatedRenderRequest()
                End If
            Catch ex As Exception
                'Exception in the render event. 
                If BugStop_ShowError(ex) Then
                    ' Both branches write into the buffer through the Graphics property, not into
                    ' e.Graphics, so the buffer is copied to the screen after them.
                    DrawError(Me.Graphics, ex.Message)
                Else
                    Me.Graphics.Clear(Me.BackColor)
                End If
                RenderSelf(e.Graphics)
            End Try
        End If
    End Sub

#End Region

#Region "Buffer Invalidation"

    Private Delegate Sub Delegate_InvalidateBuffer(ByVal rc As Rectangle, ByVal Immediatly As Boolean)

    'Invalidates the buffer
    Public Sub InvalidateBuffer(Optional ByVal Immediatly As Boolean = False)
        InvalidateBuffer(New Rectangle(0, 0, Me.Width, Me.Height), Immediatly)
    End Sub
    Public Sub InvalidateBuffer(ByVal rc As Rectangle, Optional ByVal Immediatly As Boolean = False)
        If Me.IsDisposed Then Exit Sub
        If Me.InvokeRequired Then
            If Me.IsHandleCreated Then
                ' From another thread the request is queued without waiting, so the animation
                ' thread never blocks on the UI; without a window handle it is dropped.
                Me.BeginInvoke(New Delegate_InvalidateBuffer(AddressOf InvalidateBuffer), New Object() {rc, Immediatly})
            End If
        Else
            If rBufferInvalidation.IsEmpty Then
                rBufferInvalidation = rc
            Else
                ' Pending regions accumulate until the next paint: (0,0,10,10) then (20,20,10,10)
                ' union to (0,0,30,30).
                rBufferInvalidation = Rectangle.Union(rBufferInvalidation, rc)
            End If
            'Redraw buffer
            If Immediatly Then DrawBuffer(grafx, boolAnimated_SingleFrame)
            ' Invalidate only schedules OnPaint for rc; the pending region is what makes that
            ' paint re-render the buffer.
            Me.Invalidate(rc)
        End If
    End Sub


    Private Sub DrawBuffer(ByVal g As BufferedGraphics, ByRef RenderAgain As Boolean)
        Dim ClipRectangle As Rectangle
        ' The whole control is offered on the first draw or when nothing is pending; the buffer
        ' itself is not clipped, so handlers choose what to redraw from ClipBounds.
        If rBufferInvalidation.IsEmpty Or boolInitialDrawComplete = False Then
            ClipRectangle = New Rectangle(0, 0, Me.Width, Me.Height)
            boolInitialDrawComplete = True
        Else
            ClipRectangle = rBufferInvalidation
        End If
        If g IsNot Nothing Then
            RaiseEvent Render(Me, g.Graphics, ClipRectangle, RenderAgain)
            ' Resetting transform and clip keeps changes made by handlers from leaking into the
            ' next frame or into outside drawing through the Graphics property.
            g.Graphics.ResetTransform()
            g.Graphics.ResetClip()
        End If
    End Sub

#End Region

#Region "Rendering properties"

    <DefaultValue(False)> _
    Public Property Animated() As Boolean
        Get
            Return boolAnimated
        End Get
        Set(ByVal value As Boolean)
            boolAnimated = value
            ' Setting True only repaints; the frame loop starts when that paint reaches the
            ' rescheduling step in OnPaint.
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Shadowing adds a DefaultValue(False) attribute; get and set pass straight to the base
    ''' property.
    ''' </summary>
    <DefaultValue(False)> _
    Public Shadows Property ResizeRedraw As Boolean
        Get
            Return MyBase.ResizeRedraw
        End Get
        Set(ByVal value As Boolean)
            MyBase.ResizeRedraw = value
        End Set
    End Property

    'Minimum amount of time it will take to load a new frame in milliseconds
    <DefaultValue(25)> _
    Public Property MinimumFrameTime() As Integer
        Get
            Return intMinimumFrameTime
        End Get
        Set(ByVal Value As Integer)
            ' Negative values are ignored; 0 means frames are scheduled without sleeping.
            If Value >= 0 Then intMinimumFrameTime = Value
        End Set
    End Property

    'Publicly exposes the buffered graphics so this control can be drawn onto
    '    outside of the rendering event.
    Public ReadOnly Property Graphics() As System.Drawing.Graphics
        Get
            If grafx Is Nothing Then
                ' Nothing while the control has zero width or height, since Resize leaves no
                ' buffer then.
                Return Nothing
            Else
                Return grafx.Graphics
            End If
        End Get
    End Property

#End Region

#Region "Render again on thread"

    Public Sub SetRepeatedRenderRegion(ByVal value As Rectangle)
        rRepeatedInvoke = value
    End Sub

    Private Sub DrawError(ByVal Graphics As System.Drawing.Graphics, ByVal Message As String)
        Try
            'Clear the buffer with a cool red
            Graphics.Clear(Color.OrangeRed)
            'Draw a red rectangle around the edge
            Graphics.DrawRectangle(Pens.OrangeRed, 0, 0, Width - 1, Height - 1)
            'Now draw the string
            With Graphics
                Dim Front As New Drawing.StringFormat
                Front.LineAlignment = StringAlignment.Near
                ' Text sits at the top right corner and is cut with an ellipsis when it does not
                ' fit.
                Front.Alignment = StringAlignment.Far
                Front.Trimming = StringTrimming.EllipsisCharacter
                If Message.StartsWith("Missing Key: ") Then
                    ' Removes the 13-character prefix so only the rest of the message is shown.
                    Message = Message.Substring(13)
                End If
                Using ErrorFont As New Drawing.Font("Microsoft Sans Serif", 6, FontStyle.Regular)
                    .DrawString(Message, ErrorFont, Brushes.DarkRed, New RectangleF(0, 0, Width, Height), Front)
                End Using
                Front.Dispose()
            End With
        Catch
            'Ignore any errors with drawing errors as it's getting a bit silly by this point!
        End Try
    End Sub

#End Region

    Private Sub UserDrawnSurface_BackColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.BackColorChanged
        ' Only a runtime type whose full name equals this string skips the redraw;
        ' UserDrawnContainer also handles BackColorChanged, so for it both handlers invalidate the
        ' buffer.
        If Me.GetType.ToString <> "UserDrawnControls.UserDrawnButton" Then
            'Apparently; Any events which are raised on the initialize call will start the thread before the content is created.
            Me.InvalidateBuffer()
        End If
    End Sub

    'A new thread which calls to invalidate the buffer if animation is enabled
    '  All of the invoke drawing requests should be issued from the same thread to prevent a potential crash. 
    Private Sub RepeatedRenderRequest()
        If Me.IsDisposed Then Exit Sub
        Dim Start As New ThreadStart(AddressOf ThreadProcess)
        ' A new short-lived thread is started for each frame; it sleeps for the frame time and
        ' then posts the next buffer invalidation to the UI thread.
        Dim trd As New Thread(Start)
        trd.Priority = System.Threading.ThreadPriority.Lowest
        trd.Name = Me.Name
        trd.Start()
    End Sub

    'This procedure processes the thread and sleeps
    Private Sub ThreadProcess()
        'Slow down the thread to the pre-set frame rate
        'Get the current time (tickcounts)
        Dim Tm_Now As Long = TickCount()
        'Calculate overhead to be subtracted from the sleeping time: represents time to process the thread call
        Dim Tm_Overhead As Long
        If lngLastThreadTime = 0 Then
            Tm_Overhead = 0
        Else
            ' Lateness of this frame beyond the frame time: with 25 ms, a previous tick of 1000
            ' and now 1040 gives 15, so the sleep is 10; at 1060 the sleep is 0.
            Tm_Overhead = Math.Max(0, Tm_Now - lngLastThreadTime - intMinimumFrameTime)
        End If
        'Save the current tick time
        lngLastThreadTime = Tm_Now
        'Get the amount of time to sleep
        Dim Sleep As Long = Math.Max(0, intMinimumFrameTime - Tm_Overhead)
        ' The first frame, with no earlier tick, sleeps the full frame time.
        If Sleep > 0 Then Threading.Thread.Sleep(Sleep)
        'The thread has slept, fire a repeated render request
        ' The region is taken and cleared before the request is posted, so a region that the next
        ' paint sets for the frame after it is not wiped here.
        Dim rRegion As Rectangle = rRepeatedInvoke
        rRepeatedInvoke = Nothing
        If rRegion = Nothing Then
            'Invalidating buffer will call Me.Invalidate() which will invoke some back and forth
            ' but should result in the OnPaint event being called again.
            InvalidateBuffer(False)
        Else
            ' Neither call redraws here; both go through BeginInvoke to the UI thread, whose paint
            ' then schedules the following frame.
            InvalidateBuffer(rRegion, False)
        End If
        'Culminate to repeatedly call the Thread Process procedure for the UserDrawnControl.OnPaint()
    End Sub

    'Allow other procedures to draw onto this user drawn surface
    Public Sub RenderSelf(ByVal Graphics As System.Drawing.Graphics)
        ' Copies the cached image without raising Render, so it shows the last rendered frame.
        If grafx IsNot Nothing Then grafx.Render(Graphics)
    End Sub

End Class
