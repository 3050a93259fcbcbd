' Stand-in for the maker's shared library (AccVbLib): the text window of AccVb_TextDisplay; its rtb holds the text.
Public Class frmTextDisplay
    Inherits AccVbForm

    Public rtb As New RichTextBox

    Public Sub New()
        MyBase.New()
        HoldInstance = False
        rtb.Dock = DockStyle.Fill
        rtb.WordWrap = False
        rtb.DetectUrls = False
        Controls.Add(rtb)
        KeyPreview = True
        ShowInTaskbar = False
        Size = New Size(640, 360)
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.KeyCode = Keys.Escape Then Close()
    End Sub

End Class
