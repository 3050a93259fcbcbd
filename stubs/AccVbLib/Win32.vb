' Stand-in for the maker's shared library (AccVbLib): the Windows API calls the parts use. On Windows they call
' the API; elsewhere (Mono on Linux) they do the same with .NET means or, for device contexts, nothing.
Imports System.Runtime.InteropServices

Public Class Win32

    <StructLayout(LayoutKind.Sequential)>
    Public Structure SYSTEM_INFO
        Public dwOemID As Integer
        Public dwPageSize As Integer
        Public lpMinimumApplicationAddress As IntPtr
        Public lpMaximumApplicationAddress As IntPtr
        Public dwActiveProcessorMask As IntPtr
        Public dwNumberOfProcessors As Integer
        Public dwProcessorType As Integer
        Public dwAllocationGranularity As Integer
        Public wProcessorLevel As Short
        Public wProcessorRevision As Short
    End Structure

    <DllImport("kernel32.dll", EntryPoint:="GetSystemInfo")>
    Private Shared Sub ApiGetSystemInfo(ByRef si As SYSTEM_INFO)
    End Sub
    <DllImport("user32.dll", EntryPoint:="GetDC")>
    Private Shared Function ApiGetDC(ByVal hWnd As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll", EntryPoint:="ReleaseDC")>
    Private Shared Function ApiReleaseDC(ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Integer
    End Function

    Private Shared ReadOnly Property IsWindows() As Boolean
        Get
            Return Environment.OSVersion.Platform = PlatformID.Win32NT
        End Get
    End Property

    ''' <summary>
    ''' Sets the working folder; False when it does not exist.
    ''' </summary>
    Public Shared Function SetCurrentDirectory(ByVal sPath As String) As Boolean
        Try
            IO.Directory.SetCurrentDirectory(sPath)
            Return True
        Catch ex As Exception
            AccVbLib.LogMgr.LogMsg("AccVbLib", "Win32.SetCurrentDirectory('" & sPath & "'): " & ex.Message, cLogMgr.LT_WARNING)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Processor and memory data of the machine.
    ''' </summary>
    Public Shared Sub GetSystemInfo(ByRef si As SYSTEM_INFO)
        If IsWindows Then
            ApiGetSystemInfo(si)
            Exit Sub
        End If
        si = New SYSTEM_INFO
        si.dwPageSize = Environment.SystemPageSize
        si.dwAllocationGranularity = Environment.SystemPageSize
        si.dwNumberOfProcessors = Environment.ProcessorCount
        si.dwActiveProcessorMask = New IntPtr(If(Environment.ProcessorCount >= 63, -1L, (1L << Environment.ProcessorCount) - 1))
        si.dwProcessorType = If(Environment.Is64BitOperatingSystem, 8664, 586)   ' PROCESSOR_AMD_X8664 / PROCESSOR_INTEL_PENTIUM
    End Sub

    ''' <summary>
    ''' Device context of a window; IntPtr.Zero where there is no Windows API.
    ''' </summary>
    Public Shared Function GetDC(ByVal hWnd As IntPtr) As IntPtr
        If Not IsWindows Then Return IntPtr.Zero
        Return ApiGetDC(hWnd)
    End Function

    Public Shared Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Integer
        If Not IsWindows OrElse hDC = IntPtr.Zero Then Return 0
        Return ApiReleaseDC(hWnd, hDC)
    End Function

End Class
