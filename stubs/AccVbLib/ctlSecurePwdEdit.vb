' Stand-in for the maker's shared library (AccVbLib): a password box; with AllowShow the text shows while the button is held down.
Imports System.ComponentModel

Public Class ctlSecurePwdEdit
    Inherits UserControl

    Private WithEvents m_tb As New TextBox
    Private WithEvents m_cbShow As New Button
    Private m_tt As New ToolTip
    Private m_cPasswordChar As Char = "*"c
    Private m_sToolTipText As String = ""

    Public Sub New()
        MyBase.New()
        m_cbShow.Text = "abc"
        m_cbShow.Width = 34
        m_cbShow.Dock = DockStyle.Right
        m_cbShow.TabStop = False
        m_cbShow.Visible = False
        m_tb.Dock = DockStyle.Fill
        m_tb.PasswordChar = m_cPasswordChar
        Controls.Add(m_tb)
        Controls.Add(m_cbShow)
        Height = m_tb.PreferredHeight
    End Sub

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Overrides Property Text() As String
        Get
            Return m_tb.Text
        End Get
        Set(ByVal value As String)
            m_tb.Text = value
        End Set
    End Property

    Public Property PasswordChar() As Char
        Get
            Return m_cPasswordChar
        End Get
        Set(ByVal value As Char)
            m_cPasswordChar = value
            m_tb.PasswordChar = value
        End Set
    End Property

    ''' <summary>
    ''' Greatest length of the password, 0 = no limit.
    ''' </summary>
    Public Property MaxLength() As Integer
        Get
            Return m_tb.MaxLength
        End Get
        Set(ByVal value As Integer)
            m_tb.MaxLength = If(value > 0, value, 32767)
        End Set
    End Property

    ''' <summary>
    ''' Shows the button that reveals the password while it is held down.
    ''' </summary>
    Public Property AllowShow() As Boolean
        Get
            Return m_cbShow.Visible
        End Get
        Set(ByVal value As Boolean)
            m_cbShow.Visible = value
        End Set
    End Property

    Public Property ToolTipText() As String
        Get
            Return m_sToolTipText
        End Get
        Set(ByVal value As String)
            m_sToolTipText = If(value, "")
            m_tt.SetToolTip(m_tb, m_sToolTipText)
        End Set
    End Property

    Private Sub m_tb_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_tb.TextChanged
        OnTextChanged(e)
    End Sub

    Private Sub m_cbShow_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles m_cbShow.MouseDown
        m_tb.PasswordChar = ChrW(0)
    End Sub

    Private Sub m_cbShow_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles m_cbShow.MouseUp
        m_tb.PasswordChar = m_cPasswordChar
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        MyBase.OnGotFocus(e)
        m_tb.Focus()
    End Sub

    Protected Overrides Sub Dispose(ByVal bDisposing As Boolean)
        If bDisposing Then m_tt.Dispose()
        MyBase.Dispose(bDisposing)
    End Sub

End Class
