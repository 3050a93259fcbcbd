Imports AccVbLib
Imports AccVbLib.AccVbLib

Friend Class frmRegInfo
    Inherits AccVbForm

    Private m_sRegInfo As String = ""


    ''' <summary>
    ''' Registration info as last built by RegInfoUpdate: licence key parameters, licence options and the request
    ''' data of this PC, one "name=value" per line.
    ''' </summary>
    Friend ReadOnly Property RegInfo() As String
        Get
            Return m_sRegInfo
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the info from what frmRegistration holds; called after each accepted key. The usrmgrkey
    ''' parameter encrypts the user files and is left out.
    ''' </summary>
    Friend Sub RegInfoUpdate()
        Dim oSb As New System.Text.StringBuilder
        Dim sItem As String
        Dim sOpt As String

        If Not f_oRegistration.LicenceKey Is Nothing Then
            For iCnt As Integer = 1 To f_oRegistration.LicenceKey.GetSeparatorCount + 1
                sItem = f_oRegistration.LicenceKey.GetItem(iCnt)
                If Len(sItem) AndAlso Not sItem.StartsWith("opt=") AndAlso Not sItem.StartsWith("usrmgrkey=") Then
                    oSb.Append(sItem & vbCrLf)
                End If
            Next iCnt
        End If

        If f_oRegistration.HasOptions Then
            For iCnt As Integer = 1 To f_oRegistration.Options.GetSeparatorCount + 1
                sItem = f_oRegistration.Options.GetItem(iCnt)
                If sItem.StartsWith("opt=") Then
                    sOpt = Mid$(sItem, 5)
                    ' "#n#" options are shown with their name from the options language file
                    If sOpt.StartsWith("#") AndAlso LAUM_GetOptionNameByIdx(sOpt) <> sOpt Then
                        sItem = sItem & " (" & LAUM_GetOptionNameByIdx(sOpt) & ")"
                    End If
                    oSb.Append(sItem & vbCrLf)
                End If
            Next iCnt
        End If

        oSb.Append(Replace(f_oRegistration.AppInfo, vbTab, vbCrLf))

        m_sRegInfo = oSb.ToString
        tbRegInfo.Text = m_sRegInfo
    End Sub

    Private Sub frmRegInfo_evLanguage() Handles Me.evLanguage
        f_ml.Translate(Controls, ToolTip1)
        Text = " " & AccVb_AppFamily & " - " & f_ml.GetRow(199, "Lizenzinformationen")
    End Sub

    Private Sub frmRegInfo_evNewFontSize() Handles Me.evNewFontSize
        tbRegInfo.Font = New System.Drawing.Font(tbRegInfo.Font.FontFamily, AccVb_FontSize)
    End Sub

    Private Sub cbClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbClose.Click
        Hide()
    End Sub

End Class 'frmRegInfo
