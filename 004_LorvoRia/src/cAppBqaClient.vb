Imports AccVbLib
Imports AccVbLib.AccVbLib

''' <summary>
''' The application object of a BQA client program: it numbers the instances of its form
''' (cMainBqaClnt) and holds the BQA_RCP client and the EITP2 image client that all instances share.
''' </summary>
Public Class cAppBqaClient

    Private ReadOnly m_loForms As New List(Of cMainBqaClnt)
    Private ReadOnly m_oRcpClntBqa As cRcpClntBqa
    Private ReadOnly m_oRcpClntEitp As ImageTransferClient

    ''' <summary>
    ''' sDevType is the device type the BQA sees (connect line, login name).
    ''' </summary>
    Public Sub New(ByVal sDevType As String)
        m_oRcpClntBqa = New cRcpClntBqa(sDevType)
        m_oRcpClntEitp = New ImageTransferClient
    End Sub

    Public ReadOnly Property RcpClntBqa As cRcpClntBqa
        Get
            Return m_oRcpClntBqa
        End Get
    End Property

    Public ReadOnly Property RcpClntEitp As ImageTransferClient
        Get
            Return m_oRcpClntEitp
        End Get
    End Property

    ''' <summary>
    ''' Object (so=) and image source (bq=) of every image sent.
    ''' </summary>
    Public Property SoName As String = ""
    Public Property BqName As String = ""

    ''' <summary>
    ''' Registers a form instance and returns its 1-based number; instance 1 handles the termination.
    ''' </summary>
    Public Function Prolog(ByVal frm As cMainBqaClnt) As Integer
        m_loForms.Add(frm)
        Return m_loForms.Count
    End Function

    ''' <summary>
    ''' Runs once on termination, before the forms get their evTerminate: closes the image
    ''' connection; the BQA_RCP session has ended or ends with the program.
    ''' </summary>
    Public Sub Epilog(ByVal sCause As String)
        LogMgr.LogMsg(Me, Me.GetType.ToString & ".Epilog: " & sCause, 5)
        If m_oRcpClntEitp IsNot Nothing Then m_oRcpClntEitp.Disconnect()
        m_loForms.Clear()
    End Sub

End Class
