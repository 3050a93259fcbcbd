''' <summary>
''' Selects a System.Net.SecurityProtocolType by its name; the form's designer fills in the names.
''' </summary>
Public Class ctlSecurityProtocolTypeSelector
    Inherits ComboBox

    ''' <summary>
    ''' The protocol type named by the text; SystemDefault for a text that names none.
    ''' </summary>
    Public Function GetSelectedSecurityProtcolType() As System.Net.SecurityProtocolType
        Dim spt As System.Net.SecurityProtocolType = System.Net.SecurityProtocolType.SystemDefault
        [Enum].TryParse(Me.Text, spt)
        Return spt
    End Function
End Class
