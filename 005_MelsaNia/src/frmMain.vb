' The form is the main window. It shows a translated help text that explains the command-line
' syntax, appends status messages to a log box, and opens the configuration and host-table
' windows. On load it subscribes LanguageHandler to the library's language event and also runs it
' once, so the caption and help text are filled for the current language. Later language events
' refill them. Closing the window passes a reason text to AccVb_Terminate.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports AccVbLib.AccVbLib

Partial Friend Class frmMain

    ''' <summary>
    ''' Public entry point through which other code writes status lines to rtbMsg.
    ''' </summary>
    Public Sub Msg(ByVal sMsg As String)
        With rtbMsg
            ' Each message starts on a line of its own (LF, as in the help text, for Mono). The
            ' text grows for the life of the window.
            If Len(.Text) Then .Text = .Text & vbLf
            .Text = .Text & sMsg
        End With
    End Sub

    Private Sub LanguageHandler()
        ' Controls and tooltips are translated in place. The caption and help text are then
        ' assembled by hand, because each combines several rows with punctuation and runtime
        ' values.
        Call MultiLang_Translate(Controls, ToolTip1)
        ' The caption is a leading space, the application name row, the assembly version and the
        ' title row. Each MultiLang call pairs a row number with German text.
        Text = " " & MultiLang_Row(1, "%APPFAMILY%_%APPCOMPONENT%") & " - Ver. " & My.Application.Info.Version.ToString & " - " & MultiLang_Row(37, "Hilfe und Konfiguration")
        ' Punctuation is appended outside the rows, and the parameter names (cam, va, od, time and
        ' so on) stay literal. A tab plus two spaces aligns them with their descriptions. Lines
        ' are joined with vbCr, vbCr twice gives a blank line, and the final Replace turns every
        ' CR into LF.
        rtbInfo.Text = Replace(MultiLang_Text(3, "Herzlich willkommen bei %APPFAMILY%_%APPCOMPONENT%, dem Kommandointerpreter für %APPFAMILY%") & vbCr & vbCr & _
            MultiLang_Row(44, "Dieses Programm ermöglicht es, Alarminformationen per Kommandozeile an %APPFAMILY% zu übergeben") & "." & vbCr & _
            MultiLang_Row(45, "Damit kann %APPFAMILY% auf einfache Weise von vorhandener Software gesteuert werden") & vbCr & _
            MultiLang_Row(46, "und automatisch die gewünschten Bildaufschaltungen veranlassen") & "." & vbCr & vbCr & _
            MultiLang_Row(47, "Rufen Sie es dazu bitte in folgender Weise auf") & ":" & vbCr & vbCr & _
            MultiLang_Row(43, "   %EXENAME% alarm=Titel;msg=Maßnahmentext;so=Schutzobjekt;bq=Bildquelle") & vbCr & vbCr & _
            MultiLang_Row(48, "Setzen Sie hinter den Gleichheitszeichen bitte jeweils die gewünschten Werte ein") & "." & vbCr & vbCr & _
            MultiLang_Row(49, "Der Alarm wird mit seinem Titel an allen %APPFAMILY% Video-Arbeitsplätzen in der Anrufliste angezeigt") & "." & vbCr & _
            MultiLang_Row(50, "An dem Video-Arbeitsplatz, der diesen Alarmruf annimmt, wird der Maßnahmentext angezeigt") & "," & vbCr & _
            MultiLang_Row(51, "die Bildquelle im angegebenen Schutzobjekt gewählt und eine Livebildaufschaltung gestartet") & "." & vbCr & vbCr & _
            MultiLang_Row(52, "Weitere mögliche Parameter") & ":" & vbCr & _
            "cam" & vbTab & "  " & MultiLang_Row(73, "Wählt eine Kamera, entweder anhand des Namens, oder - mit vorangestelltem # - anhand ihrer Nummer") & "." & vbCr & _
            "va" & vbTab & "  " & MultiLang_Row(53, "Gibt den Video-Arbeitsplatz mit dem angegebenen Namen als Empfänger des Alarms vor") & "." & vbCr & _
            "ae" & vbTab & "  " & MultiLang_Row(54, "Gibt die Anzeige-Einheit mit dem angegebenen Namen als Empfänger des Aufschaltauftrags vor") & "." & vbCr & _
            "od" & vbTab & "  " & MultiLang_Row(55, "Übergibt die Objektdaten des gewählten Schutzobjektes") & "." & vbCr & _
            "time" & vbTab & "  " & MultiLang_Row(56, "Setzt den Alarmzeitpunkt (roter Pfeil) auf die angegebene Zeit") & "." & vbCr & _
            "         " & vbTab & "  " & MultiLang_Row(57, "Beispiel: time=06.02.2006 17:45:30") & vbCr & _
            "         " & vbTab & "  " & MultiLang_Row(58, "Mit time=now wird die aktuelle Zeit als Alarmzeit eingesetzt") & "." & vbCr & _
            "timeout" & vbTab & "  " & MultiLang_Row(59, "Zeit [s] nach der spätestens der Versuch der Alarmzustellung abgebrochen wird") & "." & vbCr & _
            "retries" & vbTab & "  " & MultiLang_Row(75, "Anzahl Versuche nach denen der Versuch der Alarmzustellung abgebrochen wird") & "." & vbCr & _
            "nolive" & vbTab & "  " & MultiLang_Row(60, "Keine automatische Live-Aufschaltung bei Annahme des Alarms") & "." & vbCr & _
            "x;y;w;h" & vbTab & "  " & MultiLang_Row(74, "Gibt die Koordinaten des %APPFAMILY%-Fensters vor") & "." & vbCr & _
            "mini" & vbTab & "  " & MultiLang_Row(61, "Startet das Fenster von %APPFAMILY%_%APPCOMPONENT% verkleinert in der Taskleiste") & "." & vbCr & vbCr & _
            MultiLang_Row(62, "Alle Parameter werden durch Semikolon getrennt; daher darf in den Parametern kein ; vorkommen") & "!" & vbCr & _
            MultiLang_Row(63, "Bei Maßnahmentext und Daten können mit \n Zeilenvorschübe, mit \t Tabulatorsprünge definiert werden") & "." & vbCr & vbCr & _
            MultiLang_Row(64, "Bitte nehmen Sie in den nachfolgenden Feldern die Einstellungen vor, mit denen") & vbCr & _
            MultiLang_Row(65, "der %APPFAMILY%_%APPCOMPONENT% die %APPFAMILY% Video-Arbeitsplätze erreichen kann") & ":", vbCr, vbLf)
    End Sub

	Private Sub frmMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' The handler runs only when the event is raised, so the direct call below supplies the
        ' texts before the form is first shown.
        AddHandler AccVbLib.AccVbLib.evLanguage, AddressOf LanguageHandler
        LanguageHandler()
	End Sub

	Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' The text given here is the reason reported to AccVb_Terminate for closing.
        Call AccVb_Terminate("Main window has been closed")
	End Sub

    Private Sub cbConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbConfig.Click
        ' The configuration and host-table buttons pass identical display arguments, so both
        ' windows open the same way.
        AccVbLib.AccVbLib.AccVb_Display(frmConfig, True, -30, -80, False)
    End Sub

	Private Sub cbHostTab_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbHostTab.Click
        AccVbLib.AccVbLib.AccVb_Display(TelveRen.TelveRen.HostTab, True, -30, -80, False)
	End Sub

	''' <summary>
	''' Clicking the logo opens the help document through Common.ShowHelp.
	''' </summary>
	Private Sub pbOemLogo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pbOemLogo.Click
        Call Common.ShowHelp("http://www.vendor.example/KommandoInterpreter.pdf")
	End Sub
End Class
