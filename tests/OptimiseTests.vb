Imports AUPOptimizer

Public Class OptimiseTests

    <Fact>
    Public Sub PrepareInputThenOptimise_RunsTheModel_AndProcessOutputReadsItsResults()
        Dim plugin As Main = NewPlugin()
        Dim steam As SteamSystem = plugin.SteamSystem
        Exec("interface", "insert into OptInput values(1,'Plength',null,'None',null,2,2,'Length'),(1,'NumPeriods',null,'None',null,1,1,'NumPeriods'),(1,'B1',null,'P1',null,3,5,'Flow')")
        steam.PrepareInput()
        Assert.Empty(steam.ErrorList)
        ' Optimise returns 0 once the model has run to completion.
        Assert.Equal(0, steam.Optimise())
        steam.ProcessOutput(1)
        ' FlowVars is keyed as block.port, and after ProcessOutput it holds the solved flow. Here
        ' that is 3, the lower end of the 3 to 5 bounds given to B1.P1.
        Assert.Equal(3, steam.FlowVars("B1.P1").value)
        Assert.Contains("Run status: OK", Messages(plugin))
    End Sub

    <Fact>
    Public Sub Optimise_Returns99OnCollectedErrorsOrATerminatedRun_AndThrowsWhenItFailsWithTheHostHidden()
        Dim plugin As Main = NewPlugin()
        Dim steam As SteamSystem = plugin.SteamSystem
        steam.ErrorList.Add("Block X is broken")
        ' A non-empty ErrorList makes Optimise return 99 without running. It reports a header line
        ' and then each collected error, in order.
        Assert.Equal(99, steam.Optimise())
        Assert.Equal({"The following errors have been detected:", "Block X is broken"}, Messages(plugin))

        steam.ErrorList.Clear()
        steam.TerminateRun = True
        ' TerminateRun alone also gives 99, and the message count stays at 2, so this path adds no
        ' messages.
        Assert.Equal(99, steam.Optimise())
        Assert.Equal(2, Messages(plugin).Count)

        steam.TerminateRun = False
        ' Port 1 with a 2-second timeout points the interface database at a server that cannot be
        ' reached, so the optimisation fails inside Optimise.
        RegUtility.SetRegString(SteamSystem.DashRegPath, "InterfaceDB", "Data Source=127.0.0.1,1;Connect Timeout=2;User ID=tests;Password=tests", RegUtility.AURegHkey.AULocalMachine)
        Try
            Assert.Throws(Of UserException)(Function() steam.Optimise())
        Finally
            ' The real connection string is restored in Finally so that a failed assertion does
            ' not break later tests that use the interface database.
            RegUtility.SetRegString(SteamSystem.DashRegPath, "InterfaceDB", ConnectionString("interface"), RegUtility.AURegHkey.AULocalMachine)
        End Try
        Assert.StartsWith("Error during optimisation:", plugin.ErrorString)
    End Sub

End Class
