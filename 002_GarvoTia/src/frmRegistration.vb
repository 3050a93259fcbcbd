' Finds a licence key that matches this machine, checks it, and builds a registration request when
' no valid key is found. Init reads three identities: the hard disk serial through a native DLL,
' the dongle serial, and a per-installation soft ID kept encoded in sid.sec. Check builds the
' system description once and then loops on LoadKey. LoadKey probes key files named after each
' identity, then the clipboard, then the request file, and passes every candidate through
' CheckLicKey. On success CheckLicKey fills the parameter list, option list and option flags that
' the properties and IsOptEnabled expose. Init must run before LoadKey or CheckLicKey, and closing
' or cancelling the dialog ends the application.
Option Compare Binary
Option Strict Off
Option Explicit On
Imports AccVbLib
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Linq
Imports System.Runtime.InteropServices

''' <summary>
''' Inherits the library form, which raises the evLanguage and evDispose events handled further
''' down.
''' </summary>
Friend Class frmRegistration
	Inherits AccVbLib.AccVbForm

    ''' <summary>
    ''' GetSoftId and StoreFileId both use this file name, and the drag-and-drop handler accepts a
    ''' dropped file only when its name ends with it.
    ''' </summary>
    Public Const cnstSidFileName As String = "sid.sec"
	''' <summary>
	''' The same key encodes a new soft ID in CreateNewSoftId and decodes it in GetSoftId. If it
	''' changes, existing sid.sec files no longer decode, GetSoftId writes a fresh ID, and keys
	''' bound to the old SID_ value stop matching.
	''' </summary>
	Private Const cnstSidKey As String = "<SID_ENCRYPTION_KEY>" 'Key zum verschlüsseln im SEC Algorithmus

    ''' <summary>
    ''' Hard disk serial with spaces removed, or empty when reading it failed. It appears in key
    ''' file names and is compared with a supportid that has no prefix.
    ''' </summary>
    Private m_sHdsn As String = ""
    ''' <summary>
    ''' Read once in Init. Timer1_Tick compares fresh dongle readings against this value.
    ''' </summary>
    Private m_sDongle As String = ""
    ''' <summary>
    ''' Decoded soft ID. It is compared with SID_ and FID_ supportids and forms part of those key
    ''' file names.
    ''' </summary>
    Private m_sSoftId As String = ""
    ''' <summary>
    ''' Supportid of the last key accepted by CheckLicKey, empty until then. StoreLicKey builds its
    ''' file name from it, and Timer1_Tick watches the dongle only when it starts with DONGLE_.
    ''' </summary>
    Private m_sSupportId As String = ""
	''' <summary>
	''' CRLF-separated key=value lines of the accepted key. Init creates it empty and CheckLicKey
	''' replaces its content in place.
	''' </summary>
	Private m_oLicenceKey As AccVbLib.cStringList
	''' <summary>
	''' Only the opt= lines of the accepted key, in key order.
	''' </summary>
	Private m_oOptionList As AccVbLib.cStringList
	''' <summary>
	''' Option flags that f_AddOpt2IdxArray sets from each opt= value. Option parsing resets the
	''' array to a single element first, and it stays Nothing until a key gets that far.
	''' </summary>
	Private m_abLicOpts() As Boolean
	''' <summary>
	''' System description as CRLF-separated key=value lines, built once by ReadAppInfo. While it is
	''' empty, CreateAccountRequest does nothing.
	''' </summary>
	Private m_sAppInfo As String = ""
	Private m_sAdditionalAppInfo As String = ""
	''' <summary>
	''' Text supplied through SetAppSpecificTexts, placed between the standard request text and the
	''' system description.
	''' </summary>
	Private m_sAccountRequestHints As String = ""
    ''' <summary>
    ''' Option that an accepted key must contain. Empty means no option is required.
    ''' </summary>
    Private m_sNecessaryOption As String = ""
	''' <summary>
	''' Set only when the key came from a SID_ or FID_ file: the soft ID with underscores shown as
	''' spaces. Every LoadKey call clears it first.
	''' </summary>
	Private m_sLicencedFor As String = ""
	''' <summary>
	''' Application names that a key's application value may carry, with AccVb_AppFamily first. It
	''' stays Nothing until Init, and both LoadKey and CheckLicKey test for that.
	''' </summary>
	Private m_losValidAppNames As List(Of String)

	''' <summary>
	''' Which identity matched the key's supportid in CheckLicKey. IDBY_NOTHING is only the starting
	''' value.
	''' </summary>
	Private Enum eIdentifiedBy
        IDBY_NOTHING
        IDBY_DONGLE
        IDBY_SOFTID
        IDBY_FILEID
        IDBY_HDSN
    End Enum

	''' <summary>
	''' Result of CheckLicKey. Callers accept only LICKEY_OK, and cbRegister_Click maps every other
	''' value to a user message.
	''' </summary>
	Private Enum eLicKeyStatus
		LICKEY_OK
        LICKEY_EMPTY
        LICKEY_NOVALIDKEY
        LICKEY_WRONGAPP
        LICKEY_WRONGKEYVERSION
        LICKEY_WRONGSOFTID
        LICKEY_WRONGFILEID
        LICKEY_WRONGHDSN
        LICKEY_WRONGDONGLE
        LICKEY_NOVALIDIDENT
        LICKEY_WRONGPATH
        LICKEY_EXPIRED
        LICKEY_TOOOLDKEYVERSION
        LICKEY_NECESSARYOPTIONMISSED
    End Enum

	''' <summary>
	''' Prepares the accepted application names, the empty lists and the three identities. The
	''' application is terminated only when there is no dongle, no soft ID, and no usable hard disk
	''' serial.
	''' </summary>
	Friend Sub Init(Optional ByVal sAdditionalAppInfo As String = "", Optional ByVal sNecessaryOption As String = "", Optional ByVal asValidAppNames As String() = Nothing)
		Dim s As String
		Dim sErrorSoftID As String
		Dim oDongle As cDongle
		m_sAdditionalAppInfo = sAdditionalAppInfo
		m_sNecessaryOption = sNecessaryOption
		m_losValidAppNames = New List(Of String)
		' The own family name is always accepted. Extra names are appended as given, and a
		' duplicate only repeats the file lookups in LoadKey.
		m_losValidAppNames.Add(AccVb_AppFamily)
		If Not asValidAppNames Is Nothing Then
			For Each VARIABLE As String In asValidAppNames
				m_losValidAppNames.Add(VARIABLE)
			Next
		End If
		' Lines are separated by CRLF and keys from values by '='. Both lists stay empty until
		' CheckLicKey accepts a key.
		m_oLicenceKey = New cStringList("", vbCrLf, "=")
		m_oOptionList = New cStringList("", vbCrLf, "=")
		s = ""
		sErrorSoftID = ""

        'Lookup the harddisc serial number
        GetHddSerialNumber(m_sHdsn, s)
        m_sHdsn = Replace(m_sHdsn, " ", "")
        If m_sHdsn Is Nothing Then
            m_sHdsn = ""
        End If
		' Any error text from GetHddSerialNumber discards the serial, so a value obtained
		' alongside an error is never used.
		If Len(s) Then
			m_sHdsn = ""
			RegistrationLog("Error while reading Hdsn: " & s)
		End If
		'
		oDongle = New cDongle
		m_sDongle = oDongle.GetSerialNumber()
		'
		m_sSoftId = GetSoftId(sErrorSoftID)
		' Nothing happens while either a dongle or a soft ID is present. Without both, a failed
		' serial read (s filled) or an empty serial gives one of two messages, then termination.
		If Len(m_sDongle) = 0 Then
			If Len(m_sSoftId) = 0 Then
				If Len(s) Then
					If Not AccVb_SilentMode Then
						If Len(sErrorSoftID) Then
							' Blank lines separate the soft ID error from the text that follows
							' it.
							sErrorSoftID = sErrorSoftID & vbCrLf & vbCrLf
						End If
						MsgBox(f_ml.GetText(212, "Fehler beim Ermitteln der Festplatten-Seriennummer:\n ") & s & vbCrLf & vbCrLf & sErrorSoftID & f_ml.GetText(214, "Es wurden auch kein USB-Dongle und keine Soft-ID gefunden.\n\nDie Software kann deshalb auf diesem PC nicht genutzt werden.\nAnwendung wird beendet! "), MsgBoxStyle.Critical, Me.Text)
					End If
					' Termination happens in silent mode too; only the message box is skipped.
					AccVb_Terminate("Error while reading harddisc serial number")
				Else
					If Len(m_sHdsn) = 0 Then
						If Not AccVb_SilentMode Then
							MsgBox(f_ml.GetText(213, "Es konnte keine Festplatten-Seriennummer ermittelt werden.\n ") & sErrorSoftID & f_ml.GetText(214, "Es wurden auch kein USB-Dongle und keine Soft-ID gefunden.\n\nDie Software kann deshalb auf diesem PC nicht genutzt werden.\nAnwendung wird beendet! "), MsgBoxStyle.Critical, Me.Text)
						End If
						AccVb_Terminate("No hardisc serial number available")
					End If
				End If
			End If
		End If
		pbOemLogo.Image = AccVb_OemLogo
	End Sub

	''' <summary>
	''' After storing the hints, Me_evLanguage retranslates the form and rebuilds the request text,
	''' so the new hints appear in it straight away.
	''' </summary>
	Friend Sub SetAppSpecificTexts(ByVal sWelcomeSlogan As String, ByVal sAccountRequestHints As String)
		labWelcome.Text = sWelcomeSlogan
		m_sAccountRequestHints = sAccountRequestHints
		Me_evLanguage()
	End Sub

	''' <summary>
	''' The static flag makes a nested call return at once while a check is still running. The flag
	''' is cleared afterwards, so a later call runs again.
	''' </summary>
	Friend Sub Check()
		Static bStatic As Boolean = False
		If Not bStatic Then
			bStatic = True
			Try
				' ReadAppInfo must come first, because CreateAccountRequest produces nothing while
				' m_sAppInfo is empty.
				ReadAppInfo()
				TryLoadLicKeyFile()
			Catch ex As Exception
				If Not AccVb_SilentMode Then
					MsgBox("Exception in frmRegistration.Check: " & ex.ToString)
				End If
			End Try
			bStatic = False
		End If
	End Sub

	''' <summary>
	''' Runs only while m_sAppInfo is empty. Each group of system queries has its own Try, so a
	''' failure puts the exception text into that value instead of aborting the whole description.
	''' </summary>
	Private Sub ReadAppInfo()
		Dim oSb As System.Text.StringBuilder
		Dim sMsiExecVersion As String
		Dim sProcessorType As String
        Dim uAvailableMemory As ULong
        Dim si As AccVbLib.Win32.SYSTEM_INFO
        Dim i32PageSize As Int32
        Dim i32AllocationGranularity As Int32
        Dim i32NumberOfProcessors As Int32
        Dim sOsFullName As String
        Dim sOsPlatform As String
        Dim sOsVersion As String
        Dim sDotNetVersion As String
        Dim sIpV4Addresses As String
        If Len(m_sAppInfo) = 0 Then
            oSb = New System.Text.StringBuilder
            uAvailableMemory = 0
            i32PageSize = 0
            i32AllocationGranularity = 0
            i32NumberOfProcessors = 0
			Try
				' If this block throws, the processor count, page size and granularity stay 0 and
				' ram reports 0.
				AccVbLib.Win32.GetSystemInfo(si)
                sMsiExecVersion = AccVb_RegGetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Internet Explorer", "Version")
                ' Written in the form type:mask(oemid), for example "586:1(0)".
                sProcessorType = si.dwProcessorType & ":" & si.dwActiveProcessorMask.ToString & "(" & si.dwOemID & ")"
                uAvailableMemory = My.Computer.Info.AvailablePhysicalMemory
                i32PageSize = si.dwPageSize
                i32AllocationGranularity = si.dwAllocationGranularity
                i32NumberOfProcessors = si.dwNumberOfProcessors
            Catch ex As Exception
                sMsiExecVersion = "No sysinfo available: " & ex.ToString
                sProcessorType = "No sysinfo available: " & ex.ToString
            End Try
            Try
                sOsFullName = My.Computer.Info.OSFullName
            Catch ex As Exception
                sOsFullName = "No OS name available: " & ex.ToString
            End Try
            Try
                sOsPlatform = My.Computer.Info.OSPlatform
                sOsVersion = My.Computer.Info.OSVersion
                sDotNetVersion = System.Runtime.InteropServices.RuntimeInformation.FrameworkDescription
            Catch ex As Exception
                sOsPlatform = "No OS platform available: " & ex.ToString
                sOsVersion = "No OS version available: " & ex.ToString
                sDotNetVersion = "No .NET version available: " & ex.ToString
            End Try
            sIpV4Addresses = ""
            Try
                ' Only IPv4 addresses of the local host are collected, joined with ", ".
                For Each n As System.Net.IPAddress In System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName())
                    If n.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                        If Len(sIpV4Addresses) Then
                            sIpV4Addresses &= ", "
                        End If
                        sIpV4Addresses = sIpV4Addresses & n.ToString
                    End If
                Next
            Catch ex As Exception
                sIpV4Addresses = "No IPv4 addresses available on this system: " & ex.ToString
            End Try
            ' A necessaryopt line appears only when Init was given a required option.
            If Len(m_sNecessaryOption) Then
				oSb.Append("necessaryopt=" & m_sNecessaryOption & vbCrLf)
			End If
			oSb.Append("application=" & AccVb_AppFamily & vbCrLf)
			oSb.Append("component=" & AccVb_AppComponent & vbCrLf)
			oSb.Append("exename=" & AccVb_ExeName & vbCrLf)
			oSb.Append("appbits=" & AccVb_GetAppBits() & vbCrLf)
            oSb.Append("appversion=" & My.Application.Info.Version.ToString() & vbCrLf)
            oSb.Append("fileversion=" & System.Diagnostics.FileVersionInfo.GetVersionInfo(Application.ExecutablePath).FileVersion & vbCrLf)
            oSb.Append("productversion=" & Application.ProductVersion & vbCrLf)
			oSb.Append("keyversion=" & f_sLicKeyVersion & vbCrLf)
			oSb.Append("distributor=" & f_sDistributor & vbCrLf)
            oSb.Append("appinstallpath=" & My.Application.Info.DirectoryPath & vbCrLf)
            ' Repeats the application directory under installpath. CheckLicKey rejects a key whose
            ' installpath is neither "ALL" nor this directory, compared without case.
            oSb.Append("installpath=" & My.Application.Info.DirectoryPath & vbCrLf)
			oSb.Append("systempath=" & Environment.SystemDirectory & vbCrLf)
			oSb.Append("hostname=" & Environment.MachineName & vbCrLf)
			oSb.Append("localip=" & sIpV4Addresses & vbCrLf)
			' All three identities are listed, so the key issuer can bind the key to any one of
			' them.
			oSb.Append("hdsn=" & m_sHdsn & vbCrLf)
			oSb.Append("sid=" & m_sSoftId & vbCrLf)
			oSb.Append("dongle=" & m_sDongle & vbCrLf)
			oSb.Append("monitors=" & CStr(AccVb_RealMonitors) & vbCrLf)
            oSb.Append("resolution=" & CStr(Screen.PrimaryScreen.Bounds.Width) & "x" & CStr(Screen.PrimaryScreen.Bounds.Height) & vbCrLf)
            oSb.Append("os=" & sOsFullName & vbCrLf)
            oSb.Append("osbits=" & CStr(AccVb_GetOsBits) & vbCrLf)
            oSb.Append("osplatform=" & sOsPlatform & vbCrLf)
            oSb.Append("osversion=" & sOsVersion & vbCrLf)
            oSb.Append(".NETversion=" & sDotNetVersion & vbCrLf)
            oSb.Append("msiever=" & sMsiExecVersion & vbCrLf)
            oSb.Append("processors=" & CStr(i32NumberOfProcessors) & vbCrLf)
            oSb.Append("cputype=" & sProcessorType & vbCrLf)
            ' Bytes converted to MByte: 8589934592 / 1024 / 1024 = 8192. "/" yields a Double, so
            ' fractional values can appear.
            oSb.Append("ram=" & (uAvailableMemory / 1024 / 1024) & " MByte" & vbCrLf)
            oSb.Append("pagesize=" & CStr(i32PageSize) & vbCrLf)
            oSb.Append("granularity=" & CStr(i32AllocationGranularity) & vbCrLf)
            ' Appended exactly as passed to Init, with no separator added.
            oSb.Append(m_sAdditionalAppInfo)
            m_sAppInfo = oSb.ToString
        End If
    End Sub

    ''' <summary>
    ''' Repeats until LoadKey succeeds. Each failure regenerates the request and shows the dialog
    ''' modally. cbRegister_Click hides the dialog, which returns here for another attempt; Cancel
    ''' and closing the window terminate the application instead.
    ''' </summary>
    Private Sub TryLoadLicKeyFile()
		Dim sLicKey As String
		Dim bLicKeyFileLoaded As Boolean
		sLicKey = ""
		Try
			bLicKeyFileLoaded = False
			Do
				' False, True: probe the stored key files, then the clipboard, then the request
				' file.
				bLicKeyFileLoaded = LoadKey(False, True)
				If bLicKeyFileLoaded Then
					f_RegistrationOK()
				Else
					CreateAccountRequest(True)
					' Under Mono a showing that begins with the last one's result ends with FormClosed (program end).
					Me.DialogResult = System.Windows.Forms.DialogResult.None
					ShowDialog()
				End If
			Loop Until bLicKeyFileLoaded
		Catch ex As Exception
			AccVb_AppError(Me.Name, "Exception in frmRegistration.TryLoadLicKeyFile(" & sLicKey & "): " & ex.ToString)
		End Try
	End Sub

	''' <summary>
	''' Single-line form of the system description. "a=1" CRLF "b=2" CRLF becomes "a=1" TAB "b=2"
	''' TAB.
	''' </summary>
	Friend ReadOnly Property AppInfo() As String
		Get
			AppInfo = Replace(m_sAppInfo, vbCrLf, vbTab)
		End Get
	End Property

	''' <summary>
	''' Looks the index up in the flags filled by the last CheckLicKey that reached option parsing.
	''' </summary>
	Friend Function IsOptEnabled(ByVal i32OptIdx As Integer) As Boolean
		IsOptEnabled = GarvoTia.f_IsOptEnabled(i32OptIdx, m_abLicOpts)
	End Function

	''' <summary>
	''' Returns the live list rather than a snapshot. CheckLicKey rewrites its content through
	''' sList, so references held elsewhere stay current.
	''' </summary>
	Friend ReadOnly Property Options() As AccVbLib.cStringList
		Get
			Options = m_oOptionList
		End Get
	End Property

	''' <summary>
	''' Returns the same live object that CheckLicKey refills, so earlier references see the new
	''' key.
	''' </summary>
	Friend ReadOnly Property LicenceKey() As AccVbLib.cStringList
		Get
			LicenceKey = m_oLicenceKey
		End Get
	End Property

	Friend ReadOnly Property LicencedFor As String
        Get
            Return m_sLicencedFor
        End Get
    End Property

    ''' <summary>
    ''' Returns False instead of failing when Init has not created the list yet.
    ''' </summary>
    Friend Function ExistParamValue(ByRef sParamName As String) As Boolean
        If m_oLicenceKey Is Nothing Then
            ExistParamValue = False
        Else
            ExistParamValue = m_oLicenceKey.ExistValue(sParamName)
        End If
	End Function

	''' <summary>
	''' Returns "" for a missing parameter and also before Init.
	''' </summary>
	Friend Function GetParamValue(ByRef sParamName As String) As String
		If m_oLicenceKey Is Nothing Then
			GetParamValue = ""
		Else
			GetParamValue = m_oLicenceKey.GetValue(sParamName, "")
		End If
	End Function

    ''' <summary>
    ''' Unlike GetParamValue, returns Nothing before Init.
    ''' </summary>
    Friend Function GetParamList() As AccVbLib.cStringList
        Return m_oLicenceKey
    End Function

    ''' <summary>
    ''' True as soon as Init has created the list, even when the key holds no opt= lines.
    ''' </summary>
    Friend ReadOnly Property HasOptions() As Boolean
        Get
            HasOptions = Not IsNothing(m_oOptionList)
        End Get
    End Property

    ''' <summary>
    ''' Builds the request from the translated standard text, the application hints and the system
    ''' description. It goes to the clipboard, to tbAccountRequest, and to the request file in the
    ''' current directory.
    ''' </summary>
    Friend Sub CreateAccountRequest(ByVal bToClipboard As Boolean)
		Dim sText As String
		If Len(m_sAppInfo) Then
			sText = f_ml.GetText(203, "Freischaltantrag\n\nBitte senden Sie die folgenden Daten per E-Mail an reg@vendor.example. Darin enthalten sind verschiedene technische Informationen zu Ihrem PC: Festplatten-Seriennummer, Betriebssystem-Version, Anzahl Monitore u.s.w..\n\nMit dem Versenden dieser Daten erklären Sie sich einverstanden, dass wir diese Daten speichern, damit wir Ihre Lizenz verwalten und Ihnen optimale technische Unterstützung bieten können.\n\n") _
						  & m_sAccountRequestHints & vbLf _
						  & m_sAppInfo
			' The standard text and hints use LF, while the description uses CRLF. Normalizing
			' gives one consistent line-break style.
			sText = AccVb_NormalizeLineBreaks(sText, vbCrLf)
			AccVb_SetClipboardText(sText, True)
			tbAccountRequest.Text = sText
			AccVb_StoreStringIntoFile(sText, f_ml.GetRow(493, "FreischaltAntrag.txt"))
		End If
	End Sub

	''' <summary>
	''' Returns True when a valid key was found. Sources are tried in order: stored key files
	''' (unless bNewKey), the clipboard, and the request file (only when bFromFile). A key from
	''' either of the last two is written to a key file.
	''' </summary>
	Friend Function LoadKey(Optional ByVal bNewKey As Boolean = False, Optional ByVal bFromFile As Boolean = False) As Boolean

        ' Before Init the name list is Nothing, so the file loop below cannot run normally; this
        ' is only reported.
        If m_losValidAppNames Is Nothing Then
            'Init has not been called
            AccVb_AppError("LAUM.Registration", "LoadKey was called before Init")
        End If
        m_sLicencedFor = ""

        Dim bLicStatusOk As Boolean
        bLicStatusOk = False
        Dim sLicKey As String
        sLicKey = ""
        Dim sFilePath As String
        Dim sValidAppName As String
        ' With bNewKey set, stored files are skipped, so only the clipboard or request file can
        ' supply the key, and any accepted key is stored.
        If Not bNewKey Then
            If Not IO.Directory.Exists(f_sBasePath) Then
                RegistrationLog("Directory '" & f_sBasePath & "' not found!")
            Else
                ' For each accepted application name, four names are probed in turn: DONGLE_,
                ' SID_, FID_ and the bare hard disk serial. The first accepted file ends the
                ' search. For family "App" and dongle "1234", the first probe is f_sBasePath &
                ' "App.DONGLE_1234.acc".
                For Each sValidAppName In m_losValidAppNames
                    'First try dongleid (identified by dongle)
                    sFilePath = f_sBasePath & sValidAppName & ".DONGLE_" & m_sDongle & ".acc"
                    If IO.File.Exists(sFilePath) Then
                        If Not bLicStatusOk Then
                            sLicKey = AccVb_LoadStringFromFile(sFilePath, True)
                            If eLicKeyStatus.LICKEY_OK = CheckLicKey(sLicKey, "Account file " & sFilePath) Then
                                bLicStatusOk = True
                            End If
                        End If
                    End If
                    'then try sid (identified by installation / machine)
                    If bLicStatusOk Then GoTo checking_finished
                    sFilePath = f_sBasePath & sValidAppName & ".SID_" & m_sSoftId & ".acc"
                    If IO.File.Exists(sFilePath) Then
                        If Not bLicStatusOk Then
                            sLicKey = AccVb_LoadStringFromFile(sFilePath, True)
                            If eLicKeyStatus.LICKEY_OK = CheckLicKey(sLicKey, "Account file " & sFilePath) Then
                                ' Only keys bound to the soft ID set LicencedFor.
                                m_sLicencedFor = Replace(m_sSoftId, "_", " ")
                                bLicStatusOk = True
                            End If
                        End If
                    End If
                    'then try old fid (migration identified by installation / machine) for cross platform compatibility
                    If bLicStatusOk Then GoTo checking_finished
                    sFilePath = f_sBasePath & sValidAppName & ".FID_" & m_sSoftId & ".acc"
                    If IO.File.Exists(sFilePath) Then
                        If Not bLicStatusOk Then
                            sLicKey = AccVb_LoadStringFromFile(sFilePath, True)
                            If eLicKeyStatus.LICKEY_OK = CheckLicKey(sLicKey, "Account file " & sFilePath) Then
                                m_sLicencedFor = Replace(m_sSoftId, "_", " ")
                                bLicStatusOk = True
                            End If
                        End If
                    End If
                    'Last try hdsn (identified by hardisc serial number)
                    If bLicStatusOk Then GoTo checking_finished
                    ' Hard disk keys carry no prefix. A serial "ABC" gives "App.ABC.acc", which
                    ' matches what StoreLicKey writes for a supportid of "ABC".
                    sFilePath = f_sBasePath & sValidAppName & "." & m_sHdsn & ".acc"
                    If IO.File.Exists(sFilePath) Then
                        If Not bLicStatusOk Then
                            sLicKey = AccVb_LoadStringFromFile(sFilePath, True)
                            If eLicKeyStatus.LICKEY_OK = CheckLicKey(sLicKey, "Account file " & sFilePath) Then
                                bLicStatusOk = True
                            End If
                        End If
                    End If
                    If bLicStatusOk Then GoTo checking_finished
                Next
            End If
        End If
        'At the end try the clipboard
checking_finished:
        ' The clipboard must hold hex text. It is turned into bytes and read as Windows-1252; when
        ' the conversion yields Nothing, this source is skipped.
        If Not bLicStatusOk Then
            Dim sBytes() As Byte
            sBytes = AccVb_Hex2aByte(AccVb_GetClipboardText(), False)
            If Not sBytes Is Nothing Then
                sLicKey = System.Text.Encoding.GetEncoding(1252).GetString(sBytes)
                If eLicKeyStatus.LICKEY_OK = CheckLicKey(sLicKey, "From clipboard") Then
                    bLicStatusOk = True
                    ' Marks the key as new so that it is written to a key file below.
                    bNewKey = True
                End If
            End If
        End If

        If Not bLicStatusOk Then
            ' A key saved under the request file name is also accepted. Its raw bytes are read as
            ' Windows-1252.
            If bFromFile Then
                Dim sFilePath2 As String
                sFilePath2 = f_ml.GetRow(493, "FreischaltAntrag.txt ")
                If Len(sFilePath2) Then
                    If IO.File.Exists(sFilePath2) Then
                        sLicKey = System.Text.Encoding.GetEncoding(1252).GetString(AccVb_FileRead(sFilePath2, True))
                        If eLicKeyStatus.LICKEY_OK = CheckLicKey(sLicKey, "From file " & sFilePath2) Then
                            bLicStatusOk = True
                            bNewKey = True
                        End If
                    End If
                End If
            End If
        End If

        ' Only keys from the clipboard or request file are stored, with a congratulation message;
        ' keys already in key files are not rewritten.
        If bLicStatusOk Then
            If bNewKey Then
                'store the new license key in a new file
                StoreLicKey(sLicKey, True)
            End If
        End If

        LoadKey = bLicStatusOk
	End Function

	''' <summary>
	''' Adopts a sid.sec from elsewhere: copies it over the local one, reloads the soft ID, rewrites
	''' the fid and sid entries of the description, and refreshes the request. It does not run
	''' LoadKey again, so the loaded key and m_sSupportId stay as they were.
	''' </summary>
	Friend Sub StoreFileId(ByVal sSrcPath As String)
        Dim sSidDir As String
        Dim sDestPath As String
        Dim sError As String
        ' Same folder that GetSoftId reads: Acc under the common application data folder.
        sSidDir = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Acc\"
        Try
            If Not IO.Directory.Exists(sSidDir) Then
                IO.Directory.CreateDirectory(sSidDir)
            End If
        Catch ex As Exception
            LogMgr.LogMsg(Me, "frmRegistration.StoreFileId.CreateDirectory '" & sSidDir & "' ends with exeption " & ex.ToString, cLogMgr.eLogTopicStati.LOG_ERR)
        End Try
        sDestPath = sSidDir & cnstSidFileName
        Try
            ' The copy overwrites an existing file. A failure is only logged, and GetSoftId then
            ' reads whatever file is there, creating a new one if none exists.
            IO.File.Copy(sSrcPath, sDestPath, True)
        Catch ex As Exception
            LogMgr.LogMsg(Me, "frmRegistration.StoreFileId.File.Copy '" & sSrcPath & "' -> '" & sDestPath & "' ends with exeption " & ex.ToString, cLogMgr.eLogTopicStati.LOG_ERR)
        End Try

        sError = ""
        m_sSoftId = GetSoftId(sError)
        ' The description is parsed as key=value lines so that both entries can be changed and
        ' written back as text.
        Using oLAUMI As AccVbLib.cStringList = New AccVbLib.cStringList(m_sAppInfo, vbCrLf, "=")
            oLAUMI.SetValue("fid", m_sSoftId)
            oLAUMI.SetValue("sid", m_sSoftId)
            m_sAppInfo = oLAUMI.sList
        End Using

        CreateAccountRequest(True)
    End Sub

    ''' <summary>
    ''' On a language change, retranslates the controls, title and welcome line, and rebuilds the
    ''' request text in the new language.
    ''' </summary>
    Private Sub Me_evLanguage() Handles Me.evLanguage
        f_ml.Translate(MyBase.Controls, ToolTip1)
        Me.Text = " " & AccVb_AppFamily & " " & f_ml.GetRow(198, "registrieren und freischalten")
        labWelcome.Text = f_ml.GetText(3, "Herzlich willkommen bei") & vbCr & AccVb_AppFamily & " - " & AccVb_AppComponent
        CreateAccountRequest(False)
    End Sub

    Private Sub frmRegistration_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Resize
        Dim hdc As IntPtr
        hdc = AccVbLib.Win32.GetDC(Me.Handle)
        AccVbLib.Win32.ReleaseDC(Me.Handle, hdc)
    End Sub

    ''' <summary>
    ''' Any close ends the application unless an emergency close is already under way. That is why
    ''' the dialog must be hidden rather than closed for the TryLoadLicKeyFile loop to continue.
    ''' </summary>
    Private Sub frmRegistration_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        LogMgr.LogMsg(Me, "Registration.frmRegistration_FormClosed", cLogMgr.eLogTopicStati.LOG_DEBUG)
        If AccVb_AppStatus() <> APPSTATUS.APP_EMERGENCY_CLOSING Then AccVb_Terminate("Close Button in Registration Dialog")
    End Sub

	''' <summary>
	''' Disposes both lists that Init created.
	''' </summary>
	Private Sub frmRegistration_evDispose(ByVal bDisposing As Boolean) Handles Me.evDispose
		cObjectMgr.DisposeObj(Of cStringList)(m_oLicenceKey)
		cObjectMgr.DisposeObj(Of cStringList)(m_oOptionList)
	End Sub

	''' <summary>
	''' Acts only when the accepted key is bound to a dongle. A different or missing serial raises a
	''' warning.
	''' </summary>
	Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
		Static bStatic As Boolean = False
		Dim oDongle As cDongle
		If m_sSupportId.StartsWith("DONGLE_") Then
			oDongle = New cDongle
			If m_sDongle <> oDongle.GetSerialNumber() Then
				' Ticks can keep firing while the modal box is open, so the static flag stops a
				' second box from stacking on the first.
				If Not bStatic Then
					bStatic = True
					MsgBox(f_ml.GetText(95, "ACHTUNG: Dongle wurde entfernt.\nDamit ist der weitere Betrieb dieser Software nicht mehr gewährleistet.\n\nBitte stecken Sie den Dongle wieder in den PC!"), MsgBoxStyle.Critical, Me.Text)
					bStatic = False
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Ends the application unless an emergency close is already running.
	''' </summary>
	Private Sub cbCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbCancel.Click
		LogMgr.LogMsg(Me, "Registration.cbCancel_Click", cLogMgr.eLogTopicStati.LOG_DEBUG)
        If AccVb_AppStatus() <> APPSTATUS.APP_EMERGENCY_CLOSING Then
            AccVb_Terminate("Cancel Button in Registration Dialog")
        End If
    End Sub

	Private Sub cbCreateAccountRequest_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbCreateAccountRequest.Click
		CreateAccountRequest(True)
	End Sub

	''' <summary>
	''' Reads a hex-encoded key from the clipboard and checks it. Each failure shows a matching
	''' message, and LICKEY_OK stores the key. The dialog is then hidden in every case, so
	''' TryLoadLicKeyFile calls LoadKey again, which finds a newly stored file.
	''' </summary>
	Private Sub cbRegister_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbRegister.Click
		On Error GoTo ErrorHandler
		Dim sLicKey As String
        sLicKey = ""
        Dim eLicKeyStatus As eLicKeyStatus
		Dim sBytes() As Byte
        Dim enc As System.Text.Encoding
		' Stays LICKEY_EMPTY when the clipboard holds no text, which gives the "no valid key"
		' message.
		eLicKeyStatus = eLicKeyStatus.LICKEY_EMPTY
		If My.Computer.Clipboard.ContainsText = True Then
			' If the conversion yields Nothing, GetString throws. The error handler reports it and
			' Resume Next continues with sLicKey still "", so CheckLicKey returns LICKEY_EMPTY.
			sBytes = AccVbLib.AccVbLib.AccVb_Hex2aByte(My.Computer.Clipboard.GetText(), True)
            enc = System.Text.Encoding.GetEncoding(1252)
            sLicKey = enc.GetString(sBytes)
            eLicKeyStatus = CheckLicKey(sLicKey, "Register from clipboard")
		End If
		Select Case eLicKeyStatus
            Case eLicKeyStatus.LICKEY_EMPTY, eLicKeyStatus.LICKEY_NOVALIDKEY
                RegErrMsg(f_ml.GetRow(208, "Kein gültiger Schlüssel!"))
            Case eLicKeyStatus.LICKEY_WRONGAPP
                RegErrMsg(f_ml.GetRow(207, "Schlüssel gilt nicht für diese Anwendung!"))
            Case eLicKeyStatus.LICKEY_WRONGKEYVERSION
                RegErrMsg(f_ml.GetRow(219, "Falsche Schlüsselversion für diese Anwendungsversion!"))
            Case eLicKeyStatus.LICKEY_WRONGHDSN
                RegErrMsg(f_ml.GetRow(206, "Falsche Festplatten-Seriennummer!"))
            Case eLicKeyStatus.LICKEY_WRONGFILEID, eLicKeyStatus.LICKEY_WRONGSOFTID
                RegErrMsg(f_ml.GetRow(221, "Falsche Support-ID!"))
            Case eLicKeyStatus.LICKEY_WRONGDONGLE
                RegErrMsg(f_ml.GetRow(218, "Falsche Dongle-ID!"))
            Case eLicKeyStatus.LICKEY_NOVALIDIDENT
                RegErrMsg(f_ml.GetRow(216, "Keine gültige Identifikation verfügbar!"))
            Case eLicKeyStatus.LICKEY_WRONGPATH
                RegErrMsg(f_ml.GetRow(205, "Unzulässiger Installationspfad!"))
            Case eLicKeyStatus.LICKEY_EXPIRED
                RegErrMsg(f_ml.GetRow(204, "Ablaufdatum der Lizenz überschritten!"))
            Case eLicKeyStatus.LICKEY_TOOOLDKEYVERSION
                RegErrMsg(f_ml.GetRow(217, "Version des Lizenzschlüssels ist zu alt!"))
            Case eLicKeyStatus.LICKEY_NECESSARYOPTIONMISSED
                RegErrMsg(f_ml.GetRow(494, "Folgende Option wird zum Start dieser Anwendungskomponente noch benötigt:") & vbCr & m_sNecessaryOption)
            Case eLicKeyStatus.LICKEY_OK
                ' StoreLicKey takes its file name from m_sSupportId, which the successful
                ' CheckLicKey just set.
                StoreLicKey(sLicKey)
            Case Else
                AccVb_AppError(Me.Name, "cbRegister.Click: Invalid LicKeyStatus=" & eLicKeyStatus)
        End Select
        ' Hide, not Close: FormClosed would terminate the application.
        Me.Hide()
        Exit Sub

ErrorHandler:
        Select Case Err.Number
            Case Else
                AccVb_AppError(Me.Name, "Unexpected error in module frmRegistration.cbRegister_Click():" & vbCr _
                     & "Error No. " & Err.Number & ":" & Err.Description)
        End Select
        ' Continues after the failing statement, so the status mapping and Hide still run.
        Resume Next
    End Sub

    Private Sub tbAccountRequest_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles tbAccountRequest.DragOver
        ' Accepts any drop effect, so files can be dropped onto the request text box.
        e.Effect = DragDropEffects.All
    End Sub

    Private Sub tbAccountRequest_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles tbAccountRequest.DragDrop

        Try
            Dim asDragedFiles As List(Of String) = AccVb_GetMultipleFilesFromDroppedData(e.Data)
            If asDragedFiles Is Nothing OrElse asDragedFiles.Count = 0 Then
                'do nothing
            Else
                For Each sFile As String In asDragedFiles
                    ' Only the first dropped file whose name ends with sid.sec, compared with
                    ' case, is used.
                    If sFile.EndsWith(cnstSidFileName) Then
                        StoreFileId(sFile)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            LogMgr.LogMsg(Me, "frmRegistration.tbAccountRequest_DragDrop: " & ex.ToString, cLogMgr.eLogTopicStati.LOG_ERR)
        End Try

    End Sub

    ''' <summary>
    ''' Checks run in this order: empty text, integrity, application name, key version, supportid
    ''' present, identity, minimum version, install path, expiration, required option. The first
    ''' failure is logged with sSrc and returned. Only a key that passes every check updates
    ''' m_sSupportId and removes the log and request files.
    ''' </summary>
    Private Function CheckLicKey(ByVal sKey As String, ByVal sSrc As String) As eLicKeyStatus
		Dim oSec As cSEC
		Dim oLAUMI As cStringList
		Dim sApp As String
        Dim bValidAppFound As Boolean
        Dim sIdTemp As String
		Dim eIdentifiedBy As eIdentifiedBy
		Dim i32YearFromKey As Integer
		Dim i32MonthFromKey As Integer
		Dim i32CurYear As Integer
		Dim i32CurMonth As Integer
        Dim i32OptSt As Integer
        Dim sMsg As String

        If Len(sKey) = 0 Then
            sMsg = sSrc & Chr(9) & "empty!"
            RegistrationLog(sMsg)
            CheckLicKey = eLicKeyStatus.LICKEY_EMPTY
            Exit Function
        End If

        ' Integrity check with the application key. A failed Decode is logged as a checksum error.
        oSec = New cSEC(f_sAppKey)
        If Not oSec.Decode(sKey, False) Then
            cObjectMgr.DisposeObj(Of cSEC)(oSec)
            sMsg = sSrc & Chr(9) & "no valid key: checksum error!"
            RegistrationLog(sMsg)
            CheckLicKey = eLicKeyStatus.LICKEY_NOVALIDKEY
            Exit Function
        End If
        cObjectMgr.DisposeObj(Of cSEC)(oSec)

        ' The key text is read as CRLF-separated key=value lines.
        oLAUMI = New cStringList(sKey, vbCrLf, "=")

        'Sanity check: Is this key issued for my specific kind and version of application?
        sApp = oLAUMI.GetValue("application", "")
        '
        bValidAppFound = False
        If m_losValidAppNames Is Nothing Then
            'Init has not been called
            AccVb_AppError("LAUM.Registration", "CheckLicKey was called before Init")
        End If
        ' Exact, case-sensitive match (Option Compare Binary) against the accepted names.
        For Each sValidAppName As String In m_losValidAppNames
            If sValidAppName = sApp Then
                bValidAppFound = True
                Exit For
            End If
        Next
        If Not bValidAppFound Then
            sMsg = sSrc & Chr(9) & "wrong application: keyapp=" & oLAUMI.GetValue("application", "") & " myapp=" & AccVb_AppFamily
            RegistrationLog(sMsg)
            cObjectMgr.DisposeObj(Of cStringList)(oLAUMI)
            CheckLicKey = eLicKeyStatus.LICKEY_WRONGAPP
            Exit Function
        End If

        ' The key version must equal f_sLicKeyVersion exactly; there is no range.
        If oLAUMI.GetValue("keyversion", "") <> f_sLicKeyVersion Then
			sMsg = sSrc & Chr(9) & "wrong keyversion: lickeyversion=" & oLAUMI.GetValue("keyversion", "") & " appkeyversion=" & f_sLicKeyVersion
			RegistrationLog(sMsg)
			cObjectMgr.DisposeObj(Of cStringList)(oLAUMI)
			CheckLicKey = eLicKeyStatus.LICKEY_WRONGKEYVERSION
			Exit Function
		End If

        'Check for a valid identifier
        sIdTemp = oLAUMI.GetValue("supportid", "")
		If Len(sIdTemp) = 0 Then
			sMsg = sSrc & Chr(9) & "no valid identification (Support-ID or HD-S/N) for licence key is available!"
			RegistrationLog(sMsg)
			cObjectMgr.DisposeObj(Of cStringList)(oLAUMI)
			CheckLicKey = eLicKeyStatus.LICKEY_NOVALIDIDENT
			Exit Function
        End If

        'Is the key issued for my unique installation?
        'First try dongleid (identified by dongle)
        'then try sid (identified by installation / machine)
        'then try old fid (migration identified by installation / machine) for cross platform compatibility
        'Last try Hard disc serial number
        eIdentifiedBy = eIdentifiedBy.IDBY_NOTHING
        ' The prefix alone decides which identity is compared. A prefixed value that does not
        ' match is rejected at once, without trying another identity. For example, "SID_abc" with
        ' soft ID "abc" yields IDBY_SOFTID, and "XYZ" without a prefix is compared with the hard
        ' disk serial.
        If sIdTemp.StartsWith("DONGLE_") Then
            If sIdTemp = "DONGLE_" & m_sDongle Then
                eIdentifiedBy = eIdentifiedBy.IDBY_DONGLE
            Else
                sMsg = sSrc & Chr(9) & "wrong dongle id: dongle_key=" & Mid(sIdTemp, Len("DONGLE_")) & " dongle_app=" & m_sDongle
                RegistrationLog(sMsg)
                cObjectMgr.DisposeObj(Of cStringList)(oLAUMI)
                CheckLicKey = eLicKeyStatus.LICKEY_WRONGDONGLE
                Exit Function
            End If
        ElseIf sIdTemp.StartsWith("SID_") Then
            If sIdTemp = "SID_" & m_sSoftId Then
                eIdentifiedBy = eIdentifiedBy.IDBY_SOFTID
            Else
                sMsg = sSrc & Chr(9) & "wrong soft id: sid_key=" & Mid(sIdTemp, Len("SID_")) & " sid_app=" & m_sSoftId
                RegistrationLog(sMsg)
                cObjectMgr.DisposeObj(Of cStringList)(oLAUMI)
                CheckLicKey = eLicKeyStatus.LICKEY_WRONGSOFTID
                Exit Function
            End If
        ElseIf sIdTemp.StartsWith("FID_") Then
            If sIdTemp = "FID_" & m_sSoftId Then
                eIdentifiedBy = eIdentifiedBy.IDBY_FILEID
            Else
                sMsg = sSrc & Chr(9) & "wrong file id: fid_key=" & Mid(sIdTemp, Len("FID_")) & " fid_app=" & m_sSoftId
                RegistrationLog(sMsg)
                cObjectMgr.DisposeObj(Of cStringList)(oLAUMI)
                CheckLicKey = eLicKeyStatus.LICKEY_WRONGFILEID
                Exit Function
            End If
        Else
            If sIdTemp = m_sHdsn Then
                eIdentifiedBy = eIdentifiedBy.IDBY_HDSN
            Else
                sMsg = sSrc & Chr(9) & "wrong harddisc serial number: hdsn_key=" & sIdTemp & " hdsn_app=" & m_sHdsn
                RegistrationLog(sMsg)
                cObjectMgr.DisposeObj(Of cStringList)(oLAUMI)
                CheckLicKey = eLicKeyStatus.LICKEY_WRONGHDSN
                Exit Function
            End If
        End If
        If eIdentifiedBy = eIdentifiedBy.IDBY_NOTHING Then
            sMsg = sSrc & Chr(9) & "no valid identification for licence key is available!"
            RegistrationLog(sMsg)
            cObjectMgr.DisposeObj(Of cStringList)(oLAUMI)
            CheckLicKey = eLicKeyStatus.LICKEY_NOVALIDIDENT
            Exit Function
        End If

        'Check, if licence key is created for an actual or for a too old version (only for serious licence key version)
        If 0 <> Len(f_sMinVerLicKey) Then
            If Not AccVb_CheckVersion(oLAUMI.GetValue("appversion", ""), f_sMinVerLicKey, 4) Then
				sMsg = sSrc & Chr(9) & "too old licence key: appversion=" & oLAUMI.GetValue("appversion", "") & " minversion=" & f_sMinVerLicKey
				RegistrationLog(sMsg)
				cObjectMgr.DisposeObj(Of cStringList)(oLAUMI)
				CheckLicKey = eLicKeyStatus.LICKEY_TOOOLDKEYVERSION
				Exit Function
			End If
		End If

        'Is the key issued for my unique installation?
		If (oLAUMI.GetValue("installpath", "") <> "ALL") And (LCase(oLAUMI.GetValue("installpath", "")) <> LCase(My.Application.Info.DirectoryPath)) Then
			sMsg = sSrc & Chr(9) & "wrong install path: keypath=" & oLAUMI.GetValue("installpath", "") & " mypath=" & My.Application.Info.DirectoryPath
            RegistrationLog(sMsg)
			cObjectMgr.DisposeObj(Of cStringList)(oLAUMI)
			CheckLicKey = eLicKeyStatus.LICKEY_WRONGPATH
			Exit Function
		End If

        'License valid?
        'Check of Expirationdate
        i32YearFromKey = AccVb_String2Int32(AccVb_Substring(oLAUMI.GetValue("expiration", ""), 0, 4))
		i32MonthFromKey = AccVb_String2Int32(AccVb_Substring(oLAUMI.GetValue("expiration", ""), 4, 2))
		i32CurYear = Now.Year
		i32CurMonth = Now.Month
		' Take key month 5 of year Y. Any month of Y-1 passes, because the current year is
		' smaller. Month 5 of Y passes and triggers the warning below. Month 6 of Y, or any month
		' of Y+1, fails as expired.
		If (oLAUMI.GetValue("expiration", "") <> "NO") And (i32CurYear >= i32YearFromKey) Then
			If i32CurYear <> i32YearFromKey Or i32CurMonth > i32MonthFromKey Then
				' This key has expired
				sMsg = sSrc & Chr(9) & "licence expired: expiration=" & oLAUMI.GetValue("expiration", "") & " mydate=" & CStr(i32CurYear) & CStr(i32CurMonth).PadLeft(2, "0"c)
				RegistrationLog(sMsg)
				cObjectMgr.DisposeObj(Of cStringList)(oLAUMI)
				CheckLicKey = eLicKeyStatus.LICKEY_EXPIRED
				Exit Function
			End If
        End If

		' Warns during the final month of validity; the key is still accepted.
		If i32YearFromKey = i32CurYear AndAlso i32MonthFromKey = i32CurMonth Then
			'show warning message
			AccVb_Msg(Me, MSGLEVEL.ML_WARNING, f_ml.GetText(486, "Lizenzprüfung"), f_ml.GetText(487, "Ihre Freischaltung läuft Ende dieses Monats ab."), f_ml.GetText(488, "Bitte beantragen Sie rechtzeitig einen neuen Lizenzschlüssel"))
		End If

		'Parse the options encoded in the license key
		ReDim m_abLicOpts(0)
		' Parameter and option lists are replaced before the required option is checked, so a key
		' rejected there leaves its values in both lists.
		m_oLicenceKey.sList = sKey
		m_oOptionList.sList = ""
		' The leading CRLF lets an opt= entry on the first line match the same pattern as later
		' ones.
		sKey = vbCrLf & sKey
		i32OptSt = InStr(sKey, vbCrLf & "opt=")
		While i32OptSt > 0
			Dim i32OptEnd As Integer
			Dim sCurOpt As String
			i32OptEnd = InStr(i32OptSt + Len(vbCrLf & "opt="), sKey, vbCrLf)
			If i32OptEnd > 0 Then
				' Suppose CRLF "opt=ABC" CRLF starts at position 10. The closing CRLF is found at
				' 19, and Mid from 12 for 19 - 10 - 2 = 7 characters gives "opt=ABC".
				sCurOpt = Mid(sKey, i32OptSt + Len(vbCrLf), i32OptEnd - i32OptSt - Len(vbCrLf))
				m_oOptionList.AddItem(sCurOpt)
				' Passes only the value after "opt=", for example "ABC".
				f_AddOpt2IdxArray(Mid(sCurOpt, Len("opt=") + 1), m_abLicOpts)
				' The next search starts at the closing CRLF, which is itself the leading CRLF of
				' a following opt= line.
				i32OptSt = InStr(i32OptEnd, sKey, vbCrLf & "opt=")
			Else
				' An opt= entry with no CRLF after it, such as a final line without a trailing
				' break, is not collected.
				i32OptSt = 0
			End If
		End While

		If Not (0 = Len(m_sNecessaryOption)) Then
			' Substring search across the joined opt= lines.
			If InStr(m_oOptionList.sList, "opt=" & m_sNecessaryOption) = 0 Then
				If Not AccVb_SilentMode Then
					MsgBox(f_ml.GetText(489, "In Ihrem Lizenzschlüssel fehlt die Option") & vbCr & vbCr & vbTab & m_sNecessaryOption & vbCr & vbCr & f_ml.GetText(490, "Zum Betrieb dieser Anwendung ist diese Option aber zwingend nötig.") & vbCr & f_ml.GetText(491, "Bitte beantragen Sie einen neuen Lizenzschlüssel, der diese Option umfasst!"), MsgBoxStyle.Critical, AccVb_AppFamily & " " & AccVb_AppComponent & " - Lizenzprüfung")
				End If
				cObjectMgr.DisposeObj(Of cStringList)(oLAUMI)
				CheckLicKey = eLicKeyStatus.LICKEY_NECESSARYOPTIONMISSED
				Exit Function
			End If
		End If

        ' The supportid is recorded only here, after every check has passed.
        m_sSupportId = sIdTemp
        '
        f_oRegInfo.RegInfoUpdate()
        ' The log and the request file both live in the current directory and are removed once a
        ' key is accepted.
        If IO.File.Exists("registration.log") Then
            AccVb_DeleteFile("registration.log")
        End If
        If IO.File.Exists(f_ml.GetRow(493, "FreischaltAntrag.txt")) Then
            AccVb_DeleteFile(f_ml.GetRow(493, "FreischaltAntrag.txt"))
        End If
        cObjectMgr.DisposeObj(Of cStringList)(oLAUMI)
        CheckLicKey = eLicKeyStatus.LICKEY_OK
    End Function

    ''' <summary>
    ''' Writes the key to f_sBasePath &amp; family &amp; "." &amp; supportid &amp; ".acc", the name
    ''' LoadKey probes. A supportid of "SID_abc" gives "App.SID_abc.acc". Without a supportid, only
    ''' a message is shown.
    ''' </summary>
    Private Sub StoreLicKey(ByRef sLicKey As String, Optional ByVal bCongratulations As Boolean = False)
		If 0 = Len(m_sSupportId) Then
			If Not AccVb_SilentMode Then
				MsgBox(f_ml.GetText(492, "Der neue Lizenzschlüssel enthält keine gültige Identifikation!"), MsgBoxStyle.Critical, Me.Text)
			End If
		Else
			Dim sPathDstFile As String
			sPathDstFile = f_sBasePath & AccVb_AppFamily & "." & m_sSupportId & ".acc"
			AccVb_StoreStringIntoFile(sLicKey, sPathDstFile)
			f_RegistrationChanged()
			If bCongratulations Then
				If Not AccVb_SilentMode Then
					MsgBox(f_ml.GetText(211, "Herzlichen Glückwunsch: Ihr neuer Lizenzschlüssel wurde installiert!\n\nBitte starten Sie Ihre Software neu,\num alle neuen Funktionen nutzen zu können!"), MsgBoxStyle.OkOnly, Me.Text)
				End If
			End If
		End If
	End Sub

    ''' <summary>
    ''' Rereads the whole log, appends one numbered line with date and time, and writes everything
    ''' back. The counter lives for the whole process and is padded to at least two digits, so 7
    ''' becomes "07" and 123 stays "123".
    ''' </summary>
    Private Sub RegistrationLog(ByRef sMsg As String)
        'Write the message to registration.log, too
        Static i64Count As Long = 0
        Dim oSb As System.Text.StringBuilder
        i64Count += 1
        oSb = New System.Text.StringBuilder
        If IO.File.Exists("registration.log") Then
            oSb.Append(AccVb_LoadStringFromFile("registration.log"))
        End If
        oSb.Append(CStr(i64Count).PadLeft(2, "0"c) & ".: " & DateString & " " & TimeString & " " & sMsg & vbCrLf)
        Call AccVb_StoreStringIntoFile(oSb.ToString, "registration.log")
    End Sub

    ''' <summary>
    ''' Failure messages for cbRegister_Click; suppressed in silent mode.
    ''' </summary>
    Private Sub RegErrMsg(ByRef sErrMsg As String)
		If Not AccVb_SilentMode Then
			MsgBox(f_ml.GetText(220, "Software-Freischaltung fehlgeschlagen") & ":" & vbCr & vbCr & sErrMsg, MsgBoxStyle.OkOnly, Me.Text)
        End If
    End Sub

    ''' <summary>
    ''' Returns the decoded soft ID from sid.sec, or "" on failure with the reason in sErrorSoftID.
    ''' Each new error overwrites the previous one, so only the last is kept.
    ''' </summary>
    Private Function GetSoftId(ByRef sErrorSoftID As String) As String
        Dim sValue As String
        Dim oSec As AccVbLib.cSEC

        'This Id identifies the used Installation. If the exact same installation is used in two environments it can not be identified
        sValue = ""

        oSec = New AccVbLib.cSEC(cnstSidKey)

        Try
            'copy old sid.sec to new location
            Dim sSidFileOldLocation As String
            ' An old sid.sec in the common documents folder replaces any file in the new folder
            ' and is then moved there.
            sSidFileOldLocation = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\sid.sec"
            Dim sSidDir As String
            sSidDir = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Acc\"
            Dim sSidFilePath As String
            Try
                If Not IO.Directory.Exists(sSidDir) Then
                    IO.Directory.CreateDirectory(sSidDir)
                End If
            Catch ex As Exception
                sErrorSoftID = "CreateDirectory(" & sSidDir & ") ends with exeption " & ex.ToString
                LogMgr.LogMsg(Me, "frmRegistration.GetSoftId." & sErrorSoftID, cLogMgr.eLogTopicStati.LOG_ERR)
            End Try
            sSidFilePath = sSidDir & cnstSidFileName
            If IO.File.Exists(sSidFileOldLocation) Then
                Try
                    If IO.File.Exists(sSidFilePath) Then
                        IO.File.Delete(sSidFilePath)
                    End If
                    IO.File.Move(sSidFileOldLocation, sSidFilePath)
                Catch ex As Exception
                    sErrorSoftID = "MoveFile(" & sSidFileOldLocation & ", " & sSidFilePath & ") ends with exeption " & ex.ToString
                    LogMgr.LogMsg(Me, "frmRegistration.GetSoftId." & sErrorSoftID, cLogMgr.eLogTopicStati.LOG_ERR)
                End Try
            End If
            ' A first run with no sid.sec creates one, so a soft ID exists from then on.
            If Not IO.File.Exists(sSidFilePath) Then
                CreateNewSoftId(sSidFilePath)
            End If
            sValue = AccVb_LoadStringFromFile(sSidFilePath, False, False)
            ' Content that does not decode is replaced once by a new ID. This changes the
            ' identity, so keys bound to the previous SID_ value stop matching.
            If Not oSec.Decode(sValue, False) Then
                CreateNewSoftId(sSidFilePath)
                sValue = AccVb_LoadStringFromFile(sSidFilePath, False, False)
                If Not oSec.Decode(sValue, False) Then
                    sErrorSoftID = ".oSecDecode(" & sSidFilePath & "): Cannot create and read back new SoftID"
                    LogMgr.LogMsg(Me, "frmRegistration.GetSoftId." & sErrorSoftID, cLogMgr.eLogTopicStati.LOG_ERR)
                    ' A second failure yields "". When there is also no dongle or usable serial,
                    ' Init terminates.
                    sValue = ""
                End If
            End If
        Catch ex As Exception
            sErrorSoftID = "GetSoftId() ends with exeption " & ex.ToString
            LogMgr.LogMsg(Me, "frmRegistration." & sErrorSoftID, cLogMgr.eLogTopicStati.LOG_ERR)
            sValue = ""
        End Try
        cObjectMgr.DisposeObj(Of AccVbLib.cSEC)(oSec)
        Return sValue
    End Function

    ''' <summary>
    ''' Writes a fresh random GUID, encoded with the soft ID key, overwriting any existing file at
    ''' the path.
    ''' </summary>
    Private Sub CreateNewSoftId(ByRef sFilePath As String)
        Dim sValue As String
        Dim oSec As AccVbLib.cSEC

        oSec = New cSEC(cnstSidKey)
        ' Eindeutige SoftVendorID berechnen
        sValue = Guid.NewGuid.ToString
        oSec.Encode(sValue)
        ' SoftID verschlüsselt in Datei restreiben
        AccVb_StoreStringIntoFile(sValue, sFilePath, False)
    End Sub

    ''' <summary>
    ''' Asks the native DLL for the hard disk serial through an encoded request and response.
    ''' sHdSerNo is set only on full success; otherwise it stays unchanged and sErrorText describes
    ''' the failure.
    ''' </summary>
    Private Sub GetHddSerialNumber(ByRef sHdSerNo As String, ByRef sErrorText As String)
        Dim sRequest As String
        Dim sResponse As String
        Dim sResType As String
        Dim sReqId As String
        Dim sRespId As String
        Dim sReqResult As String
        Dim oSec As cSEC
        Dim i32GetNumberRet As Integer

        Const cnst_DAT_GetNumberOK As Integer = 1 'everthing ok, result in response 
        Const cnst_DAT_GetNumberInvalidHANDLE As Integer = 2 'CreateFile returned INVALID_HANDLE_VALUE 
        Const cnst_DAT_GetNumberDeviceIOControlError As Integer = 3 'DeviceIOControl error 
        Const cnst_DAT_GetNumberInvalidAuthKey As Integer = 4 'Invalid authkey 
        Const cnst_DAT_GetNumberEncodingError As Integer = 5 'Error while encoding response 
        Const cnst_DAT_GetNumberCommConnectFail As Integer = 6 'connecting to server failed 
        Const cnst_DAT_GetNumberCommComError As Integer = 7 'communication failed 
        Const cnst_DAT_GetNumberDecodeError As Integer = 8 'decoding of message failed 
        Const cnst_DAT_GetNumberInvalidParam As Integer = 9 'invalid parameter 
        Const cnst_DAT_GetNumberUnknownMsg As Integer = 10 'unknown msg type received

        Randomize()
        ' Random request ID from 0 to 999999. The response must echo it, which pairs the reply
        ' with this request.
        sReqId = CStr(Int(Rnd() * 1000000))

        ' The request text is encoded with cSEC and then hex-encoded before it is passed to the
        ' DLL.
        sRequest = "DAT_GET_SERNUMBER_REQ" & ";" & sReqId
        oSec = New AccVbLib.cSEC("<DAT_AUTH_KEY>")
        oSec.Encode(sRequest)
        sRequest = AccVb_String2Hex(sRequest)

        ' A buffer of 2^20 = 1048576 NUL characters; its length is passed so the DLL knows the
        ' capacity.
        sResponse = New String(Chr(0), CInt(2 ^ 20))
        ' A DLL that cannot be bound (missing, other bitness, or no marshalling of its ByRef ANSI strings, as
        ' under Mono) ends as an unknown error (0) instead of an exception out of Init.
        Try
            i32GetNumberRet = DAT_GetNumber(sRequest, sResponse, Len(sResponse))
        Catch ex As Exception
            LogMgr.LogMsg(Me, "frmRegistration.GetHddSerialNumber: " & ex.ToString, cLogMgr.eLogTopicStati.LOG_ERR)
            i32GetNumberRet = 0
        End Try
        Select Case i32GetNumberRet
            Case cnst_DAT_GetNumberOK
                Dim abResponse() As Byte
                ' Reverses the request encoding: hex to bytes, bytes read as Windows-1252, then
                ' Decode.
                abResponse = AccVbLib.AccVbLib.AccVb_Hex2aByte(sResponse, True)
                sResponse = System.Text.Encoding.GetEncoding(1252).GetString(abResponse)
                If oSec.Decode(sResponse, False) Then
                    Dim i32Pos As Integer
                    '
                    i32Pos = InStr(1, sResponse, ";")
                    If i32Pos Then
                        sResType = AccVb_Substring(sResponse, 0, i32Pos - 1)
                        '
                        sResponse = Mid(sResponse, i32Pos + 1)
                        If sResType = "DAT_GET_SERNUMBER_RESP" Then
                            i32Pos = InStr(1, sResponse, ";")
                            If i32Pos Then
                                sRespId = AccVb_Substring(sResponse, 0, i32Pos - 1)
                                '
                                sResponse = Mid(sResponse, i32Pos + 1)
                                If sRespId = sReqId Then
                                    i32Pos = InStr(1, sResponse, ";")
                                    If i32Pos Then
                                        sReqResult = AccVb_Substring(sResponse, 0, i32Pos - 1)
                                        '
                                        sResponse = Mid(sResponse, i32Pos + 1)
                                        ' Result "1" with an empty remainder is still treated as
                                        ' an error.
                                        If sReqResult = "1" Then
                                            If Len(sResponse) = 0 Then
                                                sErrorText = "GetHddSerialNumber: Invalid parameter received (1)"
                                            Else
                                                sHdSerNo = sResponse
                                                sErrorText = ""
                                            End If
                                        Else
                                            sErrorText = "GetHddSerialNumber: Server returned error " & sReqResult
                                        End If
                                    Else
                                        sErrorText = "GetHddSerialNumber: Invalid parameter received (2)"
                                    End If
                                Else
                                    sErrorText = "GetHddSerialNumber: Wrong request ID in response message"
                                End If
                            Else
                                sErrorText = "GetHddSerialNumber: Invalid parameter received (3)"
                            End If
                        Else
                            sErrorText = "GetHddSerialNumber: Unknown message received"
                        End If
                    Else
                        sErrorText = "GetHddSerialNumber: Invalid message received"
                    End If
                Else
                    sErrorText = "GetHddSerialNumber: Invalid answer"
                End If
            ' Codes 2 to 10 are the DLL's own errors, each mapped to a fixed text. Any other
            ' value, including the 0 set after an exception, gives "Unknown Error".
            Case cnst_DAT_GetNumberInvalidHANDLE
                sErrorText = "DateAndTime.GetNumber: CreateFile returned INVALID_HANDLE_VALUE"
            Case cnst_DAT_GetNumberDeviceIOControlError
                sErrorText = "DateAndTime.GetNumber: DeviceIOControl IOCTL_STORAGE_QUERY_PROPERTY error"
            Case cnst_DAT_GetNumberInvalidAuthKey
                sErrorText = "DateAndTime.GetNumber: Invalid authkey"
            Case cnst_DAT_GetNumberEncodingError
                sErrorText = "DateAndTime.GetNumber: Error while encoding response"
            Case cnst_DAT_GetNumberCommConnectFail
                sErrorText = "DateAndTime.GetNumber: Failed connecting to server"
            Case cnst_DAT_GetNumberCommComError
                sErrorText = "DateAndTime.GetNumber: Error in client server communication"
            Case cnst_DAT_GetNumberDecodeError
                sErrorText = "DateAndTime.GetNumber: Could not decode message"
            Case cnst_DAT_GetNumberInvalidParam
                sErrorText = "DateAndTime.GetNumber: Invalid parameter received"
            Case cnst_DAT_GetNumberUnknownMsg
                sErrorText = "DateAndTime.GetNumber: Unknown message received"
            Case Else
                sErrorText = "DateAndTime.GetNumber: Unknown Error " & CStr(i32GetNumberRet)
        End Select
        cObjectMgr.DisposeObj(Of cSEC)(oSec)
    End Sub

    ''' <summary>
    ''' Strings are marshalled as ANSI, and ByRef lets the DLL write the response back.
    ''' "_GetNumber@12" is the stdcall decorated name for 12 bytes of arguments: three 32-bit
    ''' values.
    ''' </summary>
    Private Declare Ansi Function DAT_GetNumber Lib "AccDateAndTime" Alias "_GetNumber@12" (ByRef sRequest As String,
                ByRef sResponse As String, ByVal lResponseBufLength As Integer) As Integer


End Class
