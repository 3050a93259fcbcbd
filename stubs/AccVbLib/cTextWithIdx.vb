' Stand-in for the maker's shared library (AccVbLib): a text with an index, shown in lists by its text.
Public Class cTextWithIdx
    Public sText As String = ""
    Public sIdx As String = ""

    Public Overrides Function ToString() As String
        Return sText
    End Function
End Class
