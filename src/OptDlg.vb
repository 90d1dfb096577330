' A dialog that lets the user run two optimisation checks through an embedded control and open the
' files it writes. Each check first sets flag numbers 7 and 8 in the OptFlags table of the
' interface database, then has the control generate the matrix and solve. Each check puts flag 7
' or 8 back to 'No' only on its normal path. After the presolve check, the iteration log is
' rewritten so that MPS column names read as block, port and period text, unless the modeler
' option is MOSEL. Every message, phase change and run status from the control goes to the host's
' logger.
Imports AUOptMosel
Imports System.Data.SqlClient
Imports System.IO


''' <summary>
''' Thrown when the log rewrite fails while the host window is hidden, so the caller gets the error
''' instead of a message box.
''' </summary>
Public Class UserException
	Inherits Exception

	Private errorMsg As String = String.Empty

	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal Message As String)
		MyBase.New(Message)
		errorMsg = Message
	End Sub

End Class

Public Class OptDlg

	Private theSteamSystem As SteamSystem
	Private steamSysOle As Main


	Public Sub New(SteamSys As Main, SteamSystem As SteamSystem)

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		theSteamSystem = SteamSystem
		steamSysOle = SteamSys
		' The control takes its interface database and model directory from the host once, at
		' construction.
		OptControl1.InterfacePath = steamSysOle.GetInterfaceDB
		OptControl1.ModPath = steamSysOle.GetModPath

	End Sub

	Private Sub UpdateMsg(ByVal Msg As String) Handles OptControl1.Message, OptControl1.PhaseChange, OptControl1.RunStatus
		'call back function on getting a message from opt control dll
		steamSysOle.TextToLogger(Msg)
	End Sub


	Private Sub btnPresolveErrorCheck_Click(sender As Object, e As EventArgs) Handles btnPresolveErrorCheck.Click
		theSteamSystem.PrepareInput()
		'setup the options flags for the presolve error check run
		SqlUtility.ExecuteCommand("UPDATE [OptFlags] SET [FlagID]='No' WHERE [FlagNumber]=7", SqlUtility.InterfaceDBConn)
		'since A&MO 9.2, MPSnames are used in column name directly, hence, the RUN_LINOPT function 
		'>>will not execute SEARCH_AND_REPLACE_CONTS
		SqlUtility.ExecuteCommand("UPDATE [OptFlags] SET [FlagID]='Yes' WHERE [FlagNumber]=8", SqlUtility.InterfaceDBConn)
		OptControl1.SetShowMessageWindow(True)
		OptControl1.GenerateMatrix()
		OptControl1.SetDashICV("N_ITRACE", 1)
		OptControl1.SetDashICV("N_IFPRES", 1)
		OptControl1.RunLP()
		' A non-OK state after RunLP skips post-processing and the reset at the end, so flag 8
		' stays 'Yes'.
		If Not OptControl1.GetState.Equals("OK", StringComparison.CurrentCultureIgnoreCase) Then
			MsgBox("Failure during matrix generation")
			Exit Sub
		End If
		OptControl1.PostProcess()


		If Not theSteamSystem.ModelerOption.Equals("MOSEL", StringComparison.CurrentCultureIgnoreCase) Then
			SearchAndReplaceMPSnames()
		End If

		'Open log file
		If Not OptControl1.GetState.Equals("OK", StringComparison.CurrentCultureIgnoreCase) Then
			Dim modFilePath = GetModFilePath()
			Dim logFilePath = modFilePath + "\iteration.log"
			System.Diagnostics.Process.Start("notepad.exe", logFilePath)
		End If
		SqlUtility.ExecuteCommand("UPDATE [OptFlags] SET [FlagID]='No' WHERE [FlagNumber]=8", SqlUtility.InterfaceDBConn)
	End Sub

	Private Sub SearchAndReplaceMPSnames()
		Dim modFilePath = GetModFilePath()
		Dim logFilePath = modFilePath + "\iteration.log"
		Dim newLogFilePath = modFilePath + "\iteration1.log"

		Dim selectStmt = "select * from [MPSnames]"
		Dim adapter As New SqlDataAdapter(selectStmt, SqlUtility.InterfaceDBConn)
		Dim mpsDB As DataTable = New DataTable
		adapter.Fill(mpsDB)

		Try
			Using writer As New StreamWriter(newLogFilePath)
				Dim lnData As String

				Using reader As New StreamReader(logFilePath)
					Do While reader.Peek() >= 0
						lnData = reader.ReadLine()
						If lnData.StartsWith("column", StringComparison.CurrentCultureIgnoreCase) Then
							Dim mpsName = lnData
							' Drops the seven characters of "column " so that only the name is
							' left, e.g. "column X12  " gives "X12".
							mpsName = mpsName.Substring(7)
							mpsName = mpsName.TrimEnd()
							' Built before any BlckO rewrite, so the replacement matches the name
							' exactly as it appears in the log.
							Dim stdMPSname = String.Format("column {0}", mpsName)
							If mpsName.StartsWith("BlckO") Then
								mpsName = "BlockOn" + mpsName.Substring(6)
							End If
							' Single quotes are doubled to keep the DataTable filter valid; if
							' several rows match, the last one is used.
							Dim foundRows = mpsDB.Select(String.Format("[MPSname]='{0}'", mpsName.Replace("'", "''")))
							If foundRows.Length > 0 Then
								Dim row = foundRows(foundRows.Length - 1)
								Dim blockID As String = CStr(row("BlockID"))
								Dim portID As String = CStr(row("PortID"))
								Dim timePeriod As String = CStr(row("TimePeriod"))
								Dim tstep = timePeriod.TrimEnd()
								Dim stepText As String
								' A blank period gives no " for" part; period "3 " gives "B1 P2
								' for 3 in period 3 ".
								If (tstep = String.Empty) Then
									stepText = String.Empty
								Else
									stepText = " for " + tstep
								End If
								Dim aupName = String.Format("{0} {1}{2} in period {3}", blockID, portID, stepText, timePeriod)
								lnData = lnData.Replace(stdMPSname, aupName)
							End If
						End If
						writer.WriteLine(lnData)
					Loop
				End Using
			End Using

			' Output goes to iteration1.log and replaces the original only after both streams
			' close, so a failure while reading leaves the original log in place.
			File.Delete(logFilePath)
			FileSystem.Rename(newLogFilePath, logFilePath)
		Catch ex As Exception
			' With the host window hidden, the error goes to the caller; otherwise the user sees
			' it here.
			If Not steamSysOle.AUIsVisible Then
				Throw New UserException(ex.Message)
			Else
				MsgBox(ex.Message)
			End If
		End Try
	End Sub


	Private Sub btnErrorTracking_Click(sender As Object, e As EventArgs) Handles btnErrorTracking.Click
		SqlUtility.ExecuteCommand("UPDATE [OptFlags] SET [FlagID]='Yes' WHERE [FlagNumber]=7", SqlUtility.InterfaceDBConn)
		SqlUtility.ExecuteCommand("UPDATE [OptFlags] SET [FlagID]='No' WHERE [FlagNumber]=8", SqlUtility.InterfaceDBConn)

		OptControl1.GenerateMatrix()
		OptControl1.Optimise()
		OptControl1.UpdateOptResults()
		OptControl1.PostProcess()

		' ProcessOutput fills ErrorList; here only the empty case is reported, as a log line.
		theSteamSystem.ProcessOutput(1)

		'do error checking and report as appropriate
		If theSteamSystem.ErrorList.Count = 0 Then
			steamSysOle.TextToLogger("No errors detected during error tracking")
		End If
		SqlUtility.ExecuteCommand("UPDATE [OptFlags] SET [FlagID]='No' WHERE [FlagNumber]=7", SqlUtility.InterfaceDBConn)
	End Sub

	''' <summary>
	''' Every log and model path in this dialog starts from this directory, joined with a backslash.
	''' </summary>
	Private Function GetModFilePath() As String
		Return steamSysOle.GetModPath()
	End Function

	Private Sub btnViewLogFile_Click(sender As Object, e As EventArgs) Handles btnViewLogFile.Click
		Dim modFilePath = GetModFilePath()
		Dim logFilePath = modFilePath + "\iteration.log"
		System.Diagnostics.Process.Start("notepad.exe", logFilePath)
	End Sub

	Private Sub btnViewLPModel_Click(sender As Object, e As EventArgs) Handles btnViewLPModel.Click
		Dim modFilePath = GetModFilePath()
		Dim logFilePath = modFilePath + "\AspenUtils.lp"
		System.Diagnostics.Process.Start("notepad.exe", logFilePath)
	End Sub

	Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
		Me.Close()
	End Sub

	Private Sub OptDlg_Load(sender As Object, e As EventArgs) Handles Me.Load

	End Sub

	Private Sub OptControl1_Load(sender As Object, e As EventArgs) Handles OptControl1.Load
		' The message window is also switched on again before each presolve run.
		OptControl1.SetShowMessageWindow(True)
	End Sub
End Class
