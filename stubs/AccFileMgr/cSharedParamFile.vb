' Stand-in for cSharedParamFile of the maker's file library AccFileMgr: a parameter file that
' several programs on this PC may share, "name=value" lines encoded with cSEC under the given key.
' Its events are raised on the thread that created the object (the UI thread), after the call
' that caused them has returned.
Imports System.Threading
Imports AccVbLib

Public Class cSharedParamFile
    Private m_sPath As String
    Private m_sKey As String
    Private m_dicValues As Dictionary(Of String, String)
    Private m_oSync As SynchronizationContext

    Public Event evParamsLoaded()
    Public Event evParamChanged(ByVal sName As String, ByVal sValue As String)

    ''' <summary>Loads the file; a missing file means no values yet. o1 and o2: the callers pass Nothing.</summary>
    Public Sub New(ByVal sPath As String, ByVal sKey As String, ByVal o1 As Object, ByVal o2 As Object)
        m_sPath = sPath
        m_sKey = sKey
        m_oSync = New WindowsFormsSynchronizationContext()
        m_dicValues = Load()
        ' posted, so that the caller's WithEvents field is assigned before the event comes
        m_oSync.Post(Sub(o) RaiseEvent evParamsLoaded(), Nothing)
    End Sub

    Public Function GetValue(ByVal sName As String, ByVal sDefault As String) As String
        If m_dicValues.ContainsKey(sName) Then Return m_dicValues(sName)
        Return sDefault
    End Function

    ''' <summary>Saves the value into the file (as it is now, other programs' changes kept) and reports it through evParamChanged. b: the callers pass False.</summary>
    Public Sub ChangeParam(ByVal sName As String, ByVal sValue As String, ByVal b As Boolean)
        Using oFile As IO.FileStream = OpenFile()
            m_dicValues = Read(oFile)
            If m_dicValues.ContainsKey(sName) AndAlso m_dicValues(sName) = sValue Then Exit Sub
            m_dicValues(sName) = sValue
            Dim sText As String = ""
            For Each kv As KeyValuePair(Of String, String) In m_dicValues
                sText &= kv.Key & "=" & kv.Value & vbCrLf
            Next
            Dim oSec As New cSEC(m_sKey)
            oSec.Encode(sText)
            Dim ab() As Byte = System.Text.Encoding.GetEncoding(28591).GetBytes(sText)
            oFile.SetLength(0)
            oFile.Write(ab, 0, ab.Length)
        End Using
        m_oSync.Post(Sub(o) RaiseEvent evParamChanged(sName, sValue), Nothing)
    End Sub

    ''' <summary>Re-reads the file and reports each value through evParamChanged.</summary>
    Public Sub Refresh()
        m_dicValues = Load()
        For Each kv As KeyValuePair(Of String, String) In m_dicValues
            Dim sName As String = kv.Key
            Dim sValue As String = kv.Value
            m_oSync.Post(Sub(o) RaiseEvent evParamChanged(sName, sValue), Nothing)
        Next
    End Sub

    Private Function Load() As Dictionary(Of String, String)
        If Not IO.File.Exists(m_sPath) Then Return New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Using oFile As IO.FileStream = OpenFile()
            Return Read(oFile)
        End Using
    End Function

    ' Opens the file for this program alone; while another program holds it, waits up to the
    ' multipoint timeout (cMultipointFileX.MPF_Init).
    Private Function OpenFile() As IO.FileStream
        Dim oWatch As Stopwatch = Stopwatch.StartNew
        Do
            Try
                Return New IO.FileStream(m_sPath, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.None)
            Catch ex As IO.IOException When oWatch.ElapsedMilliseconds < cMultipointFileX.TimeoutSec * 1000L
                Thread.Sleep(50)
            End Try
        Loop
    End Function

    ' An empty file or one that does not decode with the key holds no values.
    Private Function Read(ByVal oFile As IO.FileStream) As Dictionary(Of String, String)
        Dim dic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim ab(CInt(oFile.Length) - 1) As Byte
        oFile.Position = 0
        oFile.Read(ab, 0, ab.Length)
        If ab.Length = 0 Then Return dic
        Dim sText As String = System.Text.Encoding.GetEncoding(28591).GetString(ab)
        Dim oSec As New cSEC(m_sKey)
        If Not oSec.Decode(sText, False) Then Return dic
        For Each sLine As String In Split(sText, vbCrLf)
            Dim i As Integer = InStr(sLine, "=")
            If i > 1 Then dic(Left(sLine, i - 1)) = Mid(sLine, i + 1)
        Next
        Return dic
    End Function
End Class
