Imports AccVbLib
Imports AccVbLib.AccVbLib

Partial Class frmUsrMgr
    Inherits AccVbForm


    ''' <summary>
    ''' Untranslated option names offered for user classes. UpdateOptionList rebuilds them from the
    ''' registration's "opt=" entries plus the application's own options. These are the names that
    ''' class files store after "opt=".
    ''' </summary>
    Private m_losOptions As New List(Of String)
    ''' <summary>
    ''' Parallel list for the checked list box. Each entry keeps the display text in sText and the
    ''' untranslated name in sIdx, so StoreUsrClass writes names that do not depend on the language
    ''' the list shows.
    ''' </summary>
    Private m_losOptionsTranslated As New List(Of cTextWithIdx)
    ''' <summary>
    ''' Key=value lines of the account currently loaded, separated by CrLf. The code reads and
    ''' writes the keys "usr", "pwd" and "ucl", the last being the assigned class name. Apply writes
    ''' this list to that account's .acc file.
    ''' </summary>
    Private m_oUsrAccount As New cStringList("", vbCrLf, "=")
    ''' <summary>
    ''' Contents of the last class file that decoded. SetEnables uses it to restore the check marks
    ''' after the list is rebuilt or an edit is undone.
    ''' </summary>
    Private m_oUsrClass As New cStringList("", vbCrLf, "=")
    ''' <summary>
    ''' Gate for Apply: while False, nothing is written to disk. Routines that change check marks or
    ''' selections in code save it, clear it and restore it, so the events they raise do not store
    ''' half-updated states. It stays False until UpdateOptionList has built the option list.
    ''' </summary>
    Private m_bEnableApply As Boolean = False


#Region "Event handlers:  Init"

    ''' <summary>
    ''' Both frames stay hidden until an account and a class are selected; the display routines show
    ''' them again.
    ''' </summary>
    Friend Sub Init()
        frameOptions.Visible = False
        frameUsrClasses.Visible = False
        pbOemLogo.Image = AccVb_OemLogo
    End Sub

    ''' <summary>
    ''' Rebuilds the option name list and then refreshes all three lists. Apply is allowed to write
    ''' only after that, since storing a class before the options exist would save it with no
    ''' options.
    ''' </summary>
    Friend Sub UpdateOptionList()
        Dim iCnt As Integer
        Dim sVal As String
        Dim iMax As Integer
        Dim sOptName As String
        
        m_losOptions = New List(Of String)
        m_losOptionsTranslated = New List(Of cTextWithIdx)
        
        ' Registration options are a separated list addressed 1-based, so the separator count plus
        ' one gives the item count; for example, two separators mean items 1 to 3.
        iMax = f_oRegistration.Options.GetSeparatorCount + 1
        For iCnt = 1 To iMax
            sVal = f_oRegistration.Options.GetItem(iCnt)
            If sVal.StartsWith("opt=") Then
                ' Drops the four-character "opt=" prefix, so "opt=Export" gives "Export". Entries
                ' without the prefix are ignored.
                sOptName = Mid$(sVal, 5)
                m_losOptions.Add(sOptName)
            End If
        Next
        f_AppSpecificOptions(m_losOptions)
        ' Application options may repeat registration ones, so duplicates are removed before
        ' sorting and each name appears once in the list box.
        AccVb_RemoveDoubletten(m_losOptions)

        m_losOptions.Sort()

        DisplayUsrAccounts()
        DisplayUsrClasses()
        DisplayOptionList()

        m_bEnableApply = True
    End Sub

    ''' <summary>
    ''' Callers get the same list instance, which is replaced on each UpdateOptionList call.
    ''' </summary>
    Friend ReadOnly Property Options() As List(Of String)
        Get
            Return m_losOptions
        End Get
    End Property

#End Region


#Region "Event handlers:  My Events"

    ''' <summary>
    ''' On a language change the captions are retranslated. When options are registered, the
    ''' selected class is reloaded and the option list is rebuilt with the new display texts.
    ''' </summary>
    Private Sub frmUsrMgr_evLanguage() Handles Me.evLanguage

        f_ml.Translate(Controls, ToolTip1)
        Text = " " & AccVb_AppFamily & " - " & f_ml.GetRow(22, "Benutzerverwaltung")

        If f_oRegistration.HasOptions Then
            LoadUsrClass()

            ' Rebuilding clears all checks, so SetEnables must follow to restore them from
            ' m_oUsrClass. StoreUsrClass must come last, so the class named by the account is
            ' written with the restored options and not an empty set.
            DisplayOptionList()
            SetEnables(m_oUsrClass)

            StoreUsrClass(m_oUsrAccount.GetValue(sKey:="ucl"))
        End If

    End Sub

    Private Sub frmUsrMgr_evNewFontSize() Handles Me.evNewFontSize

        ' Each list gets a new font of the global size, keeping its current family.
        lbUsrAccounts.Font = New System.Drawing.Font(lbUsrAccounts.Font.FontFamily, AccVb_FontSize)
        lbUsrClasses.Font = New System.Drawing.Font(lbUsrClasses.Font.FontFamily, AccVb_FontSize)
        clbOptions.Font = New System.Drawing.Font(clbOptions.Font.FontFamily, AccVb_FontSize)
    End Sub

#End Region


#Region "Event handlers:  System Events"

    ''' <summary>
    ''' The account and class lists are read from the base directory each time the form appears, so
    ''' folders or class files changed while it was hidden show up; both selections start cleared.
    ''' </summary>
    Private Sub frmUsrMgr_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        DisplayUsrAccounts()
        DisplayUsrClasses()
    End Sub

    ''' <summary>
    ''' Closing the window runs the quit check when the form is visible. The close is cancelled
    ''' unless the application status is finished, so the user manager is normally only hidden and
    ''' the same instance is reused.
    ''' </summary>
    Private Sub frmUsrMgr_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Visible Then
            cbQuit_Click(cbQuit, New System.EventArgs())
        End If
        If AccVb_AppStatus <> APPSTATUS.APPSTAT_FINISHED Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Releases the two key=value lists held for the current account and class.
    ''' </summary>
    Private Sub frmUsrMgr_evDispose(ByVal bDisposing As Boolean) Handles Me.evDispose
        cObjectMgr.DisposeObj(m_oUsrAccount)
        cObjectMgr.DisposeObj(m_oUsrClass)
    End Sub


