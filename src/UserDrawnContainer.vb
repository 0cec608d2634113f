Imports System.ComponentModel
Imports System.Threading

''' <summary>
''' ParentControlDesigner lets child controls be dropped into this control at design time, which
''' makes it a container rather than a plain surface.
''' </summary>
<ComponentModel.Designer("System.Windows.Forms.Design.ParentControlDesigner,System.Design", GetType(System.ComponentModel.Design.IDesigner))> _
Public Class UserDrawnContainer
    Inherits UserDrawnSurface

    ''' <summary>
    ''' Selectable plus TabStop let the container take keyboard focus and sit in the tab order,
    ''' which the base surface does not set.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        SetStyle(ControlStyles.Selectable, value:=True)
        TabStop = True
    End Sub

    'A private method to draw the container
    Private Sub ctlUserDrawnContainer_Render(ByVal Sender As Object, ByVal Graphics As System.Drawing.Graphics, ByVal ClipBounds As System.Drawing.RectangleF, _
                    ByRef RenderAgain As Boolean) Handles Me.Render
        ' The whole buffer is cleared, not only ClipBounds, so every frame starts from BackColor;
        ' a BackColor change therefore needs the full buffer redraw below.
        Graphics.Clear(BackColor)
        If Me.DesignMode() Then
            'Draw some design rectangle
            Using Border As New Pen(Color_Fade(System.Drawing.Color.Black, 0.5))
                Graphics.DrawRectangle(Border, 0, 0, Width - 1, Height - 1)
            End Using
        End If
    End Sub

    'Occurs when the background colour changes
    Private Sub ctlUserDrawnContainer_BackColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.BackColorChanged
        'Invalidate the buffer
        Me.InvalidateBuffer()
    End Sub

    '********************************Simple Background Worker Implementation**********************
    '-----------------Variables
    'Private Worker instance. When new this will initialise the worker.
    Private WithEvents Worker As System.ComponentModel.BackgroundWorker

    'Events and functions for when we need to use the worker from the non UI thread.
    Public Event WorkerBusyChanged(ByVal Busy As Boolean)
    ''' <summary>
    ''' Raised on the background thread, so handlers must not touch controls directly; they put
    ''' their output in Work.Result and may poll Work.Cancel.
    ''' </summary>
    Public Event WorkerDoWork(ByVal Work As WorkUnit)
    Public Event WorkerFinished(ByVal Work As WorkUnitResult)

    'Private fields
    Private thdWorker As System.Threading.Thread
    ''' <summary>
    ''' objWork and thdWorker are set by the worker thread and read by Worker_Cancel on the caller's
    ''' thread; both are reset to Nothing at the end of each run.
    ''' </summary>
    Private objWork As WorkUnit

#Region "Functions and methods"

    'Sub which starts the worker (can be called from any thread)
    Public Sub Worker_Start(ParamArray Args() As Object)
        'Make sure we are on the UI thread
        If Me.InvokeRequired Then
            ' Invoke waits until the UI thread has run the call; Args is wrapped in a one-element
            ' array so it arrives as the single parameter instead of being spread.
            Me.Invoke(New Delegate_Sub_Worker_Start(AddressOf Worker_Start), New Object() {Args})
            Exit Sub
        End If
        'Initialise the worker 
        If Worker Is Nothing Then
            'Set the properties of the worker
            Worker = New System.ComponentModel.BackgroundWorker
            ' The worker is created once and reused for every later run, so this flag is only set
            ' here.
            Worker.WorkerSupportsCancellation = True
        End If
        'If the worker is not busy, start it working.
        If Worker.IsBusy = False Then
            'Alert the main thread to the fact we are starting work
            Worker.RunWorkerAsync(Args)
            ' A call made while work is running does nothing and raises no event; its arguments
            ' are dropped, not queued.
            RaiseEvent WorkerBusyChanged(True)
        End If
    End Sub

    Public ReadOnly Property Busy As Boolean
        Get
            ' Before the first start the getter ends without returning a value, so Busy reads
            ' False.
            If Worker IsNot Nothing Then
                Return Worker.IsBusy
            End If
        End Get
    End Property

    'The Main thread worker
    Private Sub Worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Worker.DoWork
        'Set the properties of the event args
        thdWorker = System.Threading.Thread.CurrentThread()
        objWork = New WorkUnit
        objWork.Args = e.Argument
        'Set the properties of the result
        Dim Result As New WorkUnitResult
        Result.Args = objWork.Args
        ' Anything a handler throws is stored in Result.ex instead of escaping, so the completion
        ' event still fires.
        Try
            'Raise the event
            RaiseEvent WorkerDoWork(objWork)
            Result.Result = objWork.Result
        Catch ex As ThreadAbortException
            ' ResetAbort stops the abort raised by Worker_Cancel(True) from being rethrown at the
            ' end of this block, so the method can still finish and set e.Result. e.Cancel stays
            ' False, since the worker drops e.Result of a cancelled run; Worker_Cancel has already
            ' set CancellationPending, which marks the result Cancelled below.
            Threading.Thread.ResetAbort()
        Catch ex As Exception
            Result.ex = ex
        End Try
        ' Cancelled is True whenever a cancel was requested, even if the handler finished its work
        ' normally.
        Result.Cancelled = Worker.CancellationPending
        e.Result = Result
        objWork = Nothing
        thdWorker = Nothing
    End Sub

    ''' <summary>
    ''' Does nothing unless work is running and no cancel is pending, so calling again with Kill
    ''' True after a plain cancel will not abort the thread.
    ''' </summary>
    Public Sub Worker_Cancel(Optional ByVal Kill As Boolean = False)
        If Worker IsNot Nothing AndAlso Worker.IsBusy AndAlso (Worker.CancellationPending = False) Then
            'Make the cancellation request
            Worker.CancelAsync()
            ' The fields are read once, since the worker thread clears them when it finishes.
            Dim Work As WorkUnit = objWork
            Dim Thread As System.Threading.Thread = thdWorker
            'Quickly set the cancel flag in an attempt to get the work to stop asap
            If Work IsNot Nothing Then Work.Cancel = True
            'If I = kill, try to abort the worker thread
            If Kill AndAlso (Thread IsNot Nothing) AndAlso Thread.IsAlive Then
                Try : Thread.Abort()
                Catch ex As Exception
                    'Cannot abort? :O
                End Try
            End If
        End If
    End Sub

    'Work has completed... the result is automatically marshalled to the UI thread (I)
    Private Sub Worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Worker.RunWorkerCompleted
        ' Busy is reported False before WorkerFinished, and the worker is already idle here, so a
        ' finished handler may call Worker_Start again straight away.
        RaiseEvent WorkerBusyChanged(False)
        RaiseEvent WorkerFinished(e.Result)
    End Sub

#End Region

#Region "Custom delegates and classes"

    ''' <summary>
    ''' Handed to every WorkerDoWork handler: Args holds the values given to Worker_Start, a handler
    ''' writes Result, and Worker_Cancel sets Cancel.
    ''' </summary>
    Public Class WorkUnit
        Public Args() As Object
        Public Result As Object
        Public Cancel As Boolean
    End Class

    ''' <summary>
    ''' Passed to WorkerFinished: Args and Result come from the work unit, ex holds an exception
    ''' thrown by a handler, and Cancelled reports a cancel request.
    ''' </summary>
    Public Class WorkUnitResult
        Public Args() As Object
        Public Result As Object
        Public ex As Exception
        Public Cancelled As Boolean
    End Class

    Private Delegate Sub Delegate_Sub_Worker_Start(ByVal Args() As Object)

#End Region

End Class
