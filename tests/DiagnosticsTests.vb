Imports System.IO
Imports AUPOptimizer

Public Class DiagnosticsTests

    Private Shared Function NotepadOpened(ByVal count As Integer) As String()
        Dim deadline As DateTime = DateTime.Now.AddSeconds(10)
        While DateTime.Now < deadline AndAlso Not (File.Exists(NotepadFiles) AndAlso File.ReadAllLines(NotepadFiles).Length >= count)
            Threading.Thread.Sleep(50)
        End While
        Return If(File.Exists(NotepadFiles), File.ReadAllLines(NotepadFiles), New String() {})
    End Function

    <Fact>
    Public Sub ErrorTrackingRun_RunsTheModelReadsPeriodOneAndSaysNoErrorWasFound()
        Dim plugin As Main = NewPlugin()
        ' Period 1 gets a length of 2 and B1.P1 bounds of 3 to 5. The run is expected to settle
        ' B1.P1 at its lower bound, 3.
        Exec("interface", "insert into OptInput values(1,'Plength','Plength','None','None',2,2,'Length'),(1,'B1','B1','P1','P1',3,5,'Flow')")
        ' Clicking Exit after the error-tracking run closes the dialog, so the timer started by
        ' Drive can stop once no window is open.
        Drive(OnForm(Of OptDlg)(Sub(dialog)
                                     Click(dialog, "btnErrorTracking")
                                     Click(dialog, "btnExit")
                                 End Sub))
        plugin.ShowOptDiagnostics()
        Assert.Contains("Run status: OK", Messages(plugin))
        Assert.Equal("No errors detected during error tracking", Messages(plugin).Last())
        Assert.Equal(3, plugin.SteamSystem.FlowVars("B1.P1").value)
        Assert.Equal("No", Flag(7))
    End Sub

    <Fact>
    Public Sub PresolveErrorCheck_NamesTheInfeasibleColumnsInTheLogAndOpensIt_OrSaysTheRunFailed()
        Dim plugin As Main = NewPlugin(visible:=True)
        ' B1.P1 has a lower bound of 5 and an upper bound of 2, which makes period 1 infeasible.
        Exec("interface", "insert into OptInput values(1,'Plength','Plength','None','None',2,2,'Length'),(1,'B1','B1','P1','P1',5,2,'Flow')")
        ' The registry is machine-wide, so the Finally block resets ModelerOption to an empty
        ' string even if the dialog run throws; otherwise the setting would leak into later tests.
        RegUtility.SetRegString(SteamSystem.DashRegPath, "ModelerOption", "GAMS", RegUtility.AURegHkey.AULocalMachine)
        Dim texts As New List(Of String)
        Try
            Drive(OnForm(Of OptDlg)(Sub(dialog)
                                         Click(dialog, "btnPresolveErrorCheck")
                                         ' OptInput is emptied between the two presolve clicks.
                                         ' The second check then has no input, and it is expected
                                         ' to raise the message box that OnMessageBox closes and
                                         ' records.
                                         Exec("interface", "delete from OptInput")
                                         Click(dialog, "btnPresolveErrorCheck")
                                         Click(dialog, "btnExit")
                                     End Sub), OnMessageBox(texts))
            plugin.ShowOptDiagnostics()
        Finally
            RegUtility.SetRegString(SteamSystem.DashRegPath, "ModelerOption", "", RegUtility.AURegHkey.AULocalMachine)
        End Try
        Dim log As String = File.ReadAllText(ModPath & "iteration.log")
        Assert.Contains("B1 P1 for 1 in period 1" & Environment.NewLine & "   lower bound 5 exceeds upper bound 2", log)
        ' Only the block and port names may appear in the log, not generic column labels.
        Assert.DoesNotContain("column C", log)
        ' Only the first presolve check is expected to open the log in Notepad.
        Assert.Equal({ModPath & "iteration.log"}, NotepadOpened(1))
        Assert.Equal({"Failure during matrix generation"}, texts)
        Assert.Equal("Yes", Flag(8))
    End Sub

    <Fact>
    Public Sub ViewButtons_OpenTheLpModelAndTheLogInNotepad_ExitCloses()
        Dim plugin As Main = NewPlugin()
        Drive(OnForm(Of OptDlg)(Sub(dialog)
                                     Click(dialog, "btnViewLPModel")
                                     Click(dialog, "btnViewLogFile")
                                     Click(dialog, "btnExit")
                                 End Sub))
        plugin.ShowOptDiagnostics()
        ' Notepad opens the two files in no fixed order, so both lists are sorted before
        ' comparing.
        Assert.Equal({ModPath & "AspenUtils.lp", ModPath & "iteration.log"}, NotepadOpened(2).OrderBy(Function(f) f))
    End Sub

End Class
