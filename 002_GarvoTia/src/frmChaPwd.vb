Option Strict Off
Option Explicit On

Imports System.IO
Imports AccVbLib
''' <summary>
''' Lets the logged-in user change the password kept in their own account file. The Activated event
''' copies the user name from the login form. Apply then builds the file path from f_sBasePath and
''' that name, reads the file and decodes it with the "usrmgrkey" registration parameter. It checks
''' the stored user name and the old password, requires the new password to be at least six
''' characters and to match its repetition, then writes the file back encoded and passes the new
''' password to the login form. Each refusal is logged and shown unless in silent mode. Most
''' refusals end in ClosePwdDialog, which hides the form so the same instance can be shown again.
''' </summary>
Friend Class frmChaPwd

    Inherits AccVbForm
    ''' <summary>
    ''' Raised on a language switch; the captions and tooltips of this form are translated again.
    ''' </summary>
    Private Sub frmChaPwd_evLanguage() Handles Me.evLanguage
        f_ml.Translate(Me, ToolTip1)
    End Sub
    ''' <summary>
    ''' Because the dialog is hidden rather than closed, this runs on every showing, so the name
    ''' always follows the current login.
    ''' </summary>
    Private Sub frmChaPwd_Activated(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles MyBase.Activated

        ' set user name
        tbUserName.Text = f_oLogin.tbUsername.Text

    End Sub
	
	''' <summary>
	''' One handler serves all three password boxes, so F1 shows the same help from any of them.
	''' </summary>
	Private Sub tbPwdOld_KeyDown(ByVal eventSender As Object, ByVal eventArgs As KeyEventArgs) Handles tbPwdOld.KeyDown, tbPwdNew.KeyDown, tbPwdRpt.KeyDown
		If eventArgs.KeyCode = System.Windows.Forms.Keys.F1 AndAlso Not AccVbLib.AccVbLib.AccVb_SilentMode Then
			MsgBox(f_ml.GetText(151, "Um für den gerade angemeldeten Benutzer ein neues Passwort festzulegen,\rgehen Sie bitte folgendermaßen vor:\r1. Altes Passwort in das entsprechende Feld eingeben.\r 2. Neues Passwort in das entsprechende Feld eingeben.\r 3. Das neue Passwort nochmals in das Feld darunter eingeben.\r 4. Auf die Schaltfläche 'Übernehmen' klicken.\r\rAb dann gilt dann das neue Passwort.\rWird dagegen auf 'Abbrechen' geklickt, gilt weiter das alte Passwort!"), MsgBoxStyle.OkOnly, Me.Text & " - " & f_ml.GetRow(107, "Hilfe"))
		End If
	End Sub
	
	''' <summary>
	''' Cancel never touches the account file; it only clears the inputs and hides the form.
	''' </summary>
	Private Sub cbCancel_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cbCancel.Click
        AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "ChaPwd: Cancel clicked", cLOGMGR_MSGCLASS.LOGMGR_MSGCLASS_INFO_2)
        ClosePwdDialog()
	End Sub
	
	Private Sub cbApply_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cbApply.Click
        ' Every runtime error from here on, including the Err.Raise on a failed write, jumps to
        ' Error_cbApply.
        On Error GoTo Error_cbApply

        AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "ChaPwd: Apply clicked", cLOGMGR_MSGCLASS.LOGMGR_MSGCLASS_INFO_2)

        ' The base path is joined directly, so it must end with a separator. For example,
        ' "C:\acc\" and user "anna" give "C:\acc\anna\anna.acc".
        Dim pwdfile As String = f_sBasePath & tbUserName.Text & "\" & tbUserName.Text & ".acc"

        If Not File.Exists(pwdfile) Then
            ' Fehler: Eine Datei muss vorhanden sein!
            If Not AccVbLib.AccVbLib.AccVb_SilentMode Then
                MsgBox(f_ml.GetRow(110, "Der Benutzername") & " " & tbUserName.Text & " " & f_ml.GetText(156, "ist nicht konfiguriert." & vbCr & "Bitte lassen Sie Ihren Benutzernamen von einem System-Betreuer überprüfen!"), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, Me.Text)
            End If
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "ChaPwd: unknown user name '" & tbUserName.Text & "'-> Can not change password!", cLOGMGR_MSGCLASS.LOGMGR_MSGCLASS_ERROR_1)
            ClosePwdDialog()
            Exit Sub
        End If

        Dim usrData As String = AccVbLib.AccVbLib.AccVb_LoadStringFromFile(pwdfile)
        ' The same cSEC object is kept for the Encode call below, so the file is written back with
        ' the key it was read with.
        Dim oSec As New AccVbLib.cSEC(f_oRegistration.GetParamValue("usrmgrkey"))
        If Not oSec.Decode(usrData) Then
            ' Fehler: Checksum
            If Not AccVbLib.AccVbLib.AccVb_SilentMode Then
                MsgBox(f_ml.GetText(114, "Die Benutzerdaten in Ihrem Account wurden manipuliert." & vbCr & "Bitte informieren Sie Ihren System-Betreuer!"), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, Me.Text)
            End If
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "ChaPwd: Checksum error in user account file '" & pwdfile & "'", cLOGMGR_MSGCLASS.LOGMGR_MSGCLASS_ERROR_1)
            ClosePwdDialog()
            AccVbLib.cObjectMgr.DisposeObj(oSec)
            Exit Sub
        End If

        Dim oList As New AccVbLib.cStringList(usrData)
        ' The name check ignores case: "Anna" in the file matches "ANNA" in the box.
        If UCase(oList.GetValue("usr")) <> UCase(tbUserName.Text) Then
            If Not AccVbLib.AccVbLib.AccVb_SilentMode Then
                MsgBox(f_ml.GetRow(116, "Falscher Benutzername"), MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, Me.Text)
            End If
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "ChaPwd: Wrong user name '" & oList.GetValue("usr") & "' in user account file '" & pwdfile & "'", cLOGMGR_MSGCLASS.LOGMGR_MSGCLASS_ERROR_1)
            ClosePwdDialog()
            AccVbLib.cObjectMgr.DisposeObj(oList)
            AccVbLib.cObjectMgr.DisposeObj(oSec)
            Exit Sub
        End If

        ' Unlike the name check, the password is compared with plain <> and no UCase.
        If oList.GetValue("pwd") <> tbPwdOld.Text Then
            If Not AccVbLib.AccVbLib.AccVb_SilentMode Then
                MsgBox(f_ml.GetRow(165, "Falsches Passwort. Passwortänderung verweigert!"), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, Me.Text)
            End If
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "ChaPwd: Wrong password for user '" & tbUserName.Text & "' -> password change denied!", cLOGMGR_MSGCLASS.LOGMGR_MSGCLASS_ERROR_2)
            ClosePwdDialog()
            AccVbLib.cObjectMgr.DisposeObj(oList)
            AccVbLib.cObjectMgr.DisposeObj(oSec)
            Exit Sub
        End If

        ' These two refusals leave the dialog open and clear only the new and repeat boxes, so the
        ' user can retry. A five-character entry such as "abc12" is refused; "abc123" passes.
        If Len(tbPwdNew.Text) < 6 Then
            If Not AccVbLib.AccVbLib.AccVb_SilentMode Then
                MsgBox(f_ml.GetText(166, "Das neue Passwort ist zu kurz:" & vbCr & "Es muss mindestens 6 Zeichen lang sein." & vbCr & "Bitte neues Passwort eingeben!"), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text)
            End If
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "ChaPwd: New password was too short -> not accepted!", cLOGMGR_MSGCLASS.LOGMGR_MSGCLASS_ERROR_2)
            tbPwdNew.Text = ""
            tbPwdRpt.Text = ""
            AccVbLib.cObjectMgr.DisposeObj(oList)
            AccVbLib.cObjectMgr.DisposeObj(oSec)
            Exit Sub
        End If

        If tbPwdNew.Text <> tbPwdRpt.Text Then
            If Not AccVbLib.AccVbLib.AccVb_SilentMode Then
                MsgBox(f_ml.GetText(168, "Das neue Passwort stimmt nicht mit der Passwort-Wiederholung überein:" & vbCr & "Bitte neues Passwort und Passwortwiederholung erneut eingeben!"), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text)
            End If
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "ChaPwd: New password is not compatible with password repetition -> not accepted!", cLOGMGR_MSGCLASS.LOGMGR_MSGCLASS_ERROR_2)
            tbPwdNew.Text = ""
            tbPwdRpt.Text = ""
            AccVbLib.cObjectMgr.DisposeObj(oList)
            AccVbLib.cObjectMgr.DisposeObj(oSec)
            Exit Sub
        End If

        ' Only the "pwd" entry is replaced; the other entries of the list are written back through
        ' sList unchanged.
        oList.SetValue("pwd", tbPwdNew.Text)

        usrData = oList.sList
        oSec.Encode(usrData)

        ' The login form is only told after the write succeeds, so a failed write leaves the old
        ' password in effect there as well.
        If Not AccVbLib.AccVbLib.AccVb_StoreStringIntoFile(usrData, pwdfile) Then Err.Raise(75, , "'" & pwdfile & "' not writable")
        ' programs started logged in get the new password
        f_oLogin.PwdChanged(tbPwdNew.Text)

        AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "ChaPwd: New password was accepted!", cLOGMGR_MSGCLASS.LOGMGR_MSGCLASS_INFO_2)
        ClosePwdDialog()
        AccVbLib.cObjectMgr.DisposeObj(oList)
        AccVbLib.cObjectMgr.DisposeObj(oSec)
        Exit Sub

' Reached from any failing step after the handler was set; the dialog is closed and the old
' password stays valid.
Error_cbApply:
        AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "Error " & Err.Number & " in ChaPwd: " & Err.Description, cLOGMGR_MSGCLASS.LOGMGR_MSGCLASS_ERROR_0)
        ' the password is not changed: the user is told so, as on the refusals above
        If Not AccVbLib.AccVbLib.AccVb_SilentMode Then
            MsgBox(f_ml.GetText(169, "Das Passwort konnte nicht geändert werden." & vbCr & "Es gilt weiter das alte Passwort!") & vbCr & vbCr & Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, Me.Text)
        End If
        ClosePwdDialog()
        AccVbLib.cObjectMgr.DisposeObj(oList)
        AccVbLib.cObjectMgr.DisposeObj(oSec)

    End Sub
	
	
	''' <summary>
	''' Hide keeps the form instance alive. Clearing the boxes first means no password text is left
	''' in it for the next showing.
	''' </summary>
	Private Sub ClosePwdDialog()
		tbPwdOld.Text = ""
		tbPwdNew.Text = ""
		tbPwdRpt.Text = ""
		Hide()
	End Sub
End Class