#End Region


#Region "Event handlers:  Buttons"

    ''' <summary>
    ''' After confirmation, deletes the selected account's folder with all its files; an account
    ''' named "Administrator" is refused.
    ''' </summary>
    Private Sub cbDeleteUsrAccount_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbDeleteUsrAccount.Click

        Dim sel As String
        Dim sDir As String

        ' Errors from the file operations below are ignored, for example when the folder holds no
        ' files or is already gone.
        On Error Resume Next

        sel = ""
        sDir = ""

        If lbUsrAccounts.SelectedIndex < 0 Then

            ' Bitte wählen Sie zunächst das Benutzerkonto,
            ' das Sie löschen wollen. 

            If Not AccVb_SilentMode Then MsgBox(f_ml.GetText(472, "Bitte wählen Sie zunächst das Benutzerkonto,\ndas Sie löschen wollen."), MsgBoxStyle.OkOnly, Text)

        ElseIf CStr(lbUsrAccounts.SelectedItem) = "Administrator" Then

            ' Der Administrator-Account darf nicht gelöscht werden!

            If Not AccVb_SilentMode Then MsgBox(f_ml.GetRow(188, "Der Administrator-Account darf nicht gelöscht werden!"), MsgBoxStyle.OkOnly, Text)

        Else
            sel = lbUsrAccounts.SelectedItem

            If MsgBox(f_ml.GetRow(473, "Wollen Sie das Benutzerkonto ") & sel & vbCr & f_ml.GetText(474, "\nmit allen darin enthaltenen Daten wirklich löschen?"), MsgBoxStyle.YesNo, Text) = MsgBoxResult.Yes Then


                ' The account list is cleared before Apply. With an empty "usr" StoreUsrAccount
                ' writes nothing, and with an empty "ucl" StoreUsrClass writes nothing, so no .acc
                ' file is recreated in the folder about to be removed.
                m_oUsrAccount.sList = ""
                Apply()

                ' Each account lives in its own subfolder of the base path, named after the
                ' account.
                sDir = f_sBasePath & sel & "\"
                Kill(sDir & "*.*")
                On Error Resume Next
                ' Removes the folder and any subfolders left after the files were killed.
                IO.Directory.Delete(sDir, True)

                DisplayUsrAccounts()

            End If

        End If

    End Sub


    ''' <summary>
    ''' Creates a new account folder and file named after the text box, then selects it. A name that
    ''' matches an existing folder is refused; the comparison uses Dir$ with the Directory attribute
    ''' and ignores case.
    ''' </summary>
    Private Sub cbAddUsrAccount_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbAddUsrAccount.Click
        If Len(tbNewUsrAccount.Text) < 1 Then

            ' Um ein neues Benutzerkonto einzurichten,\rmüssen Sie bitte zuerst einen Benutzernamen eingeben! 

            If Not AccVb_SilentMode Then
                MsgBox(f_ml.GetText(189, "Um ein neues Benutzerkonto einzurichten,\rmüssen Sie bitte zuerst einen Benutzernamen eingeben! "), MsgBoxStyle.OkOnly, Text)
                Exit Sub
            End If

        ElseIf (LCase$(Dir$(f_sBasePath & tbNewUsrAccount.Text, FileAttribute.Directory)) = LCase$(tbNewUsrAccount.Text)) Then
            ' Ein Benutzerkonto mit diesem Namen existiert bereits! 
            If Not AccVb_SilentMode Then
                MsgBox(f_ml.GetRow(190, "Ein Benutzerkonto mit diesem Namen existiert bereits! "), MsgBoxStyle.OkOnly, Text)
                Exit Sub
            End If
        Else
            ' Stores the currently loaded account and its class before CreateUsrAccount overwrites
            ' m_oUsrAccount; otherwise pending changes to the old account would be lost.
            Apply()

            ' The new account starts with an empty password and no class, so the quit check
            ' reports it until both are set.
            CreateUsrAccount(tbNewUsrAccount.Text)

            DisplayUsrAccounts()

            ' Selecting the new entry raises SelectedIndexChanged, which loads the file just
            ' written and shows the class frame.
            SelectUsrAccount(tbNewUsrAccount.Text)

            tbNewUsrAccount.Text = ""
        End If

    End Sub


    ''' <summary>
    ''' Sets the selected account's password. Fewer than 6 characters is refused, the same minimum
    ''' the quit check applies.
    ''' </summary>
    Private Sub cbNewPwd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbNewPwd.Click

        If lbUsrAccounts.SelectedIndex < 0 Then
            ' Bitte wählen Sie zunächst das Benutzerkonto,
            ' für das Sie ein neues Passwort setzen wollen. 
            If Not AccVb_SilentMode Then MsgBox(f_ml.GetText(179, "Bitte wählen Sie zunächst das Benutzerkonto,\nfür das Sie ein neues Passwort setzen wollen."), MsgBoxStyle.OkOnly, Text)
        ElseIf Len(tbNewPwd.Text) < 6 Then
            ' Das Passwort muss mindestens 6 Zeichen lang sein.
            ' Bitte geben Sie erst ein geeignetes Passwort ein! 
            If Not AccVb_SilentMode Then
                MsgBox(f_ml.GetText(181, "Das Passwort muss mindestens 6 Zeichen lang sein.\rBitte geben Sie erst ein geeignetes Passwort ein!"), MsgBoxStyle.OkOnly, Text)
                Exit Sub
            End If
        Else
            ' The password goes into the "pwd" key and is written, encoded, with the rest of the
            ' account by Apply.
            m_oUsrAccount.SetValue("pwd", tbNewPwd.Text)
            Apply()
        End If

    End Sub

    ''' <summary>
    ''' Unchecks every option of the selected class and stores the class at once through the store
    ''' path of SetAllOptions.
    ''' </summary>
    Private Sub cbDisableAllOptions_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbDisableAllOptions.Click
        If lbUsrClasses.SelectedIndex < 0 Then
            ' Bitte erst eine Benutzerklasse wählen... 
            If Not AccVb_SilentMode Then
                MsgBox(f_ml.GetRow(178, "Bitte erst eine Benutzerklasse wählen... "), MsgBoxStyle.OkOnly, Text)
                Exit Sub
            End If
        Else
            SetAllOptions(False, True)
        End If
    End Sub

    ''' <summary>
    ''' Same as disabling all, but checks every option; it also requires a selected class.
    ''' </summary>
    Private Sub cbEnableAllOptions_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbEnableAllOptions.Click
        If lbUsrClasses.SelectedIndex < 0 Then
            ' Bitte erst eine Benutzerklasse wählen... 
            If Not AccVb_SilentMode Then
                MsgBox(f_ml.GetRow(178, "Bitte erst eine Benutzerklasse wählen... "), MsgBoxStyle.OkOnly, Text)
                Exit Sub
            End If
        Else
            SetAllOptions(True, True)
        End If
    End Sub

    ''' <summary>
    ''' Restores the check marks from the class contents loaded last and writes them back. Each
    ''' option click since the class was selected had already been stored, so this is what undoes
    ''' them.
    ''' </summary>
    Private Sub cbUndoOptionSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbUndoOptionSelect.Click
        SetEnables(m_oUsrClass)
        Apply()
    End Sub

    ''' <summary>
    ''' After confirmation, deletes the selected class file; a class named "Administrator" is
    ''' refused.
    ''' </summary>
    Private Sub cbDeleteUsrClass_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbDeleteUsrClass.Click
        Dim sel As String

        On Error Resume Next

        sel = ""

        If lbUsrClasses.SelectedIndex < 0 Then
            ' Bitte wählen Sie zuerst die Benutzerklasse,\n die Sie löschen möchten. 
            If Not AccVb_SilentMode Then MsgBox(f_ml.GetText(177, "Bitte wählen Sie zuerst die Benutzerklasse,\ndie Sie löschen möchten. "), MsgBoxStyle.OkOnly, Text)

        Else
            sel = lbUsrClasses.SelectedItem
            ' Der Administrator-Account darf nicht gelöscht werden!
            If sel = "Administrator" Then
                If Not AccVb_SilentMode Then MsgBox(f_ml.GetRow(188, "Der Administrator-Account darf nicht gelöscht werden!"), MsgBoxStyle.OkOnly, Text)

            Else
                ' Wollen Sie die Benutzerklasse <sel> \n wirklich löschen?\n\nEs sind davon eventuell auch andere Benutzerkonten betroffen! 
                If MsgBox(f_ml.GetRow(176, "Wollen Sie die Benutzerklasse") & " " & sel & f_ml.GetText(175, "\nwirklich löschen?\n\nEs sind davon eventuell auch andere Benutzerkonten betroffen!"), MsgBoxStyle.YesNo, Text) = MsgBoxResult.Yes Then

                    ' Clear the class of the current user account if it uses this class
                    If m_oUsrAccount.GetValue(sKey:="ucl") = sel Then
                        ' Only the in-memory account changes here; it reaches disk with the next
                        ' Apply. Other accounts still naming this class are reported by the quit
                        ' check.
                        m_oUsrAccount.SetValue(sKey:="ucl", sValue:="")
                    End If

                    ' Class files sit directly in the base path as the class name followed by
                    ' ".ucl".
                    Kill(f_sBasePath & sel & ".ucl")
                    DisplayUsrClasses()
                    ' DisplayUsrClasses cleared the class selection, so DisplayOptionList rebuilds
                    ' the list unchecked and hides the options frame.
                    DisplayOptionList()
                End If

            End If

        End If

    End Sub


    
    ''' <summary>
    ''' Creates a class from the text box name and assigns it to the current account.
    ''' </summary>
    Private Sub cbAddUsrClass_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbAddUsrClass.Click
        If Len(tbNewUsrClass.Text) = 0 Then

            ' Um eine neue Benutzerklasse anzulegen,\rmüssen Sie bitte zuerst einen Namen dafür eingeben! 
            If Not AccVb_SilentMode Then MsgBox(f_ml.GetText(191, "Um eine neue Benutzerklasse anzulegen,\rmüssen Sie bitte zuerst einen Namen dafür eingeben!"), MsgBoxStyle.OkOnly, Text)
        Else
            ' The new class file gets the options currently checked, so a class created while
            ' another is shown starts as a copy of that class's options.
            StoreUsrClass(tbNewUsrClass.Text)
            DisplayUsrClasses()

            ' Assigns the class to the loaded account; Apply then writes the account and rewrites
            ' the class file.
            m_oUsrAccount.SetValue(sKey:="ucl", sValue:=tbNewUsrClass.Text)
            Apply()

            ' SelectUsrClass searches the list for the account's "ucl" value. It fails when the
            ' class file was not listed, for example when the key check in StoreUsrClass stopped
            ' the write.
            If Not SelectUsrClass() Then

                ' Fehler beim Anlegen der Benutzerklasse 
                If Not AccVb_SilentMode Then MsgBox(f_ml.GetRow(194, "Fehler beim Anlegen der Benutzerklasse ") + tbNewUsrClass.Text, MsgBoxStyle.OkOnly, Text)

            End If

            tbNewUsrClass.Text = ""
        End If

    End Sub


    ''' <summary>
    ''' Stores pending data and hides the form. While the application runs and the check box is
    ''' ticked, it then loads every listed account to validate it.
    ''' </summary>
    Private Sub cbQuit_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles cbQuit.Click
        Dim sErrLst As String
        Dim sFirstWrongUsr As String
        Dim sOldUsrList As String
        Dim sActUsr As String
        Dim sActUcl As String
        Dim iCnt As Integer

        ' Yellow marks the button while the check runs; the colour is reset at the end.
        cbQuit.BackColor = Color.Yellow

        Apply()
        Me.Hide()

        sErrLst = ""
        sFirstWrongUsr = ""

        If (AccVb_AppStatus = APPSTATUS.APPSTAT_RUNNING) AndAlso (chbCheckBeforeQuit.CheckState = CheckState.Checked) Then
            ' Check all user accounts for errors: 
            sOldUsrList = m_oUsrAccount.sList
            For iCnt = 0 To lbUsrAccounts.Items.Count - 1
                tbNewPwd.Text = ""

                sActUsr = lbUsrAccounts.GetItemText(lbUsrAccounts.Items(iCnt))
                ' Passing False keeps LoadUsrAccount from selecting a class and calling Apply for
                ' each checked account. A missing .acc file is still created with defaults.
                LoadUsrAccount(sActUsr, False)

                sActUcl = m_oUsrAccount.GetValue(sKey:="ucl")

                ' A class named in the account must still exist as a file, and an empty class is
                ' reported as well.
                If Len(sActUcl) Then
                    If Len(Dir(f_sBasePath & sActUcl & ".ucl")) = 0 Then
                        ' Die Benutzerklasse '%0' für Benutzer '%1' wurde gelöscht. 
                        sErrLst &= f_ml.GetRow(460, "Die Benutzerklasse '%0' für Benutzer '%1' wurde gelöscht.", sActUcl, sActUsr) & vbCr
                        ' Only the first failing account is remembered, to be selected when the
                        ' form reappears.
                        If Len(sFirstWrongUsr) = 0 Then sFirstWrongUsr = sActUsr
                    End If
                Else
                    ' Für Benutzer '%0' ist keine Benutzerklasse definiert. 
                    sErrLst &= f_ml.GetRow(463, "Für Benutzer '%0' ist keine Benutzerklasse definiert.", sActUsr) & vbCr
                    If Len(sFirstWrongUsr) = 0 Then sFirstWrongUsr = sActUsr
                End If

                ' For example, "pwd=abc" fails with length 3. An account whose file could not be
                ' decoded has an empty list, so its empty password is reported too.
                If Len(m_oUsrAccount.GetValue(sKey:="pwd")) < 6 Then
                    ' Für Benutzer '%0' ist kein gültiges Passwort definiert. 
                    sErrLst &= f_ml.GetRow(464, "Für Benutzer '%0' ist kein gültiges Passwort definiert.", sActUsr) & vbCr
                    If Len(sFirstWrongUsr) = 0 Then sFirstWrongUsr = sActUsr
                End If
            Next iCnt
            m_oUsrAccount.sList = sOldUsrList
        End If

        ' When errors were found, the form is shown again and the first failing account is
        ' selected. DoEvents lets pending window messages run, so the form appears and handles the
        ' selection before the message box blocks.
        If Len(sErrLst) Then
            Me.Show()
            System.Windows.Forms.Application.DoEvents()
            AccVb_SelectListboxItem(lbUsrAccounts, sFirstWrongUsr, False, True)
            System.Windows.Forms.Application.DoEvents()
            If Not AccVb_SilentMode Then
                ' Beim Prüfen dieser Daten wurden folgende Fehler gefunden: 
                ' Bitte korrigieren Sie diese Fehler!  
                MsgBox(f_ml.GetRow(466, "Beim Prüfen dieser Daten wurden folgende Fehler gefunden: ") & vbCr & vbCr & sErrLst & vbCr & vbCr & f_ml.GetRow(467, " Bitte korrigieren Sie diese Fehler!  "), MsgBoxStyle.OkOnly, Text)
            End If
        Else

            ' Without errors the form is reset. Apply is disabled meanwhile, so clearing
            ' selections and check marks writes nothing to disk.
            m_bEnableApply = False
            lbUsrAccounts.SelectedIndex = -1
            lbUsrClasses.SelectedIndex = -1
            m_oUsrAccount.sList = ""
            tbNewPwd.Text = ""
            tbNewUsrAccount.Text = ""
            tbNewUsrClass.Text = ""
            ' bStore is False so clearing the checks does not overwrite any class file.
            SetAllOptions(False, False)
            frameOptions.Visible = False
            frameUsrClasses.Visible = False
            m_bEnableApply = True
        End If

        cbQuit.BackColor = SystemColors.Control

    End Sub

