' Stand-in for the maker's shared library (AccVbLib): the module members for windows, display, clipboard and languages.
' The non-UI members of the module are in AccVbLib.vb.
Partial Public Module AccVbLib

    ''' <summary>
    ''' Raised on every language switch, before the open AccVbForms raise their own evLanguage.
    ''' </summary>
    Public Event evLanguage()

    Private m_sLanguage As String = "de-DE"                 ' culture name, part of the language file names
    Private m_sBasePathLanguageFiles As String = ""          ' language folder, ends with a separator
    Private m_sngFontSize As Single = 8.25!
    Private m_mlApp As cMultiLang = Nothing                  ' language file of the application
    Private m_sAppLangFile As String = Nothing               ' file m_mlApp was loaded from
    ''' <summary>
    ''' All AccVbForms not yet disposed; they get the language switches and font size changes.
    ''' </summary>
    Friend f_loForms As New List(Of AccVbForm)

#Region "language"

    ''' <summary>
    ''' Current language (culture name, e.g. "de-DE"); setting another one re-translates the open windows.
    ''' </summary>
    Public Property AccVb_Language() As String
        Get
            Return m_sLanguage
        End Get
        Set(ByVal value As String)
            If value Is Nothing OrElse value.Length = 0 Then Exit Property
            If String.Equals(value, m_sLanguage, StringComparison.OrdinalIgnoreCase) Then Exit Property
            m_sLanguage = value
            LogMgr.LogMsg("AccVbLib", "Language switched to '" & value & "'", cLogMgr.LT_WELL_NOTED)
            f_LanguageChanged()
        End Set
    End Property

    ''' <summary>
    ''' The language as it is passed on the command line of other programs ("lang=...").
    ''' </summary>
    Public ReadOnly Property AccVb_LanguageSpecifier() As String
        Get
            Return m_sLanguage
        End Get
    End Property

    ''' <summary>
    ''' Folder of the language files, always ending with a path separator ("" = current folder).
    ''' </summary>
    Public Property AccVb_BasePathLanguageFiles() As String
        Get
            Return m_sBasePathLanguageFiles
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = ""
            If value.Length > 0 AndAlso Not value.EndsWith("\") AndAlso Not value.EndsWith("/") Then
                value = value & IO.Path.DirectorySeparatorChar
            End If
            m_sBasePathLanguageFiles = value
        End Set
    End Property

    ''' <summary>
    ''' Language file of the application: &lt;language folder&gt;&lt;AppComponent&gt;.&lt;language&gt;.lang, at least of the
    ''' version given to AccVb_Init; loaded again when the language, the folder or the component has changed.
    ''' </summary>
    Private Function AppLanguage() As cMultiLang
        Dim sFile As String = m_sBasePathLanguageFiles & AccVb_AppComponent & "." & m_sLanguage & ".lang"
        If m_mlApp Is Nothing OrElse Not String.Equals(sFile, m_sAppLangFile) Then
            m_mlApp = New cMultiLang(sFile, m_sMinVerLanguageFile, False)
            m_sAppLangFile = sFile
        End If
        Return m_mlApp
    End Function

    ''' <summary>
    ''' Text of row iRow of the application's language file, else sDefault; %0, %1 ... are replaced by args.
    ''' </summary>
    Public Function MultiLang_Row(ByVal iRow As Integer, ByVal sDefault As String, ByVal ParamArray args() As Object) As String
        Return AppLanguage().GetRow(iRow, sDefault, args)
    End Function

    ''' <summary>
    ''' As MultiLang_Row, and \n, \r in the text become line breaks.
    ''' </summary>
    Public Function MultiLang_Text(ByVal iRow As Integer, ByVal sDefault As String, ByVal ParamArray args() As Object) As String
        Return AppLanguage().GetText(iRow, sDefault, args)
    End Function

    ''' <summary>
    ''' Translates the controls (and their children) by their Tag "pre#n#post[;#m#]" from the application's language file.
    ''' </summary>
    Public Sub MultiLang_Translate(ByVal ctrls As Control.ControlCollection, Optional ByVal tt As ToolTip = Nothing)
        AppLanguage().Translate(ctrls, tt)
    End Sub

    ''' <summary>
    ''' Languages that have a file in the language folder ("&lt;name&gt;.&lt;language&gt;.lang"), plus the current one.
    ''' </summary>
    Friend Function f_GetAvailableLanguages() As List(Of String)
        Dim losLang As New List(Of String)
        losLang.Add(m_sLanguage)
        Try
            Dim sDir As String = m_sBasePathLanguageFiles
            If sDir.Length = 0 Then sDir = "."
            If IO.Directory.Exists(sDir) Then
                For Each sFile As String In IO.Directory.GetFiles(sDir, "*.lang")
                    Dim asParts() As String = IO.Path.GetFileName(sFile).Split("."c)
                    If asParts.Length < 3 Then Continue For
                    Dim sLang As String = asParts(asParts.Length - 2)
                    If String.Equals(sLang, "opt", StringComparison.OrdinalIgnoreCase) Then Continue For
                    If Not losLang.Exists(Function(s) String.Equals(s, sLang, StringComparison.OrdinalIgnoreCase)) Then losLang.Add(sLang)
                Next
            End If
        Catch ex As Exception
            LogMgr.LogMsg("AccVbLib", "Language folder '" & m_sBasePathLanguageFiles & "' not readable: " & ex.Message, cLogMgr.LT_ERROR)
        End Try
        losLang.Sort(StringComparer.OrdinalIgnoreCase)
        Return losLang
    End Function

    ''' <summary>
    ''' Raises the module's evLanguage, then lets every open AccVbForm translate itself and raise its evLanguage.
    ''' </summary>
    Friend Sub f_LanguageChanged()
        RaiseEvent evLanguage()
        For Each oForm As AccVbForm In f_loForms.ToArray()
            oForm.f_LanguageChanged()
        Next
    End Sub

