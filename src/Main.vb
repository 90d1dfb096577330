''' <summary>
''' The class the host program creates. It holds the host's application object and the steam
''' system, and gives the plug-in its settings, its logger and its windows.
''' </summary>
Public Class Main

    Private ReadOnly mApplication As Object
    Private ReadOnly mSteamSystem As SteamSystem
    Private mErrorString As String = String.Empty

    Public Sub New(ByVal App As Object)
        mApplication = App
        SqlUtility.InterfaceDBConn = SqlUtility.GetConnection(GetInterfaceDB())
        mSteamSystem = New SteamSystem(Me)
    End Sub

    Public ReadOnly Property Application() As Object
        Get
            Return mApplication
        End Get
    End Property

    Public ReadOnly Property SteamSystem() As SteamSystem
        Get
            Return mSteamSystem
        End Get
    End Property

    ''' <summary>
    ''' The last failure kept by SetErrorString, for the host to read when the plug-in threw
    ''' UserException.
    ''' </summary>
    Public ReadOnly Property ErrorString() As String
        Get
            Return mErrorString
        End Get
    End Property

    ''' <summary>
    ''' A value of the plug-in's settings in the registry, String.Empty when it is absent.
    ''' </summary>
    Private Shared Function GetSetting(ByVal key As String) As String
        Return RegUtility.GetRegString(AUPOptimizer.SteamSystem.DashRegPath, key, RegUtility.AURegHkey.AULocalMachine)
    End Function

    Public Function GetInterfaceDB() As String
        Return GetSetting("InterfaceDB")
    End Function

    Public Function GetProfileDB() As String
        Return GetSetting("ProfileDB")
    End Function

    Public Function GetTariffDB() As String
        Return GetSetting("TariffDB")
    End Function

    Public Function GetModPath() As String
        Return GetSetting("ModPath")
    End Function

    Public Function AUIsVisible() As Boolean
        Return CBool(mApplication.Visible)
    End Function

    Public Sub TextToLogger(ByVal Msg As String)
        mApplication.Msg(Msg)
    End Sub

    Public Sub SetErrorString(ByVal Msg As String)
        mErrorString = Msg
    End Sub

    Public Sub SetGlobals()
        If Not mSteamSystem.SetGlobalSettingsInDB() Then
            TextToLogger("The global optimisation settings could not be written to the interface database")
        End If
    End Sub

    Public Sub ShowOptSettings()
        mSteamSystem.EditOptSettings()
    End Sub

    Public Sub ShowOptDiagnostics()
        Using dialog As New OptDlg(Me, mSteamSystem)
            dialog.ShowDialog()
        End Using
    End Sub

    Public Sub CreateOptInput(ByVal Flag As Int16)
        mSteamSystem.CreateOptInput(Flag)
    End Sub

    Public Sub PopulateEquipmentMap()
        mSteamSystem.PopulateEquipmentMap()
    End Sub

End Class
