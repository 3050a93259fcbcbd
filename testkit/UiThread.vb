' Shared by the VB test projects: runs test bodies on one long-lived UI thread, so that the forms, controls and
' sockets that one test creates are pumped in the next ones (Mono's WinForms queues messages per thread),
' and waits for a condition while pumping messages.
Imports System.Threading

Public Module UiThread
    Private m_oThread As Thread
    Private ReadOnly m_oQueue As New System.Collections.Concurrent.BlockingCollection(Of Action)

    ''' <summary>Runs a on the UI thread and returns when it is done; its exception is thrown here.</summary>
    Public Sub Run(ByVal a As Action)
        SyncLock m_oQueue
            If m_oThread Is Nothing Then
                m_oThread = New Thread(AddressOf Loop_) With {.IsBackground = True, .Name = "UI"}
                m_oThread.SetApartmentState(ApartmentState.STA)
                m_oThread.Start()
                ' ended before the test domain unloads: Mono's abort of a thread at the unload can get lost, and
                ' the unload then waits for the thread for good (one held in a dialog is still left to that abort)
                AddHandler AppDomain.CurrentDomain.DomainUnload, AddressOf End_
            End If
        End SyncLock
        Dim ex As Exception = Nothing
        Using oDone As New ManualResetEventSlim
            m_oQueue.Add(Sub()
                             Try
                                 a()
                             Catch e As Exception
                                 ex = e
                             Finally
                                 oDone.Set()
                             End Try
                         End Sub)
            oDone.Wait()
        End Using
        If ex IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex).Throw()
    End Sub

    ''' <summary>Pumps messages until bCondition holds or iMs have passed; returns the condition.</summary>
    Public Function WaitFor(ByVal bCondition As Func(Of Boolean), Optional ByVal iMs As Integer = 5000) As Boolean
        Dim oWatch = Stopwatch.StartNew
        While Not bCondition() AndAlso oWatch.ElapsedMilliseconds < iMs
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Return bCondition()
    End Function

    Private Sub End_(ByVal sender As Object, ByVal e As EventArgs)
        m_oQueue.CompleteAdding()
        m_oThread.Join(10000)
    End Sub

    Private Sub Loop_()
        Do Until m_oQueue.IsCompleted
            Dim a As Action = Nothing
            If m_oQueue.TryTake(a, 20) Then a() Else Application.DoEvents()
        Loop
    End Sub
End Module
