' Stand-in for the maker's shared library (AccVbLib): the texts of one language file; without the file the defaults in the code are used.
' File format (UTF-8, one entry a line): "version=<a.b.c.d>" and "<row>=<text>"; empty lines and lines starting with ";" are skipped.
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

Public Class cMultiLang

    Private m_sFile As String = ""
    Private m_bLangFileFound As Boolean = False
    Private m_dicRows As New Dictionary(Of Integer, String)

    ''' <summary>
    ''' Texts and tooltips the controls had before their first translation; they are the defaults of every later one.
    ''' </summary>
    Private Class cOrigTexts
        Public sText As String
        Public sToolTip As String
    End Class
    Private Shared s_cwtOrig As New ConditionalWeakTable(Of Control, cOrigTexts)
    Private Shared s_reTextTag As New Regex("^(.*?)#(\d+)#(.*)$", RegexOptions.Singleline)
    Private Shared s_reToolTipTag As New Regex(";#(\d+)#\s*$")

    ''' <summary>
    ''' Loads sFile unless it is Nothing/"" or missing, or older than sMinVersion (then the defaults are used).
    ''' bSilent: no log entry when there is no file.
    ''' </summary>
    Public Sub New(ByVal sFile As String, ByVal sMinVersion As String, ByVal bSilent As Boolean)
        If Len(sFile) = 0 Then Exit Sub
        m_sFile = sFile
        If Not IO.File.Exists(sFile) Then
            If Not bSilent Then LogMgr.LogMsg("cMultiLang", "Language file '" & sFile & "' not found, default texts are used", cLogMgr.LT_INFO)
            Exit Sub
        End If
        Dim sVersion As String = ""
        Dim dicRows As New Dictionary(Of Integer, String)
        Try
            For Each sLine As String In IO.File.ReadAllLines(sFile, Text.Encoding.UTF8)
                If sLine.Length = 0 OrElse sLine.StartsWith(";") Then Continue For
                Dim iPos As Integer = sLine.IndexOf("="c)
                If iPos <= 0 Then Continue For
                Dim sKey As String = sLine.Substring(0, iPos).Trim()
                Dim iRow As Integer
                If String.Equals(sKey, "version", StringComparison.OrdinalIgnoreCase) Then
                    sVersion = sLine.Substring(iPos + 1).Trim()
                ElseIf Integer.TryParse(sKey, iRow) Then
                    dicRows(iRow) = sLine.Substring(iPos + 1)
                End If
            Next
        Catch ex As Exception
            LogMgr.LogMsg("cMultiLang", "Language file '" & sFile & "' not readable: " & ex.Message, cLogMgr.LT_ERROR)
            Exit Sub
        End Try
        If Len(sMinVersion) AndAlso Not VersionReached(sVersion, sMinVersion) Then
            LogMgr.LogMsg("cMultiLang", "Language file '" & sFile & "' has version '" & sVersion & "', at least '" & sMinVersion & "' is needed; default texts are used", cLogMgr.LT_WARNING)
            Exit Sub
        End If
        m_dicRows = dicRows
        m_bLangFileFound = True
    End Sub

    ''' <summary>
    ''' True when the language file was loaded.
    ''' </summary>
    Public ReadOnly Property LangFileFound() As Boolean
        Get
            Return m_bLangFileFound
        End Get
    End Property

    ''' <summary>
    ''' Row iRow of the file, else sDefault; %0, %1 ... by args, %APPFAMILY%, %APPCOMPONENT%, %EXENAME% replaced.
    ''' </summary>
    Public Function GetRow(ByVal iRow As Integer, ByVal sDefault As String, ByVal ParamArray args() As Object) As String
        Dim s As String = Nothing
        If Not m_dicRows.TryGetValue(iRow, s) Then s = sDefault
        If s Is Nothing Then s = ""
        If args IsNot Nothing Then
            ' from the highest index down, so that %1 does not hit %10
            For i As Integer = args.Length - 1 To 0 Step -1
                s = s.Replace("%" & i, If(args(i) Is Nothing, "", args(i).ToString()))
            Next
        End If
        s = s.Replace("%APPFAMILY%", AccVb_AppFamily)
        s = s.Replace("%APPCOMPONENT%", AccVb_AppComponent)
        s = s.Replace("%EXENAME%", AccVb_ExeName)
        Return s
    End Function

    ''' <summary>
    ''' As GetRow, and the escapes \n, \r become line breaks.
    ''' </summary>
    Public Function GetText(ByVal iRow As Integer, ByVal sDefault As String, ByVal ParamArray args() As Object) As String
        Dim s As String = GetRow(iRow, sDefault, args)
        s = s.Replace("\r\n", vbCrLf).Replace("\n", vbCrLf).Replace("\r", vbCrLf)
        Return s
    End Function

    ''' <summary>
    ''' "#n#" → text of row n (else "#n#"); any other text is returned as it is.
    ''' </summary>
    Public Function Index2Text(ByVal sIdx As String) As String
        Dim m As Match = Regex.Match(If(sIdx, ""), "^#(\d+)#$")
        If Not m.Success Then Return sIdx
        Return GetRow(CInt(m.Groups(1).Value), sIdx)
    End Function

    ''' <summary>
    ''' Text of a row → "#n#" of the first row holding it; an unknown text is returned as it is.
    ''' </summary>
    Public Function Text2Index(ByVal sText As String) As String
        For Each kv As KeyValuePair(Of Integer, String) In m_dicRows
            If kv.Value = sText Then Return "#" & kv.Key & "#"
        Next
        Return sText
    End Function

    ''' <summary>
    ''' Translates the control itself (e.g. a form's caption) and all its children.
    ''' </summary>
    Public Sub Translate(ByVal ctl As Control, Optional ByVal tt As ToolTip = Nothing)
        If ctl Is Nothing Then Exit Sub
        TranslateControl(ctl, tt)
        Translate(ctl.Controls, tt)
    End Sub

    ''' <summary>
    ''' Translates the controls and their children by their Tag: "pre#n#post" sets the text to pre &amp; row n &amp; post,
    ''' a following ";#m#" sets the tooltip to row m. The defaults are the texts the controls had at their first translation.
    ''' </summary>
    Public Sub Translate(ByVal ctrls As Control.ControlCollection, Optional ByVal tt As ToolTip = Nothing)
        If ctrls Is Nothing Then Exit Sub
        For Each ctl As Control In ctrls
            TranslateControl(ctl, tt)
            Translate(ctl.Controls, tt)
        Next
    End Sub

    Private Sub TranslateControl(ByVal ctl As Control, ByVal tt As ToolTip)
        Dim sTag As String = TryCast(ctl.Tag, String)
        If Len(sTag) = 0 OrElse sTag.IndexOf("#"c) < 0 Then Exit Sub

        Dim oOrig As cOrigTexts = Nothing
        If Not s_cwtOrig.TryGetValue(ctl, oOrig) Then
            oOrig = New cOrigTexts
            oOrig.sText = ctl.Text
            oOrig.sToolTip = If(tt Is Nothing, "", tt.GetToolTip(ctl))
            s_cwtOrig.Add(ctl, oOrig)
        End If

        Dim mTip As Match = s_reToolTipTag.Match(sTag)
        If mTip.Success Then
            sTag = sTag.Substring(0, mTip.Index)
            If tt IsNot Nothing Then tt.SetToolTip(ctl, GetText(CInt(mTip.Groups(1).Value), oOrig.sToolTip))
        End If

        Dim mText As Match = s_reTextTag.Match(sTag)
        If mText.Success Then
            Dim sPre As String = mText.Groups(1).Value
            Dim sPost As String = mText.Groups(3).Value
            Dim sDefault As String = If(oOrig.sText, "")
            If sPre.Length > 0 AndAlso sDefault.StartsWith(sPre) Then sDefault = sDefault.Substring(sPre.Length)
            If sPost.Length > 0 AndAlso sDefault.EndsWith(sPost) Then sDefault = sDefault.Substring(0, sDefault.Length - sPost.Length)
            ctl.Text = sPre & GetText(CInt(mText.Groups(2).Value), sDefault) & sPost
        End If
    End Sub

    ''' <summary>
    ''' True when sVersion (a.b.c.d) is at least sMinVersion; a missing or unreadable version is too old.
    ''' </summary>
    Private Shared Function VersionReached(ByVal sVersion As String, ByVal sMinVersion As String) As Boolean
        Dim oVer As Version = Nothing
        Dim oMin As Version = Nothing
        If Not Version.TryParse(sVersion, oVer) Then Return False
        If Not Version.TryParse(sMinVersion, oMin) Then Return True
        Return oVer >= oMin
    End Function

End Class
