' Stand-in for the maker's shared library (AccVbLib): the timer manager (module instance TimerMgr).
' One Windows Forms timer on the UI thread drives every subscription; each subscriber gets its evTimer
' through ITimer.RaiseTimerEvent with the timer type and the seconds since the manager started.
Public Class frmTimerMgr

    ''' <summary>
    ''' Timers. The parts use several names for one timer; they share its value.
    ''' </summary>
    Public Enum TIMER_TYPE
        TIMER_ALL = 0                                   ' all timers of a subscriber (Unsubscribe)
        TMR_TYPE_ALL = TIMER_ALL
        TIMER_500MS = 1                                 ' every 500 ms
        TIMERS_SECONDS = 2                              ' every second
        TMR_TYPE_1SEC = TIMERS_SECONDS
        TIMER_TYPE_SECONDLY_TASK = TIMERS_SECONDS
        WaitingForProtocolVar = 3                       ' every second, while a TCP connection waits
        TIMER_GERMANCENTRALTIME5SECONDS = 4             ' every 5 seconds
        TIMER3_SECONDS = 5                              ' every 30 seconds
        TIMER_APPRUNSECONDS30 = TIMER3_SECONDS
    End Enum

    ''' <summary>
    ''' In which application states a subscription gets its events.
    ''' </summary>
    Public Enum eTimerEventsDependingOnAppStatus
        None = 0                                        ' until the application is ending
        Connected = None
        ALWAYS = 1                                      ' also while the application is ending
        etimereventsAllWaysExecuteTheseEvents = ALWAYS
    End Enum

    Private Const cnstTickMs As Integer = 100

    Private Class cSubscription
        Public oTarget As ITimer
        Public eType As TIMER_TYPE
        Public eMode As eTimerEventsDependingOnAppStatus
    End Class

    Private ReadOnly m_loSubscriptions As New List(Of cSubscription)
    Private ReadOnly m_dicNextDueMs As New Dictionary(Of TIMER_TYPE, Long)
    Private ReadOnly m_swRunning As Stopwatch = Stopwatch.StartNew()
    Private WithEvents m_tmr As Timer = Nothing
    Private m_thrTimer As Threading.Thread = Nothing     ' thread the timer was started on
    Private m_i64LastTickMs As Long = -1

    Private Shared Function PeriodMs(ByVal eType As TIMER_TYPE) As Long
        Select Case eType
            Case TIMER_TYPE.TIMER_500MS : Return 500
            Case TIMER_TYPE.TIMERS_SECONDS, TIMER_TYPE.WaitingForProtocolVar : Return 1000
            Case TIMER_TYPE.TIMER_GERMANCENTRALTIME5SECONDS : Return 5000
            Case TIMER_TYPE.TIMER3_SECONDS : Return 30000
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' oTarget gets evTimer for eType from now on (once, however often it subscribes). The timer runs on the
    ''' thread of the first subscription, which must pump messages (the UI thread).
    ''' </summary>
    Public Sub Subscribe(ByVal oTarget As ITimer, ByVal eType As TIMER_TYPE, Optional ByVal eMode As eTimerEventsDependingOnAppStatus = eTimerEventsDependingOnAppStatus.None)
        If oTarget Is Nothing OrElse PeriodMs(eType) = 0 Then
            AccVbLib.LogMgr.LogMsg("AccVbLib", "TimerMgr.Subscribe: no target or no timer (" & eType.ToString() & ")", cLogMgr.LT_ERROR)
            Exit Sub
        End If
        SyncLock m_loSubscriptions
            Dim oSub As cSubscription = m_loSubscriptions.Find(Function(o) o.oTarget Is oTarget AndAlso o.eType = eType)
            If oSub Is Nothing Then
                oSub = New cSubscription With {.oTarget = oTarget, .eType = eType}
                m_loSubscriptions.Add(oSub)
            End If
            oSub.eMode = eMode
            If Not m_dicNextDueMs.ContainsKey(eType) Then m_dicNextDueMs(eType) = m_swRunning.ElapsedMilliseconds + PeriodMs(eType)
        End SyncLock
        If m_tmr Is Nothing OrElse m_thrTimer Is Nothing OrElse Not m_thrTimer.IsAlive Then
            If m_tmr IsNot Nothing Then m_tmr.Dispose()
            m_tmr = New Timer With {.Interval = cnstTickMs}
            m_thrTimer = Threading.Thread.CurrentThread
            m_tmr.Start()
        End If
    End Sub

    ''' <summary>
    ''' oTarget gets no more evTimer for eType (TIMER_ALL: for all timers).
    ''' </summary>
    Public Sub Unsubscribe(ByVal oTarget As ITimer, ByVal eType As TIMER_TYPE)
        If oTarget Is Nothing Then Exit Sub
        SyncLock m_loSubscriptions
            m_loSubscriptions.RemoveAll(Function(o) o.oTarget Is oTarget AndAlso (eType = TIMER_TYPE.TIMER_ALL OrElse o.eType = eType))
        End SyncLock
    End Sub

    ''' <summary>
    ''' "" while the timer ticks in time; else a note (to be appended to a log line) that the last tick is more than iMs overdue.
    ''' </summary>
    Public Function CheckTimerStatus(ByVal iMs As Integer) As String
        If m_tmr Is Nothing OrElse m_i64LastTickMs < 0 Then Return ""
        Dim i64Late As Long = m_swRunning.ElapsedMilliseconds - m_i64LastTickMs - cnstTickMs
        If i64Late <= iMs Then Return ""
        Return " (TimerMgr: last tick " & (i64Late + cnstTickMs) & " ms ago, " & m_loSubscriptions.Count & " subscriptions)"
    End Function

    Private Sub m_tmr_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_tmr.Tick
        Dim i64Now As Long = m_swRunning.ElapsedMilliseconds
        m_i64LastTickMs = i64Now
        Dim loDue As New List(Of TIMER_TYPE)
        Dim loSubs As List(Of cSubscription)
        SyncLock m_loSubscriptions
            For Each eType As TIMER_TYPE In New List(Of TIMER_TYPE)(m_dicNextDueMs.Keys)
                If i64Now >= m_dicNextDueMs(eType) Then
                    loDue.Add(eType)
                    ' a late tick is not made up for
                    m_dicNextDueMs(eType) = Math.Max(m_dicNextDueMs(eType) + PeriodMs(eType), i64Now + PeriodMs(eType) \ 2)
                End If
            Next
            If loDue.Count = 0 Then Exit Sub
            loSubs = New List(Of cSubscription)(m_loSubscriptions)
        End SyncLock
        Dim bEnding As Boolean = AccVbLib.AccVb_AppStatus >= AccVbLib.APPSTATUS.APP_STATUS_ENDING
        Dim dblSeconds As Double = i64Now / 1000.0
        For Each eType As TIMER_TYPE In loDue
            For Each oSub As cSubscription In loSubs
                If oSub.eType <> eType Then Continue For
                If bEnding AndAlso oSub.eMode <> eTimerEventsDependingOnAppStatus.ALWAYS Then Continue For
                ' a subscriber may have left during this tick
                SyncLock m_loSubscriptions
                    If Not m_loSubscriptions.Contains(oSub) Then Continue For
                End SyncLock
                If TypeOf oSub.oTarget Is Control AndAlso DirectCast(oSub.oTarget, Control).IsDisposed Then
                    Unsubscribe(oSub.oTarget, TIMER_TYPE.TIMER_ALL)
                    Continue For
                End If
                Try
                    oSub.oTarget.RaiseTimerEvent(eType, dblSeconds)
                Catch ex As Exception
                    AccVbLib.LogMgr.LogMsg("AccVbLib", "TimerMgr: evTimer(" & eType.ToString() & ") of " & oSub.oTarget.GetType().Name & " failed: " & ex.ToString, cLogMgr.LT_ERROR)
                End Try
            Next
        Next
    End Sub

End Class
