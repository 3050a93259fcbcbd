' Stand-in for the maker's shared library (AccVbLib): joins received text pieces into lines.
Public Class cDefragLines
    Implements IDisposable

    Private m_sRest As String = ""

    ''' <summary>
    ''' Raised once per complete line, without its line end (CRLF, CR or LF).
    ''' </summary>
    Public Event evLineComplete(ByRef sLine As String)

    ''' <summary>
    ''' Adds received text; raises evLineComplete for every line that is now complete and keeps the rest.
    ''' A CR at the end waits for the next piece, so a CRLF split over two pieces gives no empty line.
    ''' </summary>
    Public Sub Analyse(ByVal sData As String)
        m_sRest &= sData
        Do
            Dim iEnd As Integer = m_sRest.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf})
            If iEnd < 0 Then Exit Do
            Dim iNext As Integer = iEnd + 1
            If m_sRest(iEnd) = ControlChars.Cr Then
                If iNext = m_sRest.Length Then Exit Do
                If m_sRest(iNext) = ControlChars.Lf Then iNext += 1
            End If
            Dim sLine As String = m_sRest.Substring(0, iEnd)
            m_sRest = m_sRest.Substring(iNext)
            RaiseEvent evLineComplete(sLine)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_sRest = ""
    End Sub

End Class
