' Stand-in for the maker's shared library (AccVbLib): one button per available language; a click switches AccVb_Language.
Public Class ctlLanguageSelector
    Inherits UserControl

    ''' <summary>
    ''' Raised when the mouse button is released over one of the language buttons.
    ''' </summary>
    Public Event evMouseUp()

    Private Const cnstButtonHeight As Integer = 22
    Private m_iButtonCnt As Integer = 10
    Private m_tt As New ToolTip

    Public Sub New()
        MyBase.New()
        AddHandler evLanguage, AddressOf LanguageHandler
    End Sub

    ''' <summary>
    ''' Greatest number of language buttons shown.
    ''' </summary>
    Public Property ButtonCnt() As Integer
        Get
            Return m_iButtonCnt
        End Get
        Set(ByVal value As Integer)
            m_iButtonCnt = Math.Max(1, value)
            If IsHandleCreated Then CreateButtons()
        End Set
    End Property

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        CreateButtons()
    End Sub

    ''' <summary>
    ''' Highlights the new language; the buttons themselves stay (a click on one of them may still be running).
    ''' </summary>
    Private Sub LanguageHandler()
        If IsDisposed Then Exit Sub
        For Each cb As Control In Controls
            Dim bCurrent As Boolean = String.Equals(CStr(cb.Tag), AccVb_Language, StringComparison.OrdinalIgnoreCase)
            cb.BackColor = If(bCurrent, SystemColors.Highlight, SystemColors.Control)
            cb.ForeColor = If(bCurrent, SystemColors.HighlightText, SystemColors.ControlText)
        Next
    End Sub

    ''' <summary>
    ''' One button per language found in the language folder, stacked from the top; the current language is highlighted.
    ''' </summary>
    Private Sub CreateButtons()
        Dim losLang As List(Of String) = f_GetAvailableLanguages()
        SuspendLayout()
        For Each ctl As Control In Controls.Cast(Of Control).ToArray()
            Controls.Remove(ctl)
            ctl.Dispose()
        Next
        For i As Integer = 0 To Math.Min(losLang.Count, m_iButtonCnt) - 1
            Dim cb As New Button
            cb.Tag = losLang(i)
            cb.Text = LanguageShortName(losLang(i))
            cb.SetBounds(0, i * cnstButtonHeight, Width, cnstButtonHeight)
            cb.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            cb.TabStop = False
            m_tt.SetToolTip(cb, LanguageDisplayName(losLang(i)))
            AddHandler cb.Click, AddressOf Button_Click
            AddHandler cb.MouseUp, AddressOf Button_MouseUp
            Controls.Add(cb)
        Next
        ResumeLayout()
        LanguageHandler()
    End Sub

    Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        AccVb_Language = CStr(DirectCast(sender, Button).Tag)
    End Sub

    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        RaiseEvent evMouseUp()
    End Sub

    ''' <summary>
    ''' "de-DE" → "DE"
    ''' </summary>
    Private Shared Function LanguageShortName(ByVal sLang As String) As String
        Dim iPos As Integer = sLang.IndexOf("-"c)
        Return If(iPos > 0, sLang.Substring(0, iPos), sLang).ToUpperInvariant()
    End Function

    Private Shared Function LanguageDisplayName(ByVal sLang As String) As String
        Try
            Return Globalization.CultureInfo.GetCultureInfo(sLang).NativeName
        Catch ex As Exception
            Return sLang
        End Try
    End Function

    Protected Overrides Sub Dispose(ByVal bDisposing As Boolean)
        RemoveHandler evLanguage, AddressOf LanguageHandler
        If bDisposing Then m_tt.Dispose()
        MyBase.Dispose(bDisposing)
    End Sub

End Class
