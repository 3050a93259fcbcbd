' Stand-in for DynDir of the maker's file library AccFileMgr: the program's folders by index.
' Each folder is registered with a key and a default folder; the paths file (e.g. pathes.cfg, one
' "key=folder" a line, optional) may name another folder for a key. Relative folders are relative
' to the program's folder.

Public Enum DIR_CHANGE_MODE
    afDCM_User
    afDCM_OEM
End Enum

Public NotInheritable Class DynDir
    Private Class cDir
        Public sKey As String
        Public sDefault As String
    End Class

    Private Shared s_dicDirs As New Dictionary(Of Integer, cDir)
    Private Shared s_dicCfg As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    ''' <summary>The folder of the program (of the test assembly when run by a test runner), with a trailing separator.</summary>
    Friend Shared Function ProgramFolder() As String
        Return WithSeparator(AppDomain.CurrentDomain.BaseDirectory)
    End Function

    ''' <summary>Reads the paths file (relative to the program's folder); a missing file names no folders.</summary>
    Public Shared Sub SetCfgFileName(ByVal sFileName As String)
        s_dicCfg.Clear()
        Dim sPath As String = IO.Path.Combine(ProgramFolder(), Normalize(sFileName))
        If Not IO.File.Exists(sPath) Then Exit Sub
        For Each sLine As String In IO.File.ReadAllLines(sPath, System.Text.Encoding.GetEncoding(1252))
            Dim i As Integer = InStr(sLine, "=")
            If i < 2 Or Trim(sLine).StartsWith("#") Then Continue For
            s_dicCfg(Trim(Left(sLine, i - 1))) = Trim(Mid(sLine, i + 1))
        Next
    End Sub

    Public Shared Sub SetPath(ByVal iIndex As Integer, ByVal sKey As String, ByVal sDefaultFolder As String, ByVal sDescription As String, ByVal eMode As DIR_CHANGE_MODE)
        s_dicDirs(iIndex) = New cDir With {.sKey = sKey, .sDefault = sDefaultFolder}
    End Sub

    ''' <summary>The folder registered under iIndex, with a trailing separator; created if missing.</summary>
    Public Shared Function GetDirPath(ByVal iIndex As Integer) As String
        Dim sFolder As String = ""
        If s_dicDirs.ContainsKey(iIndex) Then
            Dim oDir As cDir = s_dicDirs(iIndex)
            sFolder = oDir.sDefault
            If s_dicCfg.ContainsKey(oDir.sKey) Then sFolder = s_dicCfg(oDir.sKey)
        End If
        Dim sPath As String = WithSeparator(IO.Path.Combine(ProgramFolder(), Normalize(sFolder)))
        IO.Directory.CreateDirectory(sPath)
        Return sPath
    End Function

    ''' <summary>The path of a file in the multipoint folder of that kind; the folder is created if missing.</summary>
    Public Shared Function GetMulPath(ByVal eKind As MPF, ByVal sFileName As String) As String
        Dim sPath As String = WithSeparator(IO.Path.Combine(cMultipointFileX.RootFolder(), Normalize(cMultipointFileX.KindFolder(eKind))))
        IO.Directory.CreateDirectory(sPath)
        Return sPath & sFileName
    End Function

    ' The folders are written with "\" by the callers.
    Friend Shared Function Normalize(ByVal sPath As String) As String
        Return Replace(sPath, "\", IO.Path.DirectorySeparatorChar)
    End Function

    Friend Shared Function WithSeparator(ByVal sPath As String) As String
        If sPath.EndsWith(IO.Path.DirectorySeparatorChar) Then Return sPath
        Return sPath & IO.Path.DirectorySeparatorChar
    End Function
End Class
