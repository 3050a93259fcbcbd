' Stand-in for the maker's shared library (AccVbLib): a list of text items ("key=value" or plain) held as one text.
' Items are separated by the item separator; the value of an item is the text after its first value separator.
' Item indexes are 1-based; an index outside the items reads "" and writes nothing.
Public Class cStringList
    Implements IDisposable

    Private m_losItems As New List(Of String)
    Private m_sItemSeparator As String
    Private m_sValueSeparator As String
    Private m_sKey As String = Nothing                   ' cSEC key of the file read by Load

    Public Sub New(Optional ByVal sList As String = "", Optional ByVal sItemSeparator As String = vbCrLf, Optional ByVal sValueSeparator As String = "=")
        m_sItemSeparator = If(Len(sItemSeparator), sItemSeparator, vbCrLf)
        m_sValueSeparator = If(Len(sValueSeparator), sValueSeparator, "=")
        Me.sList = sList
    End Sub

    ''' <summary>
    ''' The whole list as one text; setting it splits it again into items.
    ''' </summary>
    Public Property sList() As String
        Get
            Return String.Join(m_sItemSeparator, m_losItems)
        End Get
        Set(ByVal value As String)
            m_losItems.Clear()
            If Len(value) Then m_losItems.AddRange(Split(value, m_sItemSeparator))
        End Set
    End Property

    ''' <summary>
    ''' Separator of the items; setting it splits the current text again by the new separator.
    ''' </summary>
    Public Property ItemSeparator() As String
        Get
            Return m_sItemSeparator
        End Get
        Set(ByVal value As String)
            If Len(value) = 0 Then Exit Property
            Dim s As String = sList
            m_sItemSeparator = value
            sList = s
        End Set
    End Property

    ''' <summary>
    ''' Number of item separators: the last item has the index GetSeparatorCount() + 1.
    ''' </summary>
    Public Function GetSeparatorCount() As Integer
        Return Math.Max(0, m_losItems.Count - 1)
    End Function

    Public Function GetItem(ByVal iIdx As Integer) As String
        If iIdx < 1 OrElse iIdx > m_losItems.Count Then Return ""
        Return m_losItems(iIdx - 1)
    End Function

    Public Sub SetItem(ByVal sItem As String, ByVal iIdx As Integer)
        If iIdx < 1 OrElse iIdx > m_losItems.Count Then Exit Sub
        m_losItems(iIdx - 1) = If(sItem, "")
    End Sub

    Public Sub AddItem(ByVal Item As String)
        m_losItems.Add(If(Item, ""))
    End Sub

    Public Sub RemoveItem(ByVal iIdx As Integer)
        If iIdx < 1 OrElse iIdx > m_losItems.Count Then Exit Sub
        m_losItems.RemoveAt(iIdx - 1)
    End Sub

    ''' <summary>
    ''' True when an item equals sItem (case-insensitive).
    ''' </summary>
    Public Function ExistItem(ByVal sItem As String) As Boolean
        Return m_losItems.Exists(Function(s) String.Equals(s, sItem, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' True when an item "sKey=..." exists (key case-insensitive).
    ''' </summary>
    Public Function ExistValue(ByVal sKey As String) As Boolean
        Return FindKey(sKey) >= 0
    End Function

    ''' <summary>
    ''' Value of the first item "sKey=...", the text after its first "="; sDefault when there is none.
    ''' </summary>
    Public Function GetValue(ByVal sKey As String, Optional ByVal sDefault As String = "") As String
        Dim i As Integer = FindKey(sKey)
        If i < 0 Then Return sDefault
        Return m_losItems(i).Substring(m_losItems(i).IndexOf(m_sValueSeparator, StringComparison.Ordinal) + m_sValueSeparator.Length)
    End Function

    ''' <summary>
    ''' Sets the value of the item "sKey=..."; adds the item when there is none.
    ''' </summary>
    Public Sub SetValue(ByVal sKey As String, ByVal sValue As String)
        Dim i As Integer = FindKey(sKey)
        If i < 0 Then
            m_losItems.Add(sKey & m_sValueSeparator & sValue)
        Else
            m_losItems(i) = sKey & m_sValueSeparator & sValue
        End If
    End Sub

    Private Function FindKey(ByVal sKey As String) As Integer
        If sKey Is Nothing Then Return -1
        Dim sPrefix As String = sKey & m_sValueSeparator
        Return m_losItems.FindIndex(Function(s) s.StartsWith(sPrefix, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Key with which Load decodes the file (cSEC).
    ''' </summary>
    Public Sub SetKey(ByVal sKey As String)
        m_sKey = sKey
    End Sub

    ''' <summary>
    ''' Reads the list from a file, decoding it with the key given to SetKey. On a missing file or a failed decoding
    ''' the list is empty and False is returned.
    ''' </summary>
    Public Function Load(ByVal sFilePath As String, Optional ByVal bJustRead As Boolean = True, Optional ByVal bUnicode As Boolean = False,
                         Optional ByVal oEncoding As Text.Encoding = Nothing) As Boolean
        Dim bExists As Boolean = False
        Dim s As String = AccVbLib.AccVb_LoadStringFromFile(sFilePath, bJustRead, bUnicode, bExists, oEncoding, "")
        sList = ""
        If Not bExists Then Return False
        If m_sKey IsNot Nothing Then
            Using oSec As New cSEC(m_sKey)
                If Not oSec.Decode(s, True) Then Return False
            End Using
        End If
        sList = s
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_losItems.Clear()
    End Sub

End Class
