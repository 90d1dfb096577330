' Stand-in for the outside data manager that SteamSystem.CreateOptInput creates by ProgId. The
' outside transfer program cannot be had here: this one moves nothing and reports success.
Imports System.Runtime.InteropServices

<ProgId("AspenTech.ATUDataManager.DataManager.38.0")>
Public Class DataManager

    ''' <summary>
    ''' Gives 0, success, in the argument and as the result.
    ''' </summary>
    Public Function CombinedTransferOnline(ByRef status As Long) As Long
        status = 0
        Return status
    End Function

End Class
