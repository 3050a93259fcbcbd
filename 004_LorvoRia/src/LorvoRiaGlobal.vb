' Video window types; SendImg writes their numeric value into image headers.
Option Explicit On

Public Module LorvoRiaGlobal

    Public Enum VIDEOWINTYP
        VWT_ALL = -1
        VWT_ALRM = 0
        VWT_LIVE = 1
        VWT_ASEQ = 2
        VWT_HIST = 3
        VWT_APRE = 4
    End Enum

End Module
