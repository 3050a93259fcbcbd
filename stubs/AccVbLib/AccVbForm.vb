' Stand-in for the maker's shared library (AccVbLib): the base form of the parts' windows.
Public Class AccVbForm
    Inherits Form
    Implements ITimer

    ''' <summary>
    ''' Raised once when the form is first loaded (shown) and on every language switch, after the library's own
    ''' evLanguage handlers; never during construction.
    ''' </summary>
    Public Event evLanguage()
    Public Event evDispose(ByVal bDisposing As Boolean)
    ''' <summary>
    ''' Raised when AccVb_FontSize has changed.
    ''' </summary>
    Public Event evNewFontSize()
    Public Event evTimer(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double)

    Private m_bHoldInstance As Boolean = True
    Private m_bLoaded As Boolean = False
    Private m_bDisposeRaised As Boolean = False

    Public Sub New()
        MyBase.New()
        f_loForms.Add(Me)
    End Sub

    ''' <summary>
    ''' True (default): closing a modeless form only hides it, so it can be displayed again; once the
    ''' application ends, it closes. False: closing disposes it.
    ''' </summary>
    Public Property HoldInstance() As Boolean
        Get
            Return m_bHoldInstance
        End Get
        Set(ByVal value As Boolean)
            m_bHoldInstance = value
        End Set
    End Property

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        If m_bLoaded Then Exit Sub
        m_bLoaded = True
        f_LanguageChanged()
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        If e.Cancel OrElse Not m_bHoldInstance OrElse Me.Modal Then Exit Sub
        If e.CloseReason = CloseReason.UserClosing AndAlso AccVb_AppStatus < APPSTATUS.APP_STATUS_ENDING Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    Protected Overrides Sub Dispose(ByVal bDisposing As Boolean)
        If Not m_bDisposeRaised Then
            m_bDisposeRaised = True
            f_loForms.Remove(Me)
            RaiseEvent evDispose(bDisposing)
        End If
        MyBase.Dispose(bDisposing)
    End Sub

    ''' <summary>
    ''' Language switch (or first load): translates the controls' Tags from the application's language file,
    ''' then raises evLanguage. Forms not loaded yet get it when they are first shown.
    ''' </summary>
    Friend Sub f_LanguageChanged()
        If Not m_bLoaded OrElse Me.IsDisposed Then Exit Sub
        MultiLang_Translate(Me.Controls, Nothing)
        RaiseEvent evLanguage()
    End Sub

    Friend Sub f_NewFontSize()
        If Me.IsDisposed Then Exit Sub
        RaiseEvent evNewFontSize()
    End Sub

    Private Sub ITimer_RaiseTimerEvent(ByVal eTimerType As frmTimerMgr.TIMER_TYPE, ByVal dblTimerValue As Double) Implements ITimer.RaiseTimerEvent
        RaiseEvent evTimer(eTimerType, dblTimerValue)
    End Sub

End Class