#End Region

#Region "font size"

    ''' <summary>
    ''' Font size of lists and texts in the windows; a change raises evNewFontSize on every AccVbForm.
    ''' </summary>
    Public Property AccVb_FontSize() As Single
        Get
            Return m_sngFontSize
        End Get
        Set(ByVal value As Single)
            If value <= 0 OrElse value = m_sngFontSize Then Exit Property
            m_sngFontSize = value
            For Each oForm As AccVbForm In f_loForms.ToArray()
                oForm.f_NewFontSize()
            Next
        End Set
    End Property

#End Region

#Region "display"

    ''' <summary>
    ''' Shows the form near the mouse pointer, offset by iX, iY; a visible form is brought to the front.
    ''' bKeepOnScreen keeps the whole window within the screen's working area; bModal shows it as a dialog.
    ''' </summary>
    Public Sub AccVb_Display(ByVal oForm As Form, Optional ByVal bKeepOnScreen As Boolean = True, Optional ByVal iX As Integer = 0,
                             Optional ByVal iY As Integer = 0, Optional ByVal bModal As Boolean = False)
        If oForm Is Nothing OrElse oForm.IsDisposed Then
            AccVb_AppError("AccVb_Display", "Form is " & If(oForm Is Nothing, "Nothing", "disposed: " & oForm.Name))
            Exit Sub
        End If
        If oForm.Visible Then
            If oForm.WindowState = FormWindowState.Minimized Then oForm.WindowState = FormWindowState.Normal
            oForm.BringToFront()
            oForm.Activate()
            Exit Sub
        End If
        Dim pt As Point = Cursor.Position
        pt.Offset(iX, iY)
        If bKeepOnScreen Then
            Dim rcArea As Rectangle = Screen.FromPoint(Cursor.Position).WorkingArea
            pt.X = Math.Max(rcArea.Left, Math.Min(pt.X, rcArea.Right - oForm.Width))
            pt.Y = Math.Max(rcArea.Top, Math.Min(pt.Y, rcArea.Bottom - oForm.Height))
        End If
        oForm.StartPosition = FormStartPosition.Manual
        oForm.Location = pt
        If bModal Then
            oForm.ShowDialog()
        Else
            oForm.Show()
            oForm.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Shows sText in a new text window near the mouse (offset iX, iY) and returns it; its rtb holds the text.
    ''' iWidth/iHeight 0 keep the default size, dFontSize 0 the default font.
    ''' </summary>
    Public Function AccVb_TextDisplay(ByVal sText As String, Optional ByVal sTitle As String = "", Optional ByVal iX As Integer = 0,
                                      Optional ByVal iY As Integer = 0, Optional ByVal iWidth As Integer = 0, Optional ByVal iHeight As Integer = 0,
                                      Optional ByVal bReadOnly As Boolean = True, Optional ByVal dFontSize As Decimal = 0D) As frmTextDisplay
        Dim frm As New frmTextDisplay
        frm.Text = sTitle
        If iWidth > 0 Then frm.Width = iWidth
        If iHeight > 0 Then frm.Height = iHeight
        frm.rtb.ReadOnly = bReadOnly
        If dFontSize > 0D Then frm.rtb.Font = New Font(frm.rtb.Font.FontFamily, CSng(dFontSize))
        frm.rtb.Text = sText
        AccVb_Display(frm, True, iX, iY, False)
        Return frm
    End Function

#End Region

#Region "clipboard"

    ''' <summary>
    ''' Puts sText on the clipboard ("" empties it); bKeepAfterExit leaves it there when the program ends.
    ''' </summary>
    Public Function AccVb_SetClipboardText(ByVal sText As String, Optional ByVal bKeepAfterExit As Boolean = True) As Boolean
        Try
            If Len(sText) = 0 Then
                Clipboard.Clear()
            Else
                Clipboard.SetDataObject(sText, bKeepAfterExit)
            End If
            Return True
        Catch ex As Exception
            LogMgr.LogMsg("AccVbLib", "AccVb_SetClipboardText failed: " & ex.Message, cLogMgr.LT_ERROR)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Text on the clipboard, "" when there is none.
    ''' </summary>
    Public Function AccVb_GetClipboardText() As String
        Try
            If Clipboard.ContainsText() Then Return Clipboard.GetText()
        Catch ex As Exception
            LogMgr.LogMsg("AccVbLib", "AccVb_GetClipboardText failed: " & ex.Message, cLogMgr.LT_ERROR)
        End Try
        Return ""
    End Function

#End Region

End Module
