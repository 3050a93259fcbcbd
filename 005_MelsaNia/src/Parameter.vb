' Shared constants: component and device-type labels, minimum version strings, and two integer
' timing values.
Option Explicit On

Friend Module Parameter
    Public Const cnstSecAppComponent = "CommandShell"

    Public Const MY_DEVICETYPE = "EKI1"
    Public Const MINVER_LANGUAGEFILE = "2.1.2.6"
    Public Const MINVER_LICKEY = "1.99.0.0"
    Public Const MINVER_AMS_RCP = "1.12.0"

    Public Const cnstTimeoutRcpCmdCall As Integer = 300
    Public Const cnstWaitBeforeTerminateSec As Integer = 10

End Module
