' Reads a hardware serial number from a license dongle through the native lc1 library. The
' constructor checks the library's file size once. GetSerialNumber then holds a machine-wide named
' mutex while it opens the dongle and reads its hardware info. It builds the result from the
' developer number followed by the eight serial bytes, and returns "" on failure.
Imports AccVbLib.AccVbLib

Friend Class cDongle

	''' <summary>
	''' Set by the constructor when lc1.dll has an unexpected size; GetSerialNumber then returns ""
	''' without calling the library.
	''' </summary>
	Private m_bDllInvalid As Boolean = False

#Region "LC Basic Interface"
	<System.Runtime.InteropServices.DllImport("lc1", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, EntryPoint:="LC_open")> Private Shared Function LC_open(ByVal vendor As Integer, ByVal index As Integer, ByRef handle As Integer) As Integer
	End Function

	<System.Runtime.InteropServices.DllImport("lc1", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, EntryPoint:="LC_close")> Private Shared Function LC_close(ByVal handle As Integer) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("lc1", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, EntryPoint:="LC_get_hardware_info")> Private Shared Function LC_get_hardware_info(ByVal handle As Integer, ByRef info As LC_hardware_info) As Integer
	End Function

	''' <summary>
	''' Field order and sizes must match the native struct: a 4-byte number, an inline 8-byte
	''' serial, then two 4-byte integers.
	''' </summary>
	Private Structure LC_hardware_info
    Public lDeveloperNumber As Integer
    <System.Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=8)> Public bSerialNumber As Byte()
    Public lSetDate As Integer
    Public lReservation As Integer
  End Structure
#End Region


	Public Sub New()
		'//TokenDongle
		Dim iLen As Long
		Const sDllDongleMimetra As String = "lc1.dll"

		' The path is relative, so it resolves against the current directory; if the file is
		' missing, FileLen throws here.
		iLen = FileLen((sDllDongleMimetra))
		If iLen <> 73728 Then
			' 73728 = 96 * 768
			m_bDllInvalid = True
		End If
	End Sub

	Public Function GetSerialNumber() As String
		Dim liHandle As Integer
		Dim lStatus As Integer
		Dim info As LC_hardware_info
		Dim fOk As Boolean
		Dim sBuf As String
		'//TokenDongle
		Dim mutex As System.Threading.Mutex = Nothing
		Dim createdNew As Boolean = False
		Dim bIsMutexCreated As Boolean = False
		Dim securitySettings As New System.Security.AccessControl.MutexSecurity()
		Dim allUsersSid As New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, Nothing)
		Dim allowEveryoneRule As New System.Security.AccessControl.MutexAccessRule(allUsersSid, System.Security.AccessControl.MutexRights.FullControl, System.Security.AccessControl.AccessControlType.Allow)

		'//TokenDongle
		If m_bDllInvalid Then
			GetSerialNumber = ""
			Exit Function
		End If

		liHandle = 0
		fOk = True
		sBuf = ""

		securitySettings.AddAccessRule(allowEveryoneRule)
		' The Global prefix and the allow-everyone rule let processes in any session share one
		' lock, so only one talks to the dongle at a time.
		mutex = New System.Threading.Mutex(False, "Global\MIMETRA_LICENSE_DONGLE_ACCESS_MUTEX", createdNew, securitySettings)

		Try
			mutex.WaitOne()
		Catch ex As UnauthorizedAccessException
			AccVb_Msg(Me, MSGLEVEL.msg_error, "Dongle.vb", "Fehler beim Mutex-Zugriff: " & ex.Message, "", Nothing, "", "", MSG_ACCEPTSTAT.msgaccept_none, True, True)
		End Try

		Try
			' Tries three vendor codes in turn; the first that opens leaves its handle in
			' liHandle, and if none does, sBuf stays "".
			If LC_open(&H371F1A31, 0, liHandle) <> 0 Then
				If LC_open(&H44457E4F, 0, liHandle) <> 0 Then
					If LC_open(0, 0, liHandle) <> 0 Then
						fOk = False
					End If
				End If
			End If


			If fOk Then
				' Allocates the eight bytes the marshaller expects for the ByValArray field.
				ReDim info.bSerialNumber(7)
				If LC_get_hardware_info(liHandle, info) <> 0 Then
					GetSerialNumber = ""
					' The Finally block still releases the mutex.
					Exit Function
				Else
					sBuf = Long2String(info.lDeveloperNumber)
					Select Case sBuf
						Case "7961"
							sBuf = "Acc01"
						Case "DEMO"
							sBuf = "Demo_"
						Case Else
					End Select
				End If

				For i As Integer = 0 To 7
					sBuf &= Chr(info.bSerialNumber(i))
				Next

				'Close the dongle
				lStatus = LC_close(liHandle)
			End If
		Catch ex As Exception
			AccVb_Msg(Me, MSGLEVEL.msg_error, "Dongle.vb", "Fehler beim Ermitteln der Hardware-ID:" & ex.Message, "", Nothing, "", "", MSG_ACCEPTSTAT.msgaccept_none, True, True)
		Finally
			mutex.ReleaseMutex()
		End Try

		GetSerialNumber = sBuf
		Exit Function
	End Function

	Private Function Long2String(ByVal l As Long) As String
		Dim i As Long
		Dim si As String = ""
		' Peels off low bytes as characters, most significant first: 16706 gives 66 ("B"), then
		' CLng(16706/256)=65 ("A"), so "AB". Zero or negative input gives "".
		Do While l > 0
			i = l And &HFF
			si = Chr(i) & si
			l = CLng(l / 256)
		Loop
		Long2String = si
	End Function

	Private Function String2Long(ByVal s As String) As Long
		Dim i As Integer
		Dim l As Long = 0
		For i = 1 To Len(s)
			' Packs characters in base 256: "AB" gives 65*256+66 = 16706.
			l = l * 256 + Asc(Mid$(s, i, 1))
		Next i
		String2Long = l
	End Function
End Class
