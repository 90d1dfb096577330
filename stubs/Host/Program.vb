' Stand-in for the host planning program, which cannot be had here: it writes the plug-in's
' settings where they are absent, creates Main with the host application, fills the steam system
' with a small flowsheet, runs the one job that its arguments name and prints what it gave back.
Imports System.IO
Imports AUPOptimizer

''' <summary>
''' Main removes --hidden and dispatches on the first remaining word, after WriteSettings, creating
''' Main and FillFlowsheet; it returns 2 when no job or an unknown job is named, 1 after printing
''' the plug-in's ErrorString when the job throws UserException, and 0 otherwise, while any other
''' exception leaves the module uncaught.
''' </summary>
Module Program

    Private Const Usage As String = "usage: Host.exe [--hidden] settings|diagnostics|optimise|prepare|range N|transfer|output P|globals OBJECTIVE MODE|equipment|editor|shortname NAME..."

    Function Main(ByVal args() As String) As Integer
        Dim app As New HostApplication()
        Dim words As New List(Of String)(args)
        If words.Remove("--hidden") Then app.Visible = False
        If words.Count = 0 Then
            Console.Error.WriteLine(Usage)
            Return 2
        End If
        WriteSettings()
        Dim plugin As New Main(app)
        Dim steam As SteamSystem = plugin.SteamSystem
        FillFlowsheet(steam)
        Try
            Select Case words(0)
                Case "settings" : plugin.ShowOptSettings()
                Case "diagnostics" : plugin.ShowOptDiagnostics()
                Case "optimise"
                    steam.PrepareInput()
                    Console.WriteLine("Optimise returned {0}", steam.Optimise())
                    For period As Int16 = 1 To CShort(steam.NumPeriods)
                        steam.ProcessOutput(period)
                    Next
                    PrintFlowVars(steam)
                Case "prepare"
                    steam.PrepareInput()
                    Console.WriteLine("{0} errors", steam.ErrorList.Count)
                    steam.ErrorList.ForEach(AddressOf Console.WriteLine)
                Case "range" : steam.CreateOptInputForRange(CShort(words(1)))
                Case "transfer" : plugin.CreateOptInput(1)
                Case "output"
                    steam.ProcessOutput(CShort(words(1)))
                    PrintFlowVars(steam)
                Case "globals"
                    steam.OptObj = words(1)
                    steam.MultiPeriodRunMode = words(2)
                    plugin.SetGlobals()
                Case "equipment"
                    plugin.PopulateEquipmentMap()
                    For Each kv As KeyValuePair(Of String, List(Of PropertyRecord)) In steam.Equipments
                        Console.WriteLine("{0}: {1}", kv.Key, String.Join(", ", kv.Value.Select(Function(p) String.Format("{0} ({1}, {2}, {3} to {4})", p.Name, p.ProfileType, p.VariableType, p.defMin, p.defMax))))
                    Next
                Case "editor" : steam.ShowCombinedEditor()
                Case "shortname"
                    For Each name As String In words.Skip(1)
                        Console.WriteLine("{0} -> {1}", name, steam.GetShortName(name))
                    Next
                Case Else
                    Console.Error.WriteLine(Usage)
                    Return 2
            End Select
        Catch ex As UserException
            Console.Error.WriteLine("The plug-in failed: {0}", plugin.ErrorString)
            Return 1
        End Try
        Console.WriteLine("{0} done", words(0))
        Return 0
    End Function

    ''' <summary>
    ''' The SQL Server stand-in on this machine at the port of AUP_SQL_PORT (the start script's),
    ''' and a model folder under the working folder.
    ''' </summary>
    Private Sub WriteSettings()
        Dim port As String = If(Environment.GetEnvironmentVariable("AUP_SQL_PORT"), "14330")
        Dim modPath As String = Path.Combine(Environment.CurrentDirectory, "model") & "/"
        Directory.CreateDirectory(modPath)
        For Each setting As String() In {
                New String() {"InterfaceDB", ConnectionString(port, "interface")}, New String() {"ProfileDB", ConnectionString(port, "profile")},
                New String() {"TariffDB", ConnectionString(port, "tariff")}, New String() {"ModPath", modPath}}
            If RegUtility.GetRegString(SteamSystem.DashRegPath, setting(0), RegUtility.AURegHkey.AULocalMachine) = String.Empty Then
                RegUtility.SetRegString(SteamSystem.DashRegPath, setting(0), setting(1), RegUtility.AURegHkey.AULocalMachine)
            End If
        Next
    End Sub

    Private Function ConnectionString(ByVal port As String, ByVal database As String) As String
        Return String.Format("Data Source=127.0.0.1,{0};Initial Catalog={1};User ID=host;Password=host;MultipleActiveResultSets=True", port, database)
    End Function

    ''' <summary>
    ''' Two unit blocks with their ports and flow variables, a stream, one specification
    ''' equation of Boiler1 on its plant data Frac, and the global settings.
    ''' </summary>
    Private Sub FillFlowsheet(ByVal steam As SteamSystem)
        steam.OptObj = "MinimiseCost"
        steam.MultiPeriodRunMode = "Range"
        steam.HotStandBy = "No"
        steam.StartupShutdown = "No"
        steam.ACMInit = "Yes"
        steam.StartupShutdownForbidden = "No"
        steam.FlowsheetUpdateOption = "Full Update"
        For Each block As String() In {New String() {"Boiler1", "Boiler", "Fuel", "Steam", "Frac"}, New String() {"Turbine1", "Turbine", "Steam", "Power"}}
            Dim unit As New UnitBlock With {.BlockName = block(0), .BlockID = block(0), .BlockPath = block(0), .BlockType = block(1), .nSegs = 1, .InOptInput = True}
            For Each port As String In block.Skip(2)
                unit.PortMap(port) = New BlockPort With {.PortName = port, .PortID = port, .BlockID = block(0)}
                steam.PortNames(port) = port
                steam.FlowVars(block(0) & "." & port) = New ACMVar With {.VarPath = block(0) & "." & port, .BlockName = block(0), .BlockType = block(1), .VarType = "Flow"}
            Next
            steam.FlowVars(block(0) & ".MarginalCost") = New ACMVar With {.VarPath = block(0) & ".MarginalCost", .BlockName = block(0), .BlockType = block(1), .VarType = "MarginalCost"}
            steam.UnitBlocks.Add(block(0), unit)
        Next
        steam.UnitBlocks("Boiler1").ModelVars("Load") = "Load"
        steam.FlowVars("Boiler1.Load.MVvalue") = New ACMVar With {.VarPath = "Boiler1.Load", .BlockName = "Boiler1", .BlockType = "Boiler", .VarType = "MVvalue", .value = 50, .ResultsPresent = True}
        steam.UnitBlocks("Boiler1").PlantData("Frac") = "Frac"
        steam.FlowVars("Boiler1.Frac") = New ACMVar With {.VarPath = "Boiler1.Frac", .BlockName = "Boiler1", .BlockType = "Pdata", .VarType = "PDvalue", .value = 0.35, .ResultsPresent = True}
        steam.StrmVars("S1") = New ACMStrm With {.VarPath = "Boiler1.Steam.S1", .Name = "S1", .StrmType = "Spec_Flow"}
        steam.ParseLHS("Boiler1.FuelLimit") = "Fuel"
        steam.ParseEqns("Boiler1.FuelLimit.1") = "Frac*100"
        steam.ParseVariables("Boiler1.FuelLimit.1") = "Frac"
    End Sub

    Private Sub PrintFlowVars(ByVal steam As SteamSystem)
        For Each kv As KeyValuePair(Of String, ACMVar) In steam.FlowVars.Where(Function(v) v.Value.ResultsPresent)
            Console.WriteLine("{0} = {1}", kv.Key, kv.Value.value)
        Next
        For Each kv As KeyValuePair(Of String, ACMStrm) In steam.StrmVars.Where(Function(v) v.Value.RultsPresent)
            Console.WriteLine("{0} = {1}", kv.Key, kv.Value.value)
        Next
    End Sub

End Module
