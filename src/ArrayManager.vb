Imports AUOptMosel

''' <summary>
''' Runs one optimisation of the interface database's input through an optimiser control of its
''' own, passing the control's messages to the host's logger.
''' </summary>
Public Class ArrayManager

    Private ReadOnly steamSysOle As Main
    Private WithEvents OptControl As OptControl

    Public Sub New(ByVal SteamSystem As SteamSystem, ByVal SteamSys As Main)
        steamSysOle = SteamSys
    End Sub

    Private Sub UpdateMsg(ByVal Msg As String) Handles OptControl.Message, OptControl.PhaseChange, OptControl.RunStatus
        steamSysOle.TextToLogger(Msg)
    End Sub

    ''' <summary>
    ''' Generates the matrix, optimises, writes the results to OptResults and post-processes.
    ''' Returns 0 when the control's state is OK, else 1.
    ''' </summary>
    Public Function DashMainLP() As Integer
        OptControl = New OptControl()
        Try
            OptControl.InterfacePath = steamSysOle.GetInterfaceDB
            OptControl.ModPath = steamSysOle.GetModPath
            OptControl.GenerateMatrix()
            OptControl.Optimise()
            OptControl.UpdateOptResults()
            OptControl.PostProcess()
            Return CInt(IIf(OptControl.GetState.Equals("OK", StringComparison.CurrentCultureIgnoreCase), 0, 1))
        Finally
            OptControl.Dispose()
        End Try
    End Function

End Class
