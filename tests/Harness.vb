Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports AUPOptimizer

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The host application as the tests see it: visible or hidden, with the messages it was given.
''' </summary>
Public Class TestApp
    Public Property Visible As Boolean
    Public ReadOnly Messages As New List(Of String)

    Public Sub Msg(ByVal text As String)
        Messages.Add(text)
    End Sub
End Class

''' <summary>
''' One SQL Server stand-in for the run, on a free port with a temporary data folder (the
''' README's test command stops it and removes the folder when the run ends); the
''' plug-in's settings in the registry (the run's own, see tests/run.sh); a Notepad that notes
''' the files it is given; and, for each test, a plug-in on emptied databases.
''' </summary>
Public Module Harness

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "aup-tests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly ModPath As String = Path.Combine(Folder, "model") & "/"
    Public ReadOnly NotepadFiles As String = Path.Combine(Folder, "notepad.txt")
    Private ReadOnly Schema As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema")
    Private server As Process
    Private port As Integer

    Private Sub Start()
        If server IsNot Nothing Then Return
        Directory.CreateDirectory(ModPath)
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        server = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}"" ""{3}""",
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServer.exe"), port, Path.Combine(Folder, "data"), Schema)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine()
        For Each db As String In {"Interface", "Profile", "Tariff"}
            RegUtility.SetRegString(SteamSystem.DashRegPath, db & "DB", ConnectionString(db.ToLowerInvariant()), RegUtility.AURegHkey.AULocalMachine)
        Next
        RegUtility.SetRegString(SteamSystem.DashRegPath, "ModPath", ModPath, RegUtility.AURegHkey.AULocalMachine)
        File.WriteAllText(Path.Combine(Folder, "notepad.exe"), "#!/bin/sh" & vbLf & "printf '%s\n' ""$1"" >> """ & NotepadFiles & """" & vbLf)
        Process.Start("chmod", "+x """ & Path.Combine(Folder, "notepad.exe") & """").WaitForExit()
        Environment.SetEnvironmentVariable("PATH", Folder & ":" & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    Public Function ConnectionString(ByVal db As String) As String
        Return String.Format("Data Source=127.0.0.1,{0};Initial Catalog={1};User ID=tests;Password=tests", port, db)
    End Function

    ''' <summary>
    ''' Empties every table of the three databases and seeds them again as their scripts do.
    ''' </summary>
    Private Sub Reset()
        For Each script As String In Directory.GetFiles(Schema, "*.sql")
            Dim statements = File.ReadAllLines(script).Select(Function(line) Regex.Replace(line, "^CREATE TABLE (\[\w+\]).*", "DELETE FROM $1;"))
            Exec(Path.GetFileNameWithoutExtension(script), String.Join(vbLf, statements))
        Next
        If File.Exists(NotepadFiles) Then File.Delete(NotepadFiles)
    End Sub

    ''' <summary>
    ''' A plug-in made as the host makes it, with a flowsheet of blocks B1 (ports P1, P2) and B2
    ''' (port P3), a flow variable for each port and a marginal cost for each block.
    ''' </summary>
    Public Function NewPlugin(Optional ByVal visible As Boolean = False) As Main
        Start()
        Reset()
        Dim plugin As New Main(New TestApp With {.Visible = visible})
        For Each block As String In {"B1:P1,P2", "B2:P3"}
            Dim name As String = block.Split(":"c)(0)
            plugin.SteamSystem.UnitBlocks.Add(name, New UnitBlock With {.BlockName = name, .BlockID = name, .BlockPath = name, .nSegs = 1})
            For Each port As String In block.Split(":"c)(1).Split(","c).Concat({"MarginalCost"})
                If port <> "MarginalCost" Then plugin.SteamSystem.PortNames(port) = port
                plugin.SteamSystem.FlowVars(name & "." & port) = New ACMVar With {.BlockName = name, .BlockType = "Boiler", .VarType = port}
            Next
        Next
        Return plugin
    End Function

    Public Function Messages(ByVal plugin As Main) As List(Of String)
        Return CType(plugin.Application, TestApp).Messages
    End Function

    Public Sub Exec(ByVal db As String, ByVal sql As String)
        Using conn As New SqlConnection(ConnectionString(db)), command As New SqlCommand(sql, conn)
            conn.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The rows of a query, each as its values joined by |.
    ''' </summary>
    Public Function Rows(ByVal db As String, ByVal sql As String) As String()
        Dim table As New DataTable()
        Using adapter As New SqlDataAdapter(sql, ConnectionString(db))
            adapter.Fill(table)
        End Using
        Return table.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) Convert.ToString(v, CultureInfo.InvariantCulture)))).ToArray()
    End Function

    Public Function Flag(ByVal number As Integer) As String
        Return Rows("interface", "select FlagID from OptFlags where FlagNumber=" & number).Single()
    End Function

    ''' <summary>
    ''' Runs the steps in turn on the UI thread while the code under test shows its windows: a
    ''' step returns False until its window shows. Windows still open after 30 s are closed.
    ''' </summary>
    Public Sub Drive(ParamArray steps() As Func(Of Boolean))
        Dim pending As New Queue(Of Func(Of Boolean))(steps)
        Dim deadline As DateTime = DateTime.Now.AddSeconds(30)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   If DateTime.Now > deadline Then
                                       pending.Clear()
                                       Application.OpenForms.Cast(Of Form)().ToList().ForEach(Sub(f) f.Close())
                                   End If
                                   If pending.Count > 0 AndAlso pending.Peek()() Then pending.Dequeue()
                                   If pending.Count = 0 AndAlso Application.OpenForms.Count = 0 Then timer.Stop()
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>
    ''' Acts on the window of type T once it shows. The act is posted to the window, so that a
    ''' message box it brings up leaves the next step free to close it.
    ''' </summary>
    Public Function OnForm(Of T As Form)(ByVal act As Action(Of T)) As Func(Of Boolean)
        Return Function()
                   Dim shown As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible)
                   If shown IsNot Nothing Then shown.BeginInvoke(act, shown)
                   Return shown IsNot Nothing
               End Function
    End Function

    ''' <summary>
    ''' Closes the next message box, adding its text to texts.
    ''' </summary>
    Private ReadOnly closedBoxes As New HashSet(Of Form)

    Public Function OnMessageBox(ByVal texts As List(Of String)) As Func(Of Boolean)
        Return Function()
                   Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso Not closedBoxes.Contains(f) AndAlso f.GetType().Name = "MessageBoxForm")
                   If box Is Nothing Then Return False
                   closedBoxes.Add(box)
                   texts.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                   box.Controls.OfType(Of Button)().First().PerformClick()
                   Return True
               End Function
    End Function

    Public Sub Click(ByVal form As Form, ByVal button As String)
        CType(form.Controls.Find(button, True)(0), Button).PerformClick()
    End Sub

End Module
