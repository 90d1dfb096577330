Imports AUPOptimizer

Public Class PrepareInputTests

    <Fact>
    Public Sub PrepareInput_WritesTheIds_AndSolvesEachEquationIntoConsValRowsForEachSegmentAndPeriod()
        Dim steam As SteamSystem = NewPlugin().SteamSystem
        ' Period length is 1 and there are 2 periods. Frac plant data is 0.35 in period 1 and 0.5
        ' in period 2. Contract C1 refers to the existing port B1.P2, and its last two columns
        ' start null.
        Exec("interface", "insert into OptInput values(1,'Plength',null,'None',null,1,1,'Length'),(1,'NumPeriods',null,'None',null,2,2,'NumPeriods')," &
             "(1,'B1',null,'P1',null,0,9,'Flow'),(1,'B1',null,'Frac',null,0.35,0.35,'PData'),(2,'B1',null,'Frac',null,0.5,0.5,'PData');" &
             "insert into tblContracts values('C1','B1','P2',null,null)")
        ' Mapping the placeholder Frac to port Frac lets the equation text take B1's PData value
        ' for that port in each period.
        steam.PortNames("Frac") = "Frac"
        ' Two segments make PrepareInput solve B1.Spec.1 and B1.Spec.2, which gives rows with
        ' PortID Seg1 and Seg2.
        steam.UnitBlocks("B1").nSegs = 2
        ' ParseLHS supplies P2 as the PortName of the ConsVal rows that the equations produce.
        steam.ParseLHS("B1.Spec") = "P2"
        steam.ParseEqns("B1.Spec.1") = "Frac*100"
        steam.ParseEqns("B1.Spec.2") = "(Frac+1)/2"
        ' Only Spec.1 lists Frac as a variable, yet Seg2 is still solved with Frac substituted:
        ' (0.35+1)/2 = 0.675 and (0.5+1)/2 = 0.75.
        steam.ParseVariables("B1.Spec.1") = "Frac"
        steam.PrepareInput()
        Assert.Empty(steam.ErrorList)
        Assert.Equal(2, steam.NumPeriods)
        ' The five input rows stay in OptInput, and the ConsVal rows are added beside them rather
        ' than replacing them.
        Assert.Equal({"Plength|None", "NumPeriods|None", "B1|P1", "B1|Frac", "B1|Frac"}, Rows("interface", "select BlockID, PortID from OptInput where DataType<>'ConsVal'"))
        ' Seg1 is Frac*100, which gives 35 in period 1 and 50 in period 2.
        Assert.Equal({"1|B1|Seg1|35", "2|B1|Seg1|50", "1|B1|Seg2|0.675", "2|B1|Seg2|0.75"},
                     Rows("interface", "select TimePeriod, BlockID, PortID, Max from OptInput where DataType='ConsVal' and PortName='P2' order by PortID, TimePeriod"))
        ' A contract whose block and port both exist gets them written into its two trailing
        ' columns.
        Assert.Equal({"C1|B1|P2|B1|P2"}, Rows("interface", "select * from tblContracts"))
    End Sub

    <Fact>
    Public Sub PrepareInput_SolvesAPlaceholderWithNoPlantDataInThePeriodAsZero()
        Dim steam As SteamSystem = NewPlugin().SteamSystem
        Exec("interface", "insert into OptInput values(1,'Plength',null,'None',null,1,1,'Length'),(1,'NumPeriods',null,'None',null,2,2,'NumPeriods')," &
             "(1,'B1',null,'Frac',null,0.35,0.35,'PData')")
        steam.PortNames("Frac") = "Frac"
        steam.ParseLHS("B1.Spec") = "P2"
        steam.ParseEqns("B1.Spec.1") = "Frac*100"
        steam.ParseVariables("B1.Spec.1") = "Frac"
        steam.PrepareInput()
        ' Period 2 has no Frac plant data, so the placeholder counts as 0, and 0*100 gives a Max
        ' of 0.
        Assert.Equal({"1|35", "2|0"}, Rows("interface", "select TimePeriod, Max from OptInput where DataType='ConsVal' order by TimePeriod"))
    End Sub

    <Fact>
    Public Sub PrepareInput_ListsRowsNotInTheFlowsheet_AndDeletesTheMissingBlocksProfileAndContract()
        Dim steam As SteamSystem = NewPlugin().SteamSystem
        ' The flowsheet has block B1 but has no block Gone, and B1 has no port Nope. This covers
        ' one missing-block case and one missing-port case in both the profile rows and the
        ' contract rows.
        Exec("interface", "insert into OptInput values(1,'Plength',null,'None',null,1,1,'Length'),(1,'NumPeriods',null,'None',null,1,1,'NumPeriods')," &
             "(1,'Gone',null,'P1',null,0,9,'Flow'),(1,'B1',null,'Nope',null,0,9,'Flow');" &
             "insert into tblContracts values('C1','Gone','P1',null,null),('C2','B1','Nope',null,null);" &
             "insert into Tiers values('C1','T1','PS1',1,0,0,100,5,50,10,2)")
        ' The profile rows for Gone.P1 span equipment properties, availability and demand. The
        ' extra demand id Gone.XP1.D1 shares the block name but not the block.port prefix.
        Exec("profile", "insert into tblEquipmentProperties values('Gone','P1',107,'Gone flow','t/h',1);insert into tblAreas values(1,'North');" &
             "insert into tblAvailVarMap values('Gone.P1.A1');" &
             "insert into tblDemandProfileValues values('Gone.P1.D1',1,9),('Gone.XP1.D1',2,8)")
        Exec("tariff", "insert into tblContracts values('C1','Gone','P1','Supply','t/h');insert into Tiers values('C1','T1','PS1',1,0,0,100,5,50,10,2)")
        steam.PrepareInput()
        Dim nl As String = Environment.NewLine
        ' Errors follow row order. A missing block is followed by a dump of what is being deleted,
        ' while a missing port only gets a message and nothing is deleted.
        Assert.Equal({"Block Gone in profile data does not exist in the flowsheet",
                      "Delete profile..." & nl & "Block Name: Gone, Port Name: P1, Legend: Gone flow, Area: North, Units: t/h, Min: 1, Max: 9" & nl,
                      "Port Nope of Block B1 in profile data does not exist in the flowsheet",
                      "Block Gone in tblContracts cost data does not exist in the flowsheet",
                      "Delete contract..." & nl & "Contract Name: C1, Block Name: Gone, Port Name: P1, Contract Type: Supply, Units: t/h" & nl &
                      "Tier Name: T1, Legend: PS1, Priority: 1, Min: 0, Max: 100, Fixed Cost: 10, Variable Cost: 2" & nl,
                      "Port Nope of Block B1 in tblContracts cost data does not exist in the flowsheet"}, steam.ErrorList)
        ' Every profile row tied to Gone.P1 is removed, including the availability map entry.
        Assert.Empty(Rows("profile", "select EquipmentID from tblEquipmentProperties union all select AvailabilityVarId from tblAvailabilityProfileValues union all select ID from tblAvailVarMap"))
        ' Gone.XP1.D1 survives, which shows that deletion matches on the Gone.P1 prefix and not
        ' just on the block name.
        Assert.Equal({"Gone.XP1.D1"}, Rows("profile", "select DemandProfileVarId from tblDemandProfileValues"))
        ' The deleted contract's rows go from both the tariff contracts and the tariff tiers.
        Assert.Empty(Rows("tariff", "select UtilityRef from tblContracts union all select UtilityRef from Tiers"))
        Assert.Empty(Rows("interface", "select * from Tiers"))
        ' Contracts stay in the interface table. A missing block leaves both trailing columns
        ' empty. A missing port echoes the block and writes Error as the port.
        Assert.Equal({"C1|Gone|P1||", "C2|B1|Nope|B1|Error"}, Rows("interface", "select * from tblContracts"))
    End Sub

    <Fact>
    Public Sub PrepareInput_ReportsNoInput_ThenAMissingPeriodLength_ThenAMissingPeriodCount()
        Dim steam As SteamSystem = NewPlugin().SteamSystem
        ' The helper replaces OptInput with the given rows, clears earlier errors, runs
        ' PrepareInput and returns only the errors from this run.
        Dim errors = Function(rows As String) As String()
                         Exec("interface", "delete from OptInput" & rows)
                         steam.ErrorList.Clear()
                         steam.PrepareInput()
                         Return steam.ErrorList.ToArray()
                     End Function
        ' Each case yields exactly one message, so checking stops at the first problem. An empty
        ' table is reported before either period setting is checked.
        Assert.Equal({"No profile data has been transferred for optimisation"}, errors(""))
        Assert.Equal({"Undefined optimisation period length, please transfer profile data"}, errors(";insert into OptInput values(1,'NumPeriods',null,'None',null,1,1,'NumPeriods')"))
        Assert.Equal({"The number of optimisation periods is undefined, please transfer profile data"}, errors(";insert into OptInput values(1,'Plength',null,'None',null,1,1,'Length')"))
    End Sub

End Class