#End Region


#Region "Event handlers:  TextBox"

    ''' <summary>
    ''' Enter in the name box acts like the add-account button.
    ''' </summary>
    Private Sub tbNewUsrAccount_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tbNewUsrAccount.KeyDown
        If e.KeyCode = Keys.Return Then
            cbAddUsrAccount_Click(cbAddUsrAccount, New System.EventArgs())
        End If
    End Sub

    ''' <summary>
    ''' Enter in the password box sets the password, as the button does.
    ''' </summary>
    Private Sub tbNewPwd_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tbNewPwd.KeyDown
        If e.KeyCode = Keys.Return Then
            cbNewPwd_Click(cbNewPwd, New System.EventArgs())
        End If
    End Sub

    ''' <summary>
    ''' Enter in the class name box adds the class.
    ''' </summary>
    Private Sub tbNewUsrClass_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tbNewUsrClass.KeyDown
        If e.KeyCode = Keys.Return Then
            cbAddUsrClass_Click(cbAddUsrClass, New System.EventArgs())
        End If
    End Sub

#End Region


#Region "Event handlers:  ListBox"

    ''' <summary>
    ''' Selecting an account loads its decoded file, which also selects its class, and shows the
    ''' class frame. When the selection is cleared, only the highlighted option line is reset.
    ''' </summary>
    Private Sub lbUsrAccounts_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbUsrAccounts.SelectedIndexChanged
        Dim sel As String

        If lbUsrAccounts.SelectedIndex >= 0 Then

            tbNewPwd.Text = ""

            sel = lbUsrAccounts.SelectedItem

            LoadUsrAccount(sel)
            frameUsrClasses.Visible = True

        End If
        ' Only the highlight is cleared; check marks stay.
        clbOptions.SelectedIndex = -1

    End Sub

    ''' <summary>
    ''' The Delete key runs the same confirmed deletion as the button.
    ''' </summary>
    Private Sub lbUsrAccounts_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lbUsrAccounts.KeyDown
        If e.KeyCode = Keys.Delete Then
            cbDeleteUsrAccount_Click(cbDeleteUsrAccount, New System.EventArgs())
        End If
    End Sub

    ''' <summary>
    ''' The list is rebuilt first, which clears all checks. LoadUsrClass then checks the stored
    ''' options and assigns the class to the account. When SelectUsrClass triggered the change,
    ''' Apply is disabled and nothing is written.
    ''' </summary>
    Private Sub lbUsrClasses_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal e As System.EventArgs) Handles lbUsrClasses.SelectedIndexChanged
        DisplayOptionList()
        LoadUsrClass()
    End Sub


    ''' <summary>
    ''' The Delete key deletes the selected class after confirmation.
    ''' </summary>
    Private Sub lbUsrClasses_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lbUsrClasses.KeyDown
        If e.KeyCode = Keys.Delete Then
            cbDeleteUsrClass_Click(cbDeleteUsrClass, New System.EventArgs())
        End If
    End Sub

    ''' <summary>
    ''' When Apply is enabled, a mouse release on the option list stores the current checks into the
    ''' selected class and the account. SetAllOptions also calls this handler, passing Nothing as
    ''' the event data.
    ''' </summary>
    Private Sub clbOptions_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles clbOptions.MouseUp
        If m_bEnableApply Then
            If lbUsrClasses.SelectedIndex < 0 Then
                ' "Bitte erst eine Benutzerklasse wählen..."
                If Not AccVb_SilentMode Then
                    MsgBox(f_ml.GetRow(178, "Bitte erst eine Benutzerklasse wählen..."), MsgBoxStyle.OkOnly, Text)
                    Exit Sub
                End If
            Else
                Apply()
            End If
        End If
    End Sub

#End Region


#Region "Display"

    ''' <summary>
    ''' The account list is built from the subfolders of the base path.
    ''' </summary>
    Private Sub DisplayUsrAccounts()
        Dim sDir As String
        Dim s As String
        Dim i As Integer

        lbUsrAccounts.Items.Clear()

        sDir = f_sBasePath

        ' Dir with the Directory attribute returns plain files as well as folders, so files are
        ' filtered out below; "." and ".." are skipped here.
        s = Dir(sDir & "*", FileAttribute.Directory)
        While Len(s)
            If Not (s = "." Or s = "..") Then
                lbUsrAccounts.Items.Add(s)
            End If
            s = Dir()
        End While

        ' Walks backward so RemoveAt does not shift entries not yet visited. An entry is dropped
        ' when Dir with the Normal attribute finds a file of that name, which leaves only folders.
        For i = lbUsrAccounts.Items.Count - 1 To 0 Step -1
            If Len(Dir(sDir & lbUsrAccounts.GetItemText(lbUsrAccounts.Items(i)), FileAttribute.Normal)) Then
                lbUsrAccounts.Items.RemoveAt(i)
            End If
        Next
        ' Nothing is selected afterwards and the class frame is hidden, so no account is loaded
        ' until the user picks one.
        lbUsrAccounts.SelectedIndex = -1

        frameUsrClasses.Visible = False
        lbUsrClasses.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' The class list is built from the "*.ucl" files in the base path.
    ''' </summary>
    Private Sub DisplayUsrClasses()
        Dim s As String
        Dim sDir As String

        lbUsrClasses.Items.Clear()

        sDir = f_sBasePath

        s = Dir(sDir & "*.ucl", FileAttribute.Normal)
        While Len(s)
            ' Keeps names whose last dot starts a three-character extension: "Sales.ucl" has
            ' length 9 and its last dot at 6, which is 9 - 3. The list entry is later joined with
            ' ".ucl" to rebuild the file path.
            If InStrRev(s, ".") = Len(s) - 3 Then
                lbUsrClasses.Items.Add(AccVb_Substring(s, -4))
            End If
            s = Dir()
        End While

        lbUsrClasses.SelectedIndex = -1

    End Sub

    ''' <summary>
    ''' Rebuilds the option list from the translated entries, which drops every check mark; callers
    ''' that need checks call SetEnables or LoadUsrClass after it. Apply stays disabled during the
    ''' rebuild. The options frame is shown only while a class is selected.
    ''' </summary>
    Private Sub DisplayOptionList()
        Dim bOldEnableApply As Boolean

        bOldEnableApply = m_bEnableApply
        m_bEnableApply = False
        clbOptions.Items.Clear()
        TranslateAllOptions()
        clbOptions.Items.AddRange(m_losOptionsTranslated.ToArray())
        clbOptions.SelectedIndex = -1

        m_bEnableApply = bOldEnableApply

        If lbUsrClasses.SelectedIndex >= 0 Then
            frameOptions.Visible = True

        Else
            frameOptions.Visible = False

        End If

    End Sub

