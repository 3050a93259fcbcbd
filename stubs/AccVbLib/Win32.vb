' Stand-in for the maker's shared library (AccVbLib): the Windows API calls the parts use, done with .NET means
' or, for device contexts, nothing.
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
        si = New SYSTEM_INFO
        si.dwPageSize = Environment.SystemPageSize
        si.dwAllocationGranularity = Environment.SystemPageSize
        si.dwNumberOfProcessors = Environment.ProcessorCount
        si.dwActiveProcessorMask = New IntPtr(If(Environment.ProcessorCount >= 63, -1L, (1L << Environment.ProcessorCount) - 1))
        si.dwProcessorType = If(Environment.Is64BitOperatingSystem, 8664, 586)   ' PROCESSOR_AMD_X8664 / PROCESSOR_INTEL_PENTIUM
    End Sub

    ''' <summary>
    ''' Device context of a window: IntPtr.Zero, there is no Windows API.
    ''' </summary>
    Public Shared Function GetDC(ByVal hWnd As IntPtr) As IntPtr
        Return IntPtr.Zero
    End Function

    Public Shared Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Integer
        Return 0
    End Function

End Class
