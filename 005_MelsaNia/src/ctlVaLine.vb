' A per-host status line that connects a cRcpClntShell client to one host and shows how it is
' doing. Init must run first, because Timer1 does nothing until the line number and task list are
' set. Each Timer1 tick checks whether the host offers the needed service; if so, and the client
' is idle, it connects with the task list. The client's status and comment events update the
' line's controls. Its accepted, failed and success events are raised again to the owner, tagged
' with the host name. Timer2 disconnects a client that reports an error.
Option Strict Off
Option Explicit On

Imports AccVbLib.AccVbLib
Imports TelveRen.TelveRen
Imports AccFileMgr.AccAppFileMgr
Imports AccFileMgr.AccFileLang.AccLineToArray

Friend Class ctlVaLine

    Private WithEvents m_oRcpCmd As cRcpClntShell

    Public Event evTaskAccepted(ByVal Sender As Object, ByVal e As TaskAcceptedEventArgs)
    Public Event evTaskFailed(ByVal Sender As Object, ByVal e As TaskFailedEventArgs)
    Public Event evTaskSuccess(ByVal Sender As Object, ByVal e As TaskSuccessEventArgs)

    Private m_iVaLineNumber As Integer = 0
    Private m_oTask As AccVbLib.cStringList

    Public Sub Init(ByVal lIdx As Integer, ByVal oTask As AccVbLib.cStringList)
        ' Turns the 0-based index into a 1-based host number, so index 0 addresses host 1. A value
        ' of 0 means the line is not initialised.
        m_iVaLineNumber = lIdx + 1
        m_oTask = oTask

        tbName.Text = HostTab.GetHostName(m_iVaLineNumber)
        ' The IP stored in this tooltip is read back in Timer1_Tick to connect, so this tooltip
        ' must hold the host IP.
        ToolTip1.SetToolTip(tbName, HostTab.GetHostIp(m_iVaLineNumber))
        ToolTip1.SetToolTip(pbStatus, HostTab.GetHostServices(m_iVaLineNumber))
        pbStatus.BackColor = SystemColors.Control
        tbComment.Text = ""

        m_oRcpCmd = New cRcpClntShell()
    End Sub

    Public Sub CancelTask()
        If m_oRcpCmd Is Nothing Then Exit Sub
        m_oRcpCmd.CancelTask()
    End Sub

    Public Sub RestartTask()
        ' Clearing the WithEvents field detaches the old client's handlers. The direct tick then
        ' creates a fresh client and connects at once, without waiting for the timer.
        m_oRcpCmd = Nothing
        Timer1_Tick(Timer1, New EventArgs)
    End Sub

    Private Sub m_oRcpCmd_TaskAccepted(ByRef bCancel As Boolean) Handles m_oRcpCmd.evTaskAccepted
        Dim e As New TaskAcceptedEventArgs(tbName.Text, bCancel)
        RaiseEvent evTaskAccepted(Me, e)
        ' Copies the owner's choice back through the ByRef argument, so the client sees whether
        ' the task was cancelled.
        bCancel = e.bCancel
    End Sub

    Private Sub m_oRcpCmd_TaskFailed() Handles m_oRcpCmd.evTaskFailed
        ' Passes the last comment shown as the failure text.
        RaiseEvent evTaskFailed(Me, New TaskFailedEventArgs(tbName.Text, tbComment.Text))
    End Sub

    Private Sub m_oRcpCmd_TaskSuccess() Handles m_oRcpCmd.evTaskSuccess
        RaiseEvent evTaskSuccess(Me, New TaskSuccessEventArgs(tbName.Text))
    End Sub

    Private Sub m_oRcpCmd_NewComment(ByVal sCmt As String) Handles m_oRcpCmd.evNewComment
        ' Carriage returns become spaces, so the comment shows on one line.
        tbComment.Text = Replace(sCmt, vbCr, " ")
    End Sub

    Private Sub m_oRcpCmd_NewStatus(ByVal sStatus As String, ByVal col As System.Drawing.Color) Handles m_oRcpCmd.evNewStatus
        pbStatus.BackColor = col
        tbStatus.Text = sStatus
    End Sub

    Private Sub Timer1_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer1.Tick
        If m_iVaLineNumber = 0 Then Exit Sub
        If m_oTask Is Nothing Then Exit Sub

        ' Only the first tick uses the designer interval; every later poll runs 10 seconds apart.
        Timer1.Interval = 10000

        ' A host qualifies if it offers "VA", or if it offers "AE" and the task contains "ae".
        If HostTab.IsServiceAvailable(m_iVaLineNumber, "VA") Or (HostTab.IsServiceAvailable(m_iVaLineNumber, "AE") And m_oTask.ExistValue("ae")) Then
            If m_oRcpCmd Is Nothing Then m_oRcpCmd = New cRcpClntShell()
            ' Connects only when idle, so a tick never restarts a connection that is still
            ' running.
            If m_oRcpCmd.GetStatusEx() = cRcpClntShell.eRcpStat.RS_idle Then
                Dim sHostIp As String = ToolTip1.GetToolTip(tbName)
                Dim sHostName As String = HostTab.GetNameFromIpAddress(sHostIp)
                Dim sTcpPort As String = HostTab.GetTcpPortByIpa(sHostIp)
                Dim sRcpPwd As String = HostTab.GetRcpPwdByIpa(sHostIp)
                m_oRcpCmd.Connect(sHostIp, sHostName, sTcpPort, sRcpPwd, m_oTask)
            End If
        Else
            If m_oTask.ExistValue("ae") Then
                m_oRcpCmd_NewStatus(MultiLang_Row(20, "Dies ist keine Anzeige-Einheit"), Color.White)
            Else
                m_oRcpCmd_NewStatus(MultiLang_Row(21, "Dies ist kein Video-Arbeitsplatz"), Color.White)
            End If
        End If
    End Sub

    Private Sub Timer2_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer2.Tick
        If m_oRcpCmd Is Nothing Then Exit Sub
        Dim eRcpStat As cRcpClntShell.eRcpStat = m_oRcpCmd.GetStatusEx()
        Select Case eRcpStat
            ' Only the error state is handled here; all other states are left as they are.
            Case cRcpClntShell.eRcpStat.RS_error
                m_oRcpCmd.Disconnect()
            Case Else
        End Select
    End Sub

    <System.Runtime.InteropServices.ProgId("TaskSuccessEventArgs_NET.TaskSuccessEventArgs")> _
    Public NotInheritable Class TaskSuccessEventArgs
        Inherits System.EventArgs
        Public sName As String
        Public Sub New(ByVal sName As String)
            Me.sName = sName
        End Sub
    End Class

    <System.Runtime.InteropServices.ProgId("TaskFailedEventArgs_NET.TaskFailedEventArgs")> _
    Public NotInheritable Class TaskFailedEventArgs
        Inherits System.EventArgs
        Public sName As String
        Public sCmt As String
        Public Sub New(ByVal sName As String, ByVal sCmt As String)
            Me.sName = sName
            Me.sCmt = sCmt
        End Sub
    End Class

    <System.Runtime.InteropServices.ProgId("TaskAcceptedEventArgs_NET.TaskAcceptedEventArgs")> _
    Public NotInheritable Class TaskAcceptedEventArgs
        Inherits System.EventArgs
        Public sName As String
        ''' <summary>
        ''' The owner's handler sets this field to cancel the task.
        ''' </summary>
        Public bCancel As Boolean
        Public Sub New(ByVal sName As String, ByRef bCancel As Boolean)
            Me.sName = sName
            Me.bCancel = bCancel
        End Sub
    End Class
End Class
