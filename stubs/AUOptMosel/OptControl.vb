' Stand-in for the outside optimiser control (namespace AUOptMosel), which cannot be had here.
' It keeps the control's members that the plug-in calls and does their plain work on the
' interface database: one column for each OptInput row, a presolve check of the column bounds,
' and each column at its lower bound as the solution. No real solver runs.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO

Public Class OptControl
    Inherits UserControl

    Public Event Message(ByVal Msg As String)
    Public Event PhaseChange(ByVal Msg As String)
    Public Event RunStatus(ByVal Msg As String)

    'Connection string to the interface database
    Public Property InterfacePath As String
    'Model folder, where the LP file and iteration.log are written
    Public Property ModPath As String

    Private Class MatrixColumn
        Public MPSname, BlockName, BlockID, PortName, PortID As String
        Public TimePeriod As Integer
        Public Min, Max, Value As Double
    End Class

    Private ReadOnly txtMessages As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Visible = False}
    Private ReadOnly dashICV As New Dictionary(Of String, Integer)
    Private columns As New List(Of MatrixColumn)
    Private infeasible As New List(Of MatrixColumn)
    Private state As String = "NO MATRIX"

    Public Sub New()
        Controls.Add(txtMessages)
    End Sub

    Public Sub SetShowMessageWindow(ByVal Show As Boolean)
        txtMessages.Visible = Show
    End Sub

    Public Sub SetDashICV(ByVal Name As String, ByVal Value As Integer)
        dashICV(Name) = Value
    End Sub

    ''' <summary>
    ''' "OK" when the last step ran and, after PostProcess, when no column was infeasible; else a
    ''' word for the failure.
    ''' </summary>
    Public Function GetState() As String
        Return state
    End Function

    Private Sub Report(ByVal Kind As String, ByVal Msg As String)
        txtMessages.AppendText(Msg & Environment.NewLine)
        Select Case Kind
            Case "Phase" : RaiseEvent PhaseChange(Msg)
            Case "Status" : RaiseEvent RunStatus(Msg)
            Case Else : RaiseEvent Message(Msg)
        End Select
    End Sub

    Private Function Command(ByVal sql As String, ByVal conn As SqlConnection, ParamArray values() As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, conn)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return cmd
    End Function

    ''' <summary>
    ''' Makes one column for each OptInput row, rewrites MPSnames with the columns' names and
    ''' writes the LP file with the columns' bounds.
    ''' </summary>
    Public Sub GenerateMatrix()
        Report("Phase", "Generating matrix")
        columns = New List(Of MatrixColumn)
        Using conn As New SqlConnection(InterfacePath)
            conn.Open()
            Using reader As SqlDataReader = Command("select [TimePeriod],[BlockName],[BlockID],[PortName],[PortID],[Min],[Max] from [OptInput]", conn).ExecuteReader()
                While reader.Read()
                    columns.Add(New MatrixColumn With {
                        .MPSname = "C" & (columns.Count + 1), .TimePeriod = CInt(reader(0)),
                        .BlockName = reader(1).ToString(), .BlockID = reader(2).ToString(),
                        .PortName = reader(3).ToString(), .PortID = reader(4).ToString(),
                        .Min = If(reader.IsDBNull(5), 0.0, CDbl(reader(5))),
                        .Max = If(reader.IsDBNull(6), 0.0, CDbl(reader(6)))})
                End While
            End Using
            Command("delete from [MPSnames]", conn).ExecuteNonQuery()
            For Each col As MatrixColumn In columns
                Command("insert into [MPSnames] values(@p0,@p1,@p2,@p3)", conn, col.MPSname, col.BlockID, col.PortID, CStr(col.TimePeriod)).ExecuteNonQuery()
            Next
        End Using
        Using lp As New StreamWriter(Path.Combine(ModPath, "AspenUtils.lp"))
            lp.WriteLine("\ One column for each optimisation input, with its bounds")
            lp.WriteLine("Bounds")
            For Each col As MatrixColumn In columns
                lp.WriteLine(String.Format(CultureInfo.InvariantCulture, " {0} <= {1} <= {2}", col.Min, col.MPSname, col.Max))
            Next
            lp.WriteLine("End")
        End Using
        state = "OK"
        Report("Phase", String.Format("Matrix generated with {0} columns", columns.Count))
    End Sub

    ''' <summary>
    ''' The presolve: a column whose lower bound exceeds its upper bound is infeasible. Returns
    ''' False, with the state NO MATRIX, when there is no column.
    ''' </summary>
    Private Function CheckBounds() As Boolean
        infeasible = columns.Where(Function(col) col.Min > col.Max).ToList()
        state = If(columns.Count = 0, "NO MATRIX", "OK")
        Return columns.Count > 0
    End Function

    ''' <summary>
    ''' Runs the presolve and writes iteration.log; with N_IFPRES = 1 each infeasible column is
    ''' listed in it, with its reason on the next line.
    ''' </summary>
    Public Sub RunLP()
        Report("Phase", "Presolve")
        If Not CheckBounds() Then Exit Sub
        Using log As New StreamWriter(Path.Combine(ModPath, "iteration.log"))
            log.WriteLine(String.Format("Presolve of {0} columns", columns.Count))
            If dashICV.ContainsKey("N_IFPRES") AndAlso dashICV("N_IFPRES") = 1 Then
                For Each col As MatrixColumn In infeasible
                    log.WriteLine("column " & col.MPSname)
                    log.WriteLine(String.Format(CultureInfo.InvariantCulture, "   lower bound {0} exceeds upper bound {1}", col.Min, col.Max))
                Next
            End If
            log.WriteLine(String.Format("{0} infeasible columns", infeasible.Count))
        End Using
    End Sub

    ''' <summary>
    ''' The same check as RunLP, then each column takes its lower bound.
    ''' </summary>
    Public Sub Optimise()
        Report("Phase", "Optimising")
        If Not CheckBounds() Then Exit Sub
        For Each col As MatrixColumn In columns
            col.Value = col.Min
        Next
    End Sub

    ''' <summary>
    ''' Rewrites OptResults with a Flow row for each column.
    ''' </summary>
    Public Sub UpdateOptResults()
        Using conn As New SqlConnection(InterfacePath)
            conn.Open()
            Command("delete from [OptResults]", conn).ExecuteNonQuery()
            For Each col As MatrixColumn In columns
                Command("insert into [OptResults] values(@p0,@p1,@p2,@p3,@p4,@p5,'Flow')", conn, col.TimePeriod, col.BlockID, col.PortID, col.BlockName, col.PortName, col.Value).ExecuteNonQuery()
            Next
        End Using
        Report("Message", String.Format("{0} results written", columns.Count))
    End Sub

    ''' <summary>
    ''' Sets the state to the outcome of the last run, INFEASIBLE when a column was infeasible,
    ''' and raises RunStatus with it.
    ''' </summary>
    Public Sub PostProcess()
        If state = "OK" AndAlso infeasible.Count > 0 Then state = "INFEASIBLE"
        Report("Status", "Run status: " & state)
    End Sub

End Class