#End Region


#Region "Select/Set"

    ''' <summary>
    ''' Compares ignoring case, selects the first match and returns True; otherwise it leaves no
    ''' selection and returns False. Setting SelectedIndex raises SelectedIndexChanged, which loads
    ''' the account.
    ''' </summary>
    Private Function SelectUsrAccount(ByVal s As String) As Boolean

        Dim i As Integer
        SelectUsrAccount = False
        lbUsrAccounts.SelectedIndex = -1
        For i = 0 To lbUsrAccounts.Items.Count - 1
            If LCase$(lbUsrAccounts.GetItemText(lbUsrAccounts.Items(i))) = LCase$(s) Then
                lbUsrAccounts.SelectedIndex = i
                SelectUsrAccount = True
                Exit For
            End If
        Next i
    End Function


    ''' <summary>
    ''' Selects the class named in the account's "ucl", compared ignoring case. Apply is disabled
    ''' meanwhile, so the LoadUsrClass raised by the selection change reads files but writes none.
    ''' An empty or unlisted "ucl" leaves no class selected and returns False.
    ''' </summary>
    Private Function SelectUsrClass() As Boolean
        Dim i As Integer
        Dim sAct As String
        Dim bEnableApply As Boolean

        bEnableApply = m_bEnableApply
        m_bEnableApply = False

        SelectUsrClass = False

        sAct = m_oUsrAccount.GetValue(sKey:="ucl")

        lbUsrClasses.SelectedIndex = -1
        For i = 0 To lbUsrClasses.Items.Count - 1
            If LCase$(lbUsrClasses.GetItemText(lbUsrClasses.Items(i))) = LCase$(sAct) Then
                lbUsrClasses.SelectedIndex = i
                SelectUsrClass = True
                Exit For
            End If
        Next

        m_bEnableApply = bEnableApply
    End Function


    ''' <summary>
    ''' Unchecks everything, then checks each list entry whose text equals LAUM_GetOptionNameByIdx
    ''' of an "opt=" value in the given list. Values without a matching entry are skipped, and the
    ''' first match ends the inner search. Apply is disabled throughout.
    ''' </summary>
    Private Sub SetEnables(ByVal oSelectedOptions As cStringList)
        Dim iCnt As Integer
        Dim sVal As String
        Dim sOptName As String
        Dim iCnt2 As Integer
        Dim bEnableApplyOld As Boolean

        bEnableApplyOld = m_bEnableApply
        m_bEnableApply = False

        SetAllOptions(False)
        Me.clbOptions.Visible = False

        ' Uses the same 1-based item loop and "opt=" prefix handling as UpdateOptionList.
        For iCnt = 1 To oSelectedOptions.GetSeparatorCount + 1
            sVal = oSelectedOptions.GetItem(iCnt)
            If sVal.StartsWith("opt=") Then
                sOptName = Mid$(sVal, 5)
                For iCnt2 = 0 To Me.clbOptions.Items.Count - 1
                    If Me.clbOptions.GetItemText(clbOptions.Items(iCnt2)) = LAUM_GetOptionNameByIdx(sOptName) Then
                        clbOptions.SetItemChecked(iCnt2, True)
                        Exit For
                    End If
                Next iCnt2
            End If
        Next iCnt
        Me.clbOptions.SelectedIndex = -1
        Me.clbOptions.Visible = True

        m_bEnableApply = bEnableApplyOld
    End Sub


    ''' <summary>
    ''' Sets every check mark to b while keeping the highlighted line. With bStore, Apply is enabled
    ''' only for the call into clbOptions_MouseUp, which stores the selected class; the caller's
    ''' flag is restored at the end.
    ''' </summary>
    Private Sub SetAllOptions(ByVal b As Boolean, _
                     Optional ByVal bStore As Boolean = False)
        Dim iCnt As Integer
        Dim iSel As Integer
        Dim bEnableApply As Boolean

        bEnableApply = m_bEnableApply
        m_bEnableApply = False

        Me.clbOptions.Visible = False
        iSel = Me.clbOptions.SelectedIndex
        For iCnt = 0 To Me.clbOptions.Items.Count - 1
            Me.clbOptions.SetItemChecked(iCnt, b)
        Next iCnt
        Me.clbOptions.SelectedIndex = iSel

        If bStore Then
            ' Update options for this usrClass and store it.
            m_bEnableApply = True
            clbOptions_MouseUp(clbOptions, Nothing)
        End If

        Me.clbOptions.Visible = True

        m_bEnableApply = bEnableApply


    End Sub

    ''' <summary>
    ''' Writes the loaded account and then the class it names. The class file is built from the
    ''' current check marks, so Apply must only run while the list shows that class's options. The
    ''' m_bEnableApply gate keeps it from running during rebuilds.
    ''' </summary>
    Private Sub Apply()
        If m_bEnableApply Then
            StoreUsrAccount()
            StoreUsrClass(m_oUsrAccount.GetValue(sKey:="ucl"))
        End If
    End Sub

    ''' <summary>
    ''' Resets the list to a fresh account with an empty password and no class, and writes it at
    ''' once, bypassing the Apply gate.
    ''' </summary>
    Private Sub CreateUsrAccount(ByVal sUsrName As String)
        m_oUsrAccount.sList = ""
        m_oUsrAccount.SetValue(sKey:="usr", sValue:=sUsrName)
        m_oUsrAccount.SetValue(sKey:="pwd", sValue:="")
        m_oUsrAccount.SetValue(sKey:="ucl", sValue:="")

        StoreUsrAccount()
    End Sub

#End Region


    ''' <summary>
    ''' For each option name, the display text is the Index2Text translation when an options
    ''' language file was found, and the name itself otherwise; sIdx always keeps the name.
    ''' </summary>
    Private Sub TranslateAllOptions()
        Dim iOptPos As Integer
        Dim oTextWithIdx As cTextWithIdx

        m_losOptionsTranslated.Clear()
        For iOptPos = 0 To m_losOptions.Count - 1
            oTextWithIdx = New cTextWithIdx()

            If f_mlOptions.LangFileFound Then
                ' This application specific options have been translated!
                oTextWithIdx.sText = f_mlOptions.Index2Text(m_losOptions(iOptPos))
            Else
                ' No translation for this application specific options available
                oTextWithIdx.sText = m_losOptions(iOptPos)
            End If

            oTextWithIdx.sIdx = m_losOptions(iOptPos)

            m_losOptionsTranslated.Add(oTextWithIdx)
        Next
    End Sub

    ''' <summary>
    ''' Maps a displayed option text back to its untranslated name through the options language
    ''' file.
    ''' </summary>
    Private Function ReverseTranslateOption(sValue As String) As String
        Return f_mlOptions.Text2Index(sValue)
    End Function

#Region "Account / Class   Loading from disk"

    ''' <summary>
    ''' Loads and decodes the account file into m_oUsrAccount. A key shorter than 6 characters stops
    ''' the load before any file is touched. A missing file is first created with defaults.
    ''' </summary>
    Private Sub LoadUsrAccount(ByVal sUsrName As String,
                               Optional ByVal bAutoSelectUsrClass As Boolean = True)

        Dim sKey As String
        Dim sFile As String
        Dim sSec As String
        Dim osec As cSEC

        If Len(sUsrName) = 0 Then
            ' Es ist kein Benutzername ausgewählt.\nDaher können keine Benutzerdaten geladen werden. 
            If Not AccVb_SilentMode Then MsgBox(f_ml.GetText(195, "Es ist kein Benutzername ausgewählt.\nDaher können keine Benutzerdaten geladen werden. "), MsgBoxStyle.OkOnly, Text)
            Exit Sub
        End If

        ' The same "usrmgrkey" registration parameter is read by every load and store routine in
        ' this form.
        sKey = f_oRegistration.GetParamValue(sParamName:="usrmgrkey")

        If Len(sKey) < 6 Then
            ' Es liegt kein gültiger Benutzerklassenschlüssel vor.\nDaher ist zur Zeit keine Benutzerverwaltung möglich. 
            AccVb_Msg(Me, MSGLEVEL.MSG_ERROR, Text & ": LoadUsrAccount " & sUsrName, _
                      f_ml.GetText(471, "Es liegt kein gültiger Benutzerklassenschlüssel vor.\nDaher ist zur Zeit keine Benutzerverwaltung möglich."))
            Exit Sub
        End If

        ' Example: user "Clerk" gives the base path followed by Clerk\Clerk.acc. No separator is
        ' added after f_sBasePath, so it has to end with one.
        sFile = f_sBasePath & sUsrName & "\" & sUsrName & ".acc"
        If Not IO.File.Exists(Path:=sFile) Then
            LogMgr.LogMsg(Me, "frmUsrMgr.LoadUsrAccount: No user file found for user '" & sUsrName & "' -> New user file '" & _
                   sFile & "' with default password created!", 1)
            CreateUsrAccount(sUsrName)
        End If

        ' The file content is read raw and passed to cSEC for decoding before it is parsed as
        ' key=value lines.
        sSec = AccVb_LoadStringFromFile(sFilePath:=sFile, bJustRead:=True, bUnicode:=False, bExists:=Nothing, oEncoding:=Nothing, sFoundEncoding:="")

        osec = New cSEC(sKey)
        If osec.Decode(sSec) Then
            m_oUsrAccount.sList = sSec

            ' The "usr" value inside the file must match the folder name, ignoring case, so a file
            ' copied from another account's folder fails here.
            If UCase$(m_oUsrAccount.GetValue(sKey:="usr")) <> UCase$(sUsrName) Then
                LogMgr.LogMsg(Me, "frmUsrMgr.LoadUsrAccount: user account file was manipulated: user '" & AccVb_Substring(m_oUsrAccount.GetValue(sKey:="usr"), 0, 30) & "' in '" & sFile & "'", 2)
                ' Falscher Benutzername '%0' in der Datei '%1'.
                ' Diese Benutzer-Accountdatei wurde manipuliert!
                ' Datei löschen?
                If Not AccVb_SilentMode AndAlso MsgBox(f_ml.GetRow(186, "Falscher Benutzername '%0' in der Datei '%1'.", AccVb_Substring(m_oUsrAccount.GetValue(sKey:="usr"), 0, 30), sFile) & vbCr & vbCr & f_ml.GetRow(184, "Diese Benutzer-Accountdatei wurde manipuliert") & "!" & vbCr & vbCr & f_ml.GetRow(185, "Datei löschen?"), MsgBoxStyle.YesNo, Text) = MsgBoxResult.Yes Then
                    LogMgr.LogMsg(Me, "frmUsrMgr.LoadUsrAccount: Delete '" & sFile & "'", 6)
                    AccVb_DeleteFile(sFile)
                End If
                ' kept or not, the file's data are no account of this user
                m_oUsrAccount.sList = ""

            End If
        Else
            LogMgr.LogMsg(Me, "frmUsrMgr.LoadUsrAccount: Can not decode user account file '" & sFile & "' for user '" & sUsrName & "'. Was it manipulated?", 2)
            ' Diese Benutzer-Accountdatei wurde manipuliert: <Datei>
            ' Datei löschen?
            If Not AccVb_SilentMode AndAlso MsgBox(f_ml.GetRow(184, "Diese Benutzer-Accountdatei wurde manipuliert") & ":" & vbCr & vbCr & sFile & vbCr & vbCr & f_ml.GetRow(185, "Datei löschen?"), MsgBoxStyle.YesNo, Text) = MsgBoxResult.Yes Then
                LogMgr.LogMsg(Me, "frmUsrMgr.LoadUsrAccount: Delete '" & sFile & "'", 6)
                sSec = ""
                AccVb_DeleteFile(sFile)
            End If
            ' no data of the previously selected user are left to be stored for this one
            m_oUsrAccount.sList = ""

        End If
        cObjectMgr.DisposeObj(osec)

        ' After a cleared list "usr" is empty, so the Apply below writes no account file and only
        ' the in-memory "ucl" is emptied. For a valid account that names an unlisted class, the
        ' account is rewritten with no class.
        If bAutoSelectUsrClass AndAlso Not SelectUsrClass() Then
            ' Set empty class at erroneus user accounts
            m_oUsrAccount.SetValue(sKey:="ucl", sValue:="")
            Apply()
        End If

    End Sub


    ''' <summary>
    ''' Loads the class selected in the list, checks its options and assigns it to the current
    ''' account. Each failure empties the account's "ucl", so the closing Apply writes the account
    ''' but no class file.
    ''' </summary>
    Private Sub LoadUsrClass()
        Dim sKey As String
        Dim sSelUsrClass As String
        Dim sActUsrClassFile As String
        Dim sSec As String
        Dim osec As cSEC

        sSelUsrClass = ""

        If lbUsrClasses.SelectedIndex >= 0 Then
            sSelUsrClass = lbUsrClasses.SelectedItem
        End If

        If Len(sSelUsrClass) > 0 Then
            sKey = f_oRegistration.GetParamValue(sParamName:="usrmgrkey")

            If Len(sKey) < 6 Then
                ' Es liegt kein gültiger Benutzerklassenschlüssel vor.\nDaher ist zur Zeit keine Benutzerverwaltung möglich. 
                AccVb_Msg(Me, MSGLEVEL.MSG_ERROR, Text & ": LoadUsrClass", _
                          f_ml.GetText(471, "Es liegt kein gültiger Benutzerklassenschlüssel vor.\nDaher ist zur Zeit keine Benutzerverwaltung möglich."))
                Exit Sub
            End If

            sActUsrClassFile = f_sBasePath & sSelUsrClass & ".ucl"
            If Not IO.File.Exists(Path:=sActUsrClassFile) Then
                m_oUsrAccount.SetValue(sKey:="ucl", sValue:="")
            Else
                sSec = AccVb_LoadStringFromFile(sFilePath:=sActUsrClassFile, bJustRead:=True, bUnicode:=False, bExists:=Nothing, oEncoding:=Nothing, sFoundEncoding:="")

                osec = New cSEC(sKey)
                If osec.Decode(sSec) Then
                    ' A file that fails to decode leaves the previous m_oUsrClass in place.
                    cObjectMgr.DisposeObj(m_oUsrClass)
                    m_oUsrClass = New cStringList(sSec, vbCrLf, "=")

                    ' The file's own "ucl" must equal the list name exactly, with case counted, so
                    ' a class file renamed on disk is rejected.
                    If m_oUsrClass.GetValue(sKey:="ucl") = sSelUsrClass Then
                        ' Select these options in the listbox:
                        SetEnables(oSelectedOptions:=m_oUsrClass)

                        ' ...and store this selection as the user class for the actual user:
                        m_oUsrAccount.SetValue(sKey:="ucl", sValue:=sSelUsrClass)
                    Else
                        LogMgr.LogMsg(Me, "frmUsrMgr.LoadUsrClass: user account file '" & sActUsrClassFile & "' was manipulated: user class '" & m_oUsrClass.GetValue(sKey:="ucl") & "' <> '" & sSelUsrClass & "'", 2)
                        If Not AccVb_SilentMode Then
                            ' Die Benutzerklasse '%0' wurde manipuliert.\n\rBitte informieren Sie Ihren System-Betreuer!
                            MsgBox(f_ml.GetText(192, "Die Benutzerklasse '%0' wurde manipuliert.", sSelUsrClass) + vbCr + vbCr + _
                                   f_ml.GetText(193, "Bitte informieren Sie Ihren System-Betreuer!") + vbCr + "'" & m_oUsrClass.GetValue(sKey:="ucl") & "' <> '" & sSelUsrClass & "'", _
                                   MsgBoxStyle.OkOnly, Text)
                        End If
                        ' not assigned, as a missing class file: the account's class keeps its options
                        m_oUsrAccount.SetValue(sKey:="ucl", sValue:="")
                    End If
                Else
                    LogMgr.LogMsg(Me, "frmUsrMgr.LoadUsrClass: Can not decode user class file '" & sActUsrClassFile & "' for user class '" & sSelUsrClass & "'. Was it manipulated?", 2)
                    If Not AccVb_SilentMode Then
                        ' Die Benutzerklasse '%0' wurde manipuliert.\n\rBitte informieren Sie Ihren System-Betreuer!
                        MsgBox(f_ml.GetText(192, "Die Benutzerklasse '%0' wurde manipuliert.", sSelUsrClass) + vbCr + vbCr + _
                               f_ml.GetText(193, "Bitte informieren Sie Ihren System-Betreuer!"), _
                               MsgBoxStyle.OkOnly, Text)
                    End If
                    m_oUsrAccount.SetValue(sKey:="ucl", sValue:="")

                End If
                cObjectMgr.DisposeObj(osec)
            End If

            ' End of "Load existing class file"
        End If

        ' Update options for this usrClass and store it.
        Apply()

    End Sub

