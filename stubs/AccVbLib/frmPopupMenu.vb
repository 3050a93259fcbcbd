' Stand-in for the maker's shared library (AccVbLib): a small popup menu of coloured entries; a click raises evSelected.
Public Class frmPopupMenu
    Inherits AccVbForm

    ''' <summary>
    ''' iItemNr: 0-based, in AddItem order.
    ''' </summary>
    Public Event evSelected(ByVal eventSender As Object, ByVal iItemNr As Integer)

    Private Const cnstItemHeight As Integer = 20
    Private m_labTitle As New Label
    Private m_loItems As New List(Of Label)

    Public Sub New(ByVal sTitle As String)
        MyBase.New()
        HoldInstance = False
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        TopMost = True
        m_labTitle.Text = sTitle
        m_labTitle.Font = New Font(Font, FontStyle.Bold)
        m_labTitle.Visible = Len(sTitle) > 0
        Controls.Add(m_labTitle)
        Arrange()
    End Sub

    Public Sub Clear()
        For Each lab As Label In m_loItems
            Controls.Remove(lab)
            lab.Dispose()
        Next
        m_loItems.Clear()
        Arrange()
    End Sub

    ''' <summary>
    ''' lColor: OLE colour (&amp;HBBGGRR) of the entry's background.
    ''' </summary>
    Public Sub AddItem(ByVal sText As String, ByVal lColor As Integer)
        Dim lab As New Label
        lab.Text = " " & sText
        lab.BackColor = ColorTranslator.FromOle(lColor)
        lab.TextAlign = ContentAlignment.MiddleLeft
        lab.Cursor = Cursors.Hand
        AddHandler lab.Click, AddressOf Item_Click
        m_loItems.Add(lab)
        Controls.Add(lab)
        Arrange()
    End Sub

    ''' <summary>
    ''' Text of the entry as shown, with its leading blank.
    ''' </summary>
    Public Function ItemText(ByVal iItemNr As Integer) As String
        If iItemNr < 0 OrElse iItemNr >= m_loItems.Count Then Return ""
        Return m_loItems(iItemNr).Text
    End Function

    Private Sub Arrange()
        Dim iWidth As Integer = 120
        For Each lab As Label In m_loItems
            iWidth = Math.Max(iWidth, TextRenderer.MeasureText(lab.Text, lab.Font).Width + 12)
        Next
        Dim iTop As Integer = 0
        If m_labTitle.Visible Then
            m_labTitle.SetBounds(0, 0, iWidth, cnstItemHeight)
            iTop = cnstItemHeight
        End If
        For Each lab As Label In m_loItems
            lab.SetBounds(0, iTop, iWidth, cnstItemHeight)
            iTop += cnstItemHeight
        Next
        ClientSize = New Size(iWidth, Math.Max(iTop, cnstItemHeight))
    End Sub

    Private Sub Item_Click(ByVal sender As Object, ByVal e As EventArgs)
        Hide()
        RaiseEvent evSelected(Me, m_loItems.IndexOf(DirectCast(sender, Label)))
    End Sub

    Protected Overrides Sub OnDeactivate(ByVal e As EventArgs)
        MyBase.OnDeactivate(e)
        Hide()
    End Sub

End Class
