' Stand-in for cMultipointFileX of the maker's file library AccFileMgr: the multipoint folders,
' i.e. the files that several programs on this PC share (e.g. the configuration shared with the
' video workstation program).

Public Enum MPF
    MPF_LOCAL_CFG
End Enum

Public NotInheritable Class cMultipointFileX
    Private Shared s_sRoot As String = ""
    Private Shared s_iTimeoutSec As UInteger = 20UI

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Sets the root of the multipoint folders ("" = the program's folder) and how long an access
    ''' waits for a file that another program holds; bCreate creates the root. Returns the root.
    ''' </summary>
    Public Shared Function MPF_Init(ByVal sPath As String, ByVal bCreate As Boolean, ByVal iTimeoutSec As UInteger) As String
        s_sRoot = If(Len(sPath), DynDir.WithSeparator(DynDir.Normalize(sPath)), DynDir.ProgramFolder())
        s_iTimeoutSec = iTimeoutSec
        If bCreate Then IO.Directory.CreateDirectory(s_sRoot)
        Return s_sRoot
    End Function

    Public Shared Sub MPF_Shutdown()
        s_sRoot = ""
    End Sub

    Friend Shared Function RootFolder() As String
        If Len(s_sRoot) = 0 Then Return DynDir.ProgramFolder()
        Return s_sRoot
    End Function

    Friend Shared Function KindFolder(ByVal eKind As MPF) As String
        Select Case eKind
            Case MPF.MPF_LOCAL_CFG
                Return "LocalCfg"
        End Select
        Return ""
    End Function

    Friend Shared ReadOnly Property TimeoutSec As UInteger
        Get
            Return s_iTimeoutSec
        End Get
    End Property
End Class
