''' <summary>
''' Runs UserDrawnContainer's background worker on a shown host form and waits with Pump's Done
''' callback, which stops once a result arrives or after five seconds. The first test expects a
''' second Worker_Start while busy to be ignored. It sees only one busy cycle and one Finished,
''' carrying the first call's Args {2, 3} and Result 5, computed on another thread. It also checks
''' that the cached buffer follows BackColor. The second test runs three modes: a thrown exception
''' returns in ex without Cancelled, while a worker polling Cancel and one sleeping forever under
''' Worker_Cancel(True) both report Cancelled.
''' </summary>
Public Class ContainerTests

    <Fact>
    Public Sub WorkerRunsOnAnotherThreadAndReportsItsResult()
        Dim Events As New List(Of String)
        Dim Finished As UserDrawnContainer.WorkUnitResult = Nothing
        Dim WorkThread As Integer
        Dim Box As New UserDrawnContainer With {.BackColor = Color.Lavender}
        Box.Controls.Add(New Button With {.Text = "child"})
        AddHandler Box.WorkerBusyChanged, Sub(Busy As Boolean) Events.Add("Busy " & Busy.ToString)
        AddHandler Box.WorkerDoWork, Sub(Work As UserDrawnContainer.WorkUnit)
                                         WorkThread = Threading.Thread.CurrentThread.ManagedThreadId
                                         Threading.Thread.Sleep(100)
                                         Work.Result = CInt(Work.Args(0)) + CInt(Work.Args(1))
                                     End Sub
        AddHandler Box.WorkerFinished, Sub(Work As UserDrawnContainer.WorkUnitResult)
                                           Events.Add("Finished")
                                           Finished = Work
                                       End Sub
        Using Host As Form = Show(Box)
            AssertColor(Color.Lavender, Buffer(Box).GetPixel(150, 100))
            Assert.True(Box.CanSelect)
            Box.BackColor = Color.Pink
            Pump()
            AssertColor(Color.Pink, Buffer(Box).GetPixel(150, 100))
            Assert.False(Box.Busy)
            Box.Worker_Start(2, 3)
            Assert.True(Box.Busy)
            Box.Worker_Start(10, 20)
            Pump(Function() Finished IsNot Nothing)
            Assert.Equal(New String() {"Busy True", "Busy False", "Finished"}, Events.ToArray)
            Assert.NotEqual(Threading.Thread.CurrentThread.ManagedThreadId, WorkThread)
            Assert.Equal(5, Finished.Result)
            Assert.Equal(New Object() {2, 3}, Finished.Args)
            Assert.Null(Finished.ex)
            Assert.False(Finished.Cancelled)
            Assert.False(Box.Busy)
        End Using
    End Sub

    <Fact>
    Public Sub WorkerReportsThrownExceptionsAndCancels()
        Dim Finished As UserDrawnContainer.WorkUnitResult = Nothing
        Dim Mode As String = ""
        Dim Box As New UserDrawnContainer
        AddHandler Box.WorkerDoWork, Sub(Work As UserDrawnContainer.WorkUnit)
                                         Select Case Mode
                                             Case "throw" : Throw New ArithmeticException("bad sum")
                                             Case "cancel"
                                                 Do Until Work.Cancel
                                                     Threading.Thread.Sleep(5)
                                                 Loop
                                             Case "kill" : Threading.Thread.Sleep(Threading.Timeout.Infinite)
                                         End Select
                                     End Sub
        AddHandler Box.WorkerFinished, Sub(Work As UserDrawnContainer.WorkUnitResult) Finished = Work
        Using Host As Form = Show(Box)
            For Each Mode In {"throw", "cancel", "kill"}
                Finished = Nothing
                Box.Worker_Start()
                Pump(Milliseconds:=50)
                If Mode = "cancel" Then Box.Worker_Cancel()
                If Mode = "kill" Then Box.Worker_Cancel(True)
                Pump(Function() Finished IsNot Nothing)
                Assert.True(Finished IsNot Nothing, Mode)
                If Mode = "throw" Then
                    Assert.Equal("bad sum", Finished.ex.Message)
                    Assert.False(Finished.Cancelled)
                Else
                    Assert.Null(Finished.ex)
                    Assert.True(Finished.Cancelled, Mode)
                End If
            Next
        End Using
    End Sub

End Class
