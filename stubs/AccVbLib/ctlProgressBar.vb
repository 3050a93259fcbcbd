' Stand-in for the maker's shared library (AccVbLib): a progress bar drawn in ForeColor on BackColor; Progress(-1, 1) empties it.
Public Class ctlProgressBar
    Inherits UserControl

    Private m_iValue As Integer = -1
    Private m_iMax As Integer = 1

    Public Sub New()
        MyBase.New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
    End Sub

    ''' <summary>
    ''' Shows iValue of iMax; a negative iValue resets the bar (nothing shown).
    ''' </summary>
    Public Sub Progress(ByVal iValue As Integer, ByVal iMax As Integer)
        m_iValue = iValue
        m_iMax = iMax
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        If m_iValue < 0 OrElse m_iMax <= 0 Then
            e.Graphics.Clear(If(Parent Is Nothing, SystemColors.Control, Parent.BackColor))
            Exit Sub
        End If
        e.Graphics.Clear(BackColor)
        Dim iWidth As Integer = CInt(ClientSize.Width * Math.Min(m_iValue, m_iMax) / m_iMax)
        Using br As New SolidBrush(ForeColor)
            e.Graphics.FillRectangle(br, 0, 0, iWidth, ClientSize.Height)
        End Using
        TextRenderer.DrawText(e.Graphics, m_iValue & " / " & m_iMax, Font, ClientRectangle, SystemColors.ControlText,
                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
    End Sub

End Class
