' Stand-in for the outside combined editor that SteamSystem.ShowCombinedEditor creates by ProgId.
' The editor itself cannot be had here: Show only tells the host that it was shown.
Imports System.Runtime.InteropServices

<ProgId("AspenTech.ATUEditorLauncher.38.0")>
Public Class EditorLauncher

    Private hostApplication As Object

    Public Sub SetAUInterface(ByVal app As Object)
        hostApplication = app
    End Sub

    Public Sub Show()
        hostApplication.Msg("The combined editor was shown")
    End Sub

End Class
