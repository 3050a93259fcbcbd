' Stand-in for the maker's shared library (AccVbLib): a window showing a (rich) text in its public rtb; links open in the browser.
Public Class frmPrintPreview
    Inherits AccVbForm

    Public WithEvents rtb As New RichTextBox

    Public Sub New(ByVal bReadOnly As Boolean, ByVal bWordWrap As Boolean, ByVal bDetectUrls As Boolean)
        MyBase.New()
        HoldInstance = False
        rtb.Dock = DockStyle.Fill
        rtb.ReadOnly = bReadOnly
        rtb.WordWrap = bWordWrap
        rtb.DetectUrls = bDetectUrls
        Controls.Add(rtb)
        Text = AccVb_AppFamily & " " & AccVb_AppComponent
        Size = New Size(800, 600)
    End Sub

    Private Sub rtb_LinkClicked(ByVal sender As Object, ByVal e As LinkClickedEventArgs) Handles rtb.LinkClicked
        Try
            Process.Start(e.LinkText)
        Catch ex As Exception
            LogMgr.LogMsg(Me, "Link '" & e.LinkText & "' could not be opened: " & ex.Message, cLogMgr.LT_ERROR)
        End Try
    End Sub

End Class
