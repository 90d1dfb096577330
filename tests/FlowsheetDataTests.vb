Imports AUPOptimizer

Public Class FlowsheetDataTests

    <Fact>
    Public Sub CreateOptInputForRange_CopiesPeriodOneToEachCase_WithThatCasesModsInstead_AndTheCaseCount()
        Dim steam As SteamSystem = NewPlugin().SteamSystem
        ' Period 1 holds a period count, two B1 flow rows, a RunPeriod row and a ConsVal row;
        ' there is also a period 2 B2.P3 row. The only modification is for case 2, giving B1.P1
        ' new bounds of 7 to 8.
        Exec("interface", "insert into OptInput values(1,'NumPeriods','NumPeriods','None','None',1,1,'NumPeriods'),(1,'B1','B1','P1','P1',1,2,'Flow')," &
             "(1,'B1','B1','P2','P2',3,4,'Flow'),(1,'Run','Run','None','None',1,1,'RunPeriod'),(1,'B1','B1','Cap','Seg1',7,7,'ConsVal'),(2,'B2','B2','P3','P3',9,9,'Flow');" &
             "insert into OptInputMods values(2,'B1','B1','P1','P1',7,8,'Flow')")
        ' Expected result: period 1 keeps its two flow rows and NumPeriods becomes 2. Case 2
        ' receives B1.P1 as 7 to 8 from the modification and B1.P2 as 3 to 4 copied from period 1.
        ' The RunPeriod row, the ConsVal row and the old period 2 B2.P3 row do not survive.
        steam.CreateOptInputForRange(2)
        Assert.Equal({"1|B1|B1|P1|P1|1|2|Flow", "1|B1|B1|P2|P2|3|4|Flow", "1|NumPeriods|NumPeriods|None|None|2|2|NumPeriods", "2|B1|B1|P1|P1|7|8|Flow", "2|B1|B1|P2|P2|3|4|Flow"},
                     Rows("interface", "select * from OptInput order by TimePeriod, BlockName, PortName"))
    End Sub

    <Fact>
    Public Sub CreateOptInput_WritesTheCurrentModelVariablesAndPlantDataOnce()
        Dim plugin As Main = NewPlugin()
        Dim steam As SteamSystem = plugin.SteamSystem
        ' Only B1 is marked for optimiser input, yet plant data from both blocks is expected in
        ' the output, while B2's model variable M2 is not.
        steam.UnitBlocks("B1").InOptInput = True
        steam.UnitBlocks("B1").ModelVars("M1") = "M1"
        steam.UnitBlocks("B1").PlantData("PD") = "PD"
        steam.UnitBlocks("B2").ModelVars("M2") = "M2"
        steam.UnitBlocks("B2").PlantData("PD2") = "PD2"
        steam.FlowVars("B1.M1.MVvalue") = New ACMVar With {.value = 4, .ResultsPresent = True}
        steam.FlowVars("B1.PD") = New ACMVar With {.value = 6, .ResultsPresent = True}
        steam.FlowVars("B2.PD2") = New ACMVar With {.value = 8, .ResultsPresent = True}
        ' The second call checks that rows for the period are not written again, so each variable
        ' appears exactly once.
        plugin.CreateOptInput(1)
        plugin.CreateOptInput(1)
        ' A variable's value becomes both Min and Max; for example, B1.M1 with value 4 gives the
        ' row 4|4.
        Assert.Equal({"1|B1|M1|4|4|Flow", "1|B1|PD|6|6|Pdata", "1|B2|PD2|8|8|Pdata"},
                     Rows("interface", "select TimePeriod, BlockName, PortName, Min, Max, DataType from OptInput order by BlockName, PortName"))
    End Sub

    <Fact>
    Public Sub ProcessOutput_ReadsTheFlowsAndStreamsOfItsPeriod()
        Dim steam As SteamSystem = NewPlugin().SteamSystem
        steam.StrmVars("S1") = New ACMStrm With {.Name = "S1"}
        ' The period 2 row for B2.P3 must not be read when period 1 is processed, so B2.P3 stays
        ' without results.
        Exec("interface", "insert into OptInput values(1,'Plength','Plength','None','None',4,4,'Length');" &
             "insert into OptResults values(1,'B1','P1','','',12.5,'Flow'),(1,'S1','Strm','','',7,'Strm'),(2,'B2','P3','','',99,'Flow')")
        steam.ProcessOutput(1)
        Assert.Equal(12.5, steam.FlowVars("B1.P1").value)
        ' RultsPresent is the stream type's own member, used as it stands.
        Assert.True(steam.StrmVars("S1").RultsPresent)
        Assert.Equal(7, steam.StrmVars("S1").value)
        Assert.False(steam.FlowVars("B2.P3").ResultsPresent)
    End Sub

    <Fact>
    Public Sub ProcessOutput_RoundsBinaries_ZeroesTinyValues_ReportsBalanceErrorsAbove1e6_AndSpreadsTheMarginalCostOverThePeriod()
        Dim plugin As Main = NewPlugin()
        Dim steam As SteamSystem = plugin.SteamSystem
        ' Period length 4 drives the spread: a CostUp of -500 for B1.P1 becomes a B1.MarginalCost
        ' of 500 / 4 = 125.
        Exec("interface", "insert into OptInput values(1,'Plength','Plength','None','None',4,4,'Length');" &
             "insert into OptResults values(1,'B1','P2','','',0.9996,'BVvalue'),(1,'B2','P3','','',0.0004,'BVvalue'),(1,'B1','P1','','',0.0000005,'Flow')," &
             "(1,'B1','Bal1','','',0.5,'Error'),(1,'B1','Bal2','','',0.0000005,'Error');" &
             "insert into MargCost ([TimePeriod],[BlockID],[PortID],[CostUp]) values(1,'B1','P1',-500)")
        ' The preset 3 shows that a result of 0.0000005 overwrites the flow with 0 rather than
        ' leaving it untouched.
        steam.FlowVars("B1.P1") = New ACMVar With {.value = 3}
        steam.ProcessOutput(1)
        ' Binaries round to the nearer integer, so 0.9996 becomes 1 and 0.0004 becomes 0.
        Assert.Equal({1.0, 0.0, 0.0, 125.0}, {"B1.P2", "B2.P3", "B1.P1", "B1.MarginalCost"}.Select(Function(key) steam.FlowVars(key).value))
        ' A balance error of 0.5 is reported, while 0.0000005 is not. The report goes both to the
        ' host's messages, after a header line, and to ErrorList.
        Assert.Equal({"ERRORS !!!" & vbCrLf, "Error In balance Bal1 Of B1"}, Messages(plugin))
        Assert.Equal({"Error In balance Bal1 Of B1"}, steam.ErrorList)
    End Sub

    <Fact>
    Public Sub SetGlobals_WritesTheFlags_AndAddsTheFlag10RowOnce()
        Dim plugin As Main = NewPlugin()
        Dim steam As SteamSystem = plugin.SteamSystem
        ' Every existing flag is preset to Yes, so flags that SetGlobals does not write show up
        ' unchanged.
        Exec("interface", "update OptFlags set FlagID='Yes'")
        steam.OptObj = "MinimiseCost"
        steam.HotStandBy = "Yes"
        steam.StartupShutdown = "No"
        steam.ACMInit = "Yes"
        steam.StartupShutdownForbidden = "No"
        steam.MultiPeriodRunMode = "Range"
        plugin.SetGlobals()
        ' Running SetGlobals twice must still leave a single flag 10 row, holding the run mode
        ' Range.
        plugin.SetGlobals()
        Assert.Empty(Messages(plugin))
        Assert.Equal({"1|Cost", "2|Yes", "3|No", "4|Yes", "5|Yes", "6|Yes", "7|No", "8|No", "9|No", "10|Range"}, Rows("interface", "select * from OptFlags order by FlagNumber"))
    End Sub

    <Fact>
    Public Sub PopulateEquipmentMap_ListsEachBlocksProfilableVariables()
        Dim plugin As Main = NewPlugin()
        Dim steam As SteamSystem = plugin.SteamSystem
        ' B1.P1 and the MarginalCost variables come from NewPlugin. The MVvalue variable is
        ' expected to be left out of the map, as are the MarginalCost entries.
        steam.FlowVars("B1.P2") = New ACMVar With {.BlockName = "B1", .BlockType = "Boiler", .VarType = "BVvalue"}
        steam.FlowVars("B1.M1.MVvalue") = New ACMVar With {.BlockName = "B1", .BlockType = "Boiler", .VarType = "MVvalue"}
        steam.FlowVars("B2.P3") = New ACMVar With {.BlockName = "B2", .BlockType = "SteamDemand", .VarType = "Flow"}
        plugin.PopulateEquipmentMap()
        ' IDs are counted across all blocks (0, 1, 2), not restarted for each block.
        Dim records = steam.Equipments.SelectMany(Function(kv) kv.Value.Select(Function(r) String.Join("|", kv.Key, r.ID, r.Name, r.ProfileType, r.OptValType, r.VariableType, r.defMax, r.BaseUOM)))
        Assert.Equal({"B1|0|B1.P1|Availability|P1|Normal|1000000|none", "B1|1|B1.P2|Availability|BV|Binary|1|none", "B2|2|B2.P3|Demand|Flow|Normal|1000000|none"}, records)
    End Sub

    <Fact>
    Public Sub ShowCombinedEditor_ShowsTheEditorForTheHostApplication()
        Dim plugin As Main = NewPlugin()
        plugin.SteamSystem.ShowCombinedEditor()
        Assert.Equal({"The combined editor was shown"}, Messages(plugin))
    End Sub

    <Fact>
    Public Sub GetShortName_TruncatesToEightCharacters_NumbersClashes_AndRepeatsItsAnswer()
        Dim steam As SteamSystem = NewPlugin().SteamSystem
        ' The inputs are Short, SteamHeader, SteamHeader1 to SteamHeader10, and SteamHeader once
        ' more.
        Dim names = {"Short", "SteamHeader"}.Concat(Enumerable.Range(1, 10).Select(Function(i) "SteamHeader" & i)).Concat({"SteamHeader"})
        ' A clash replaces the end of the eight-character name with a counter, so the tenth clash
        ' becomes SteamH10. Asking again for SteamHeader returns its first answer, SteamHea.
        Assert.Equal({"Short", "SteamHea", "SteamHe1", "SteamHe2", "SteamHe3", "SteamHe4", "SteamHe5", "SteamHe6", "SteamHe7", "SteamHe8", "SteamHe9", "SteamH10", "SteamHea"},
                     names.Select(AddressOf steam.GetShortName))
    End Sub

End Class