#End Region


#Region "Account / Class   Storing into disk"

    ''' <summary>
    ''' Writes m_oUsrAccount, encoded, to the account file in the account's folder, creating the
    ''' folder for a new account. Nothing is written while "usr" is empty or the key is too short.
    ''' </summary>
    Private Sub StoreUsrAccount()
        Dim sKey As String
        Dim sSec As String
        Dim sSubDir As String
        Dim sFile As String
        Dim oSec As cSEC

        Dim sActUsr As String

        sActUsr = m_oUsrAccount.GetValue(sKey:="usr")

        If Len(sActUsr) Then

            sKey = f_oRegistration.GetParamValue(sParamName:="usrmgrkey")

            If Len(sKey) < 6 Then
                ' Es liegt kein gültiger Benutzerklassenschlüssel vor.\nDaher ist zur Zeit keine Benutzerverwaltung möglich. 
                AccVb_Msg(Me, MSGLEVEL.MSG_ERROR, Text & ": StoreUsrAccount", _
                          f_ml.GetText(471, "Es liegt kein gültiger Benutzerklassenschlüssel vor.\nDaher ist zur Zeit keine Benutzerverwaltung möglich."))
                Exit Sub
            End If

            ' The whole list is stored, including the password in "pwd".
            sSec = m_oUsrAccount.sList

            sSubDir = f_sBasePath & sActUsr & "\"
            If Not IO.Directory.Exists(path:=sSubDir) Then
                IO.Directory.CreateDirectory(path:=sSubDir)
            End If

            oSec = New cSEC(sKey)
            oSec.Encode(sSec)
            cObjectMgr.DisposeObj(oSec)
            sFile = sSubDir & sActUsr & ".acc"
            AccVb_StoreStringIntoFile(sData:=sSec, _
                                      sFilePath:=sFile, _
                                      oEncoding:=Nothing, _
                                      bWriteBom:=True, _
                                      bUsePrePostCrLf:=True, _
                                      sUsingEncoding:="")
        End If
    End Sub

    ''' <summary>
    ''' Writes a fresh class file: a "ucl" line naming the class, then one "opt=" line per checked
    ''' entry, using the untranslated sIdx name. Example: class "Sales" with Export and Print
    ''' checked gives ucl=Sales, opt=Export and opt=Print on CrLf-separated lines before encoding.
    ''' An empty name writes nothing.
    ''' </summary>
    Private Sub StoreUsrClass(ByVal sUsrClassName As String)
        Dim sKey As String
        Dim sFile As String
        Dim oUsrClass As cStringList
        Dim oSec As cSEC
        Dim sSec As String

        If Len(sUsrClassName) Then
            ' Create cSec object:
            sKey = f_oRegistration.GetParamValue(sParamName:="usrmgrkey")

            If Len(sKey) < 6 Then
                ' Es liegt kein gültiger Benutzerklassenschlüssel vor.\nDaher ist zur Zeit keine Benutzerverwaltung möglich. 
                AccVb_Msg(Me, MSGLEVEL.MSG_ERROR, Text & ": StoreUsrClass", _
                          f_ml.GetText(471, "Es liegt kein gültiger Benutzerklassenschlüssel vor.\nDaher ist zur Zeit keine Benutzerverwaltung möglich."))
                Exit Sub
            End If

            sFile = f_sBasePath & sUsrClassName & ".ucl"
            ' A new list is built each time, so unchecked options simply get no line.
            oUsrClass = New cStringList("", vbCrLf, "=")

            oUsrClass.SetValue(sKey:="ucl", sValue:=sUsrClassName)

            ' Add all checked options:
            For Each oItem As cTextWithIdx In clbOptions.CheckedItems
                oUsrClass.AddItem(Item:="opt=" & oItem.sIdx)
            Next

            sSec = oUsrClass.sList
            oSec = New cSEC(sKey)
            oSec.Encode(sSec)
            AccVb_StoreStringIntoFile(sData:=sSec, _
                                      sFilePath:=sFile, _
                                      oEncoding:=Nothing, _
                                      bWriteBom:=True, _
                                      bUsePrePostCrLf:=True, _
                                      sUsingEncoding:="")
            cObjectMgr.DisposeObj(oSec)
            cObjectMgr.DisposeObj(oUsrClass)
        End If
    End Sub

#End Region

End Class
