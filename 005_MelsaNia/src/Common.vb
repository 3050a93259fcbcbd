''' <summary>
''' Holds shared constants, the shared command object and the path and help routines. DynDirInit
''' registers one directory for each PATHTYPES value with AccFileMgr.DynDir under the name in
''' DYNDIRFILE. It then hands the language and sounds directories and the accessory logo path to
''' AccVbLib. ShowHelp looks up the templates directory registered there and loads Support.rtf from
''' it. It fills the template's placeholders and shows the result in a print preview form, or shows
''' a plain-text message when the template is empty or filling it throws.
''' </summary>
Module Common

    Public Const RCPKEY As String = "<RCP_KEY>"
    Public Const CFGKEY As String = "<CFG_KEY>"

    ''' <summary>
    ''' Configuration file name that DynDirInit passes to DynDir before any path is registered.
    ''' </summary>
    Public Const DYNDIRFILE As String = "pathes.cfg"


    Public Const fnameOemLogoGif As String = "OEM_Logo.gif"
    Public Const fnameHostTab As String = "hosts.txt"
    Public Const fnameHostServices As String = "HostServices.csv"


    ''' <summary>
    ''' Shared command object; frmConfig sends each parameter edit through its ChangeParam.
    ''' </summary>
    Public CommandApp As cApp

    ''' <summary>
    ''' Keys for DynDir.SetPath and GetDirPath, so each member names one registered directory.
    ''' </summary>
    Public Enum PATHTYPES
        PT_NET
        PT_CFG
        PT_CFG_PC
        PT_ACC
        PT_SOUNDS
        PT_LANGUAGE
        PT_TEMPLATES
        PT_LOG
        PT_DOC
    End Enum

    Public Sub DynDirInit()
        AccFileMgr.DynDir.SetCfgFileName(DYNDIRFILE)
        ' Each call pairs a key with three text values and a change mode; only PT_ACC and PT_LOG
        ' use afDCM_OEM, and every other path uses afDCM_User.
        AccFileMgr.DynDir.SetPath(PATHTYPES.PT_NET, "net", "Network", "Host-Tabelle", AccFileMgr.DIR_CHANGE_MODE.afDCM_User)
        AccFileMgr.DynDir.SetPath(PATHTYPES.PT_CFG, "cfg", "Configuration", "Konfigurationsdaten", AccFileMgr.DIR_CHANGE_MODE.afDCM_User)
        AccFileMgr.DynDir.SetPath(PATHTYPES.PT_CFG_PC, "cfg_PC", "Configuration_PC", "Konfig. für diesen PC", AccFileMgr.DIR_CHANGE_MODE.afDCM_User)
        AccFileMgr.DynDir.SetPath(PATHTYPES.PT_ACC, "acc", "Acc", "Zubehör", AccFileMgr.DIR_CHANGE_MODE.afDCM_OEM)
        AccFileMgr.DynDir.SetPath(PATHTYPES.PT_SOUNDS, "sounds", "Acc\Sounds", "Klänge", AccFileMgr.DIR_CHANGE_MODE.afDCM_User)
        AccFileMgr.DynDir.SetPath(PATHTYPES.PT_LANGUAGE, "language", "Acc\Language", "Sprachdateien", AccFileMgr.DIR_CHANGE_MODE.afDCM_User)
        AccFileMgr.DynDir.SetPath(PATHTYPES.PT_TEMPLATES, "templates", "Acc\Templates", "Dokument-Vorlagen", AccFileMgr.DIR_CHANGE_MODE.afDCM_User)
        AccFileMgr.DynDir.SetPath(PATHTYPES.PT_LOG, "log", "Logfiles", "Logbuchdateien", AccFileMgr.DIR_CHANGE_MODE.afDCM_OEM)
        AccFileMgr.DynDir.SetPath(PATHTYPES.PT_DOC, "doc", "Documentation", "Dokumentation", AccFileMgr.DIR_CHANGE_MODE.afDCM_User)
        ' Directory paths are joined to file names with no separator added, so the logo path here
        ' and ShowHelp's "Support.rtf" path both take GetDirPath's result as a ready prefix.
        AccVbLib.AccVb_SetBasePathes(AccFileMgr.DynDir.GetDirPath(PATHTYPES.PT_LANGUAGE), AccFileMgr.DynDir.GetDirPath(PATHTYPES.PT_SOUNDS), AccFileMgr.DynDir.GetDirPath(PATHTYPES.PT_ACC) & fnameOemLogoGif)
    End Sub

    Public Sub ShowHelp(ByVal sSpecialLinks As String)
        Dim sFilePathName As String = AccFileMgr.DynDir.GetDirPath(PATHTYPES.PT_TEMPLATES) & "Support.rtf"

        Dim sRtf As String = AccVbLib.AccVb_LoadStringFromFile(sFilePathName, False, False, False, Nothing, "")

        Dim frmPreview As New AccVbLib.frmPrintPreview(True, True, True)
        ' Len returns zero for both an empty string and Nothing, so either result skips
        ' substitution and jumps straight to display with a message.
        If Len(sRtf) = 0 Then
            frmPreview.rtb.Text = "No template file found at '" & sFilePathName & "'"
            GoTo DisplayForm
        End If

        Try
            sSpecialLinks = AccVbLib.AccVb_NormalizeLineEndingsToLf(sSpecialLinks, True)
            ' After line endings are normalized, one vbLf replacement turns every input line into
            ' its own RTF paragraph.
            sSpecialLinks = Replace(sSpecialLinks, vbLf, "\par ")

            ' Characters beyond ASCII go into the RTF as \uN? escapes.
            Dim sAppName As String = ""
            For Each c As Char In AccVbLib.AccVb_GetAppName
                If AscW(c) > 127 Then
                    sAppName &= "\u" & AscW(c) & "?"
                Else
                    sAppName &= c
                End If
            Next
            ' Replace swaps every occurrence of a placeholder, and a placeholder missing from the
            ' template leaves the text unchanged.
            sRtf = Replace(sRtf, "<appname>", sAppName)
            sRtf = Replace(sRtf, "<specialdocs>", sSpecialLinks)
            sRtf = Replace(sRtf, "<link_ebuesdocu>", "http://www.product.example/docu")
            sRtf = Replace(sRtf, "<link_schulung>", "http://www.product.example/Schulung")
            sRtf = Replace(sRtf, "<link_mailsupport>", "mailto:support@vendor.example")
            sRtf = Replace(sRtf, "<link_anreise>", "http://www.product.example/anreise")
            sRtf = Replace(sRtf, "<link_kontakt>", "http://www.product.example/kontakt")
            sRtf = Replace(sRtf, "<link_mailinfo>", "mailto:info@vendor.example")
            sRtf = Replace(sRtf, "<link_website>", "http://www.vendor.example")
            frmPreview.rtb.Rtf = sRtf

        Catch exc As Exception
            ' Any exception from substitution or from setting Rtf replaces the content with the
            ' error text, so the form is still displayed.
            frmPreview.rtb.Text = "Exeption in ShowHelp with template file '" & sFilePathName & "': " & exc.ToString
        End Try

DisplayForm:
        ' Both the missing-template path and the normal path end at this single display call.
        AccVbLib.AccVb_Display(frmPreview, True, -10, -30, False)
    End Sub

End Module
