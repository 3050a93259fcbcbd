' Stand-in for the maker's shared library (AccVbLib): the base user controls of the parts' controls.
Public Class AccVbUserControl
    Inherits UserControl
    Implements ITimer

    Public Event evDispose(ByVal bDisposing As Boolean)
    Public Event evTimer(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double)

    Private m_bLoaded As Boolean = False
    Private m_bDisposeRaised As Boolean = False

    ''' <summary>
    ''' Raises Load only once: pooled controls call OnLoad by hand before their window is shown.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        If m_bLoaded Then Exit Sub
        m_bLoaded = True
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub Dispose(ByVal bDisposing As Boolean)
        If Not m_bDisposeRaised Then
            m_bDisposeRaised = True
            RaiseEvent evDispose(bDisposing)
        End If
        MyBase.Dispose(bDisposing)
    End Sub

    Private Sub ITimer_RaiseTimerEvent(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double) Implements ITimer.RaiseTimerEvent
        RaiseEvent evTimer(eTimerType, dblTimerValue)
    End Sub

End Class

' Stand-in for the maker's shared library (AccVbLib): the same base, under the name ctlVaLine uses.
Public Class AccVbUserControlX
    Inherits AccVbUserControl
End Class
