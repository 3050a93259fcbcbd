' Stand-in for the maker's shared library (AccVbLib): base class of the library's and the parts' classes:
' Dispose once with evDispose, and evTimer from the TimerMgr.
Public Class cAccVbClass
    Implements ITimer, IDisposable

    Private Shared s_iInstances As Integer = 0
    Private ReadOnly m_iInstanceNr As Integer = Threading.Interlocked.Increment(s_iInstances)
    Private m_bDisposed As Boolean = False

    ''' <summary>
    ''' Raised once, by the first Dispose.
    ''' </summary>
    Public Event evDispose()
    ''' <summary>
    ''' Raised by the TimerMgr for the timers this object has subscribed to.
    ''' </summary>
    Public Event evTimer(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double)

    Public Sub RaiseTimerEvent(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double) Implements ITimer.RaiseTimerEvent
        If m_bDisposed Then Exit Sub
        RaiseEvent evTimer(eTimerType, dblTimerValue)
    End Sub

    ''' <summary>
    ''' Name of this object for logs: type and a number counted per process.
    ''' </summary>
    Public ReadOnly Property InstanceName() As String
        Get
            Return Me.GetType().Name & "#" & m_iInstanceNr
        End Get
    End Property

    ''' <summary>
    ''' As cObjectMgr.DisposeObj, for the derived classes.
    ''' </summary>
    Protected Shared Sub DisposeObj(Of T)(ByRef o As T)
        cObjectMgr.DisposeObj(o)
    End Sub

    Public Function IsDisposed() As Boolean
        Return m_bDisposed
    End Function

    ''' <summary>
    ''' Ends the timer subscriptions and raises evDispose; later calls do nothing.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        If m_bDisposed Then Exit Sub
        m_bDisposed = True
        AccVbLib.TimerMgr.Unsubscribe(Me, frmTimerMgr.TIMER_TYPE.TIMER_ALL)
        RaiseEvent evDispose()
    End Sub

End Class
