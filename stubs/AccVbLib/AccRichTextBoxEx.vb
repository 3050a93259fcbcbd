' Stand-in for the maker's shared library (AccVbLib): a RichTextBox for logs, with a length limit and its scroll position.
Public Class AccRichTextBoxEx
    Inherits RichTextBox

    ''' <summary>
    ''' Scroll position: the document point shown at the top left corner.
    ''' </summary>
    Public Property ScrollPos() As Point
        Get
            If Not IsHandleCreated OrElse TextLength = 0 Then Return Point.Empty
            Dim pt As Point = GetPositionFromCharIndex(0)
            Return New Point(-pt.X, -pt.Y)
        End Get
        Set(ByVal value As Point)
            If Not IsHandleCreated OrElse TextLength = 0 Then Exit Property
            Dim ptNow As Point = ScrollPos
            SelectionStart = GetCharIndexFromPosition(New Point(value.X - ptNow.X, value.Y - ptNow.Y))
            SelectionLength = 0
            ScrollToCaret()
        End Set
    End Property

    ''' <summary>
    ''' Appends sLine (after sSeparator when there is text already), drops the oldest lines beyond iMaxLen
    ''' characters (0 = no limit) and scrolls to the end.
    ''' </summary>
    Public Sub AppendLineLimitScroll(ByVal sLine As String, Optional ByVal sSeparator As String = vbCrLf, Optional ByVal iMaxLen As Integer = 0)
        If TextLength > 0 Then AppendText(sSeparator)
        AppendText(sLine)
        If iMaxLen > 0 AndAlso TextLength > iMaxLen Then
            Dim s As String = Text
            Dim iCut As Integer = s.Length - iMaxLen
            ' cut behind the end of a line, so that no line is left half
            If Len(sSeparator) Then
                Dim iPos As Integer = s.IndexOf(sSeparator.Chars(sSeparator.Length - 1), iCut)
                If iPos >= 0 Then iCut = iPos + 1
            End If
            Text = s.Substring(iCut)
        End If
        SelectionStart = TextLength
        SelectionLength = 0
        ScrollToCaret()
    End Sub

End Class
