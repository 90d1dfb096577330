' Holds the optimisation model of a utility flowsheet and moves it between in-memory dictionaries,
' an interface SQL database and COM components created by ProgID. PrepareInput checks the OptInput
' and tblContracts rows against UnitBlocks, PortNames and VarNames and records problems in
' ErrorList. It then calls RunParseCalculations, which adds ConsVal rows built from the PData
' values it collected. Optimise refuses to run while ErrorList has entries and otherwise hands
' control to ArrayManager. ProcessOutput reads one period's OptResults and MargCost into StrmVars
' and FlowVars and sets ResultsPresent, which CreateOptInput later uses to write those values into
' OptInput once.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Text

''' <summary>
''' The class changes values in UnitBlocks, PortNames, StrmVars, FlowVars and the Parse dictionaries
''' but never adds keys to them. They must be loaded before PrepareInput, ProcessOutput,
''' CreateOptInput or PopulateEquipmentMap run, because several lookups use Item and throw on a
''' missing key.
''' </summary>
Public Class SteamSystem

    Public ProdPath As String
    Public FilePath As String

    'Connection string to interface database e.g. "Dsn=AU_Interface_DB"
    Public InterfaceDB As String
    ''' <summary>
    ''' Keyed by block name. PrepareInput looks up the OptInput BlockName here, ProcessOutput looks
    ''' up the OptResults BlockID here, and RunParseCalculations reads nSegs from it.
    ''' </summary>
    Public UnitBlocks As New Dictionary(Of String, UnitBlock)
    ''' <summary>
    ''' Filled only by PopulateEquipmentMap, keyed by block path. Each list holds one PropertyRecord
    ''' per profilable variable of that block.
    ''' </summary>
    Public Equipments As New Dictionary(Of String, List(Of PropertyRecord))
    ''' <summary>
    ''' The same map is queried with the PortName column in PrepareInput and with the PortID column
    ''' in ProcessOutput. A key must therefore match whichever column is being read.
    ''' </summary>
    Public PortNames As New Dictionary(Of String, String)
    ''' <summary>
    ''' Keyed by the BlockID of OptResults rows whose ResultType is Strm. ProcessOutput writes the
    ''' period's stream value back into each entry.
    ''' </summary>
    Public StrmVars As New Dictionary(Of String, ACMStrm)
    ''' <summary>
    ''' Maps a full variable name to its short name of at most eight characters, as produced by
    ''' GetShortName. PrepareInput also accepts a port name found here.
    ''' </summary>
    Private VarNames As New Dictionary(Of String, String)
    ''' <summary>
    ''' Records every short name already handed out, so that GetShortName can keep them distinct.
    ''' The stored value is the next suffix counter, or 1 when no clash occurred.
    ''' </summary>
    Private VarIDs As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Keyed "block.port.period" with the Max value of each PData row of OptInput.
    ''' RunParseCalculations reads it to substitute equation placeholders, and the first row for a
    ''' key wins.
    ''' </summary>
    Public PDValue As New Dictionary(Of String, Double)
    ''' <summary>
    ''' Placeholder text keyed "ID.n" with n counting from 1 without gaps. RunParseCalculations
    ''' stops at the first missing n.
    ''' </summary>
    Public ParseVariables As New Dictionary(Of String, String)
    ''' <summary>
    ''' Maps an equation ID of the form "block.name" to the equation type that SetConsValue stores
    ''' as the PortName.
    ''' </summary>
    Public ParseLHS As New Dictionary(Of String, String)
    ''' <summary>
    ''' Equation text keyed "ID.segment", one entry for each segment of the block.
    ''' </summary>
    Public ParseEqns As New Dictionary(Of String, String)

    ''' <summary>
    ''' Period-1 base-case rows loaded by ReadOptInputData and keyed "block.port.period".
    ''' </summary>
    Private colOptInputData As New Dictionary(Of String, OptInputData)
    ''' <summary>
    ''' Override rows for one period, reloaded by ReadModData on every pass of
    ''' CreateOptInputForRange.
    ''' </summary>
    Private colOptInputModData As New Dictionary(Of String, OptInputData)

    ''' <summary>
    ''' Any entry, including an empty string, makes Optimise return 99 without solving.
    ''' </summary>
    Public ErrorList As New List(Of String)

    ''' <summary>
    ''' Keys take the forms "block.port", "block.port.MVvalue" and "block.MarginalCost".
    ''' ProcessOutput, CreateOptInput and PopulateEquipmentMap all depend on these exact formats.
    ''' </summary>
    Public FlowVars As New Dictionary(Of String, ACMVar)

    Public NumBlocks As Integer

    Public CutOff As Double
    Public OptCr As Double
    Public ZeroTol As Double
    Public HotStandbyValue As Double
    Public MaxNumSolutions As Integer
    Public MaxNumNodes As Integer
    Public MaxTime As Integer
    Public CutStrat As Integer
    Public Presolve As Integer

    ''' <summary>
    ''' Stored as 0 or 1. EditOptSettings maps it to and from the dialog's MargCosts check box.
    ''' </summary>
    Public CalcMarginalCosts As Integer

    Public NumPeriods As Integer
    ''' <summary>
    ''' The string settings below hold "Yes" or "No" where EditOptSettings sets them, and
    ''' SetGlobalSettingsInDB writes them into OptFlags as they are.
    ''' </summary>
    Public MultiPeriodRunMode As String
    Public DemProfile As String
    Public AvailProfile As String
    Public CtrctSel As String
    Public OnLineRun As String
    Public HotStandBy As String
    Public ACMInit As String
    Public StartupShutdown As String
    Public OptObj As String
    Public StartupShutdownForbidden As String
    Public FlowsheetUpdateOption As String
    Public SnapshotForRecon As String
    Public LoadSheddingEnabled As Boolean
    ''' <summary>
    ''' Once set, PrepareInput, CreateOptInput and Optimise all return early without doing any work.
    ''' </summary>
    Public TerminateRun As Boolean = False

    ''' <summary>
    ''' Left as Nothing by the parameterless constructor. Methods that log, show messages or open
    ''' the profile or tariff databases need the instance built with a Main.
    ''' </summary>
    Private steamSysOle As Main

    'Registry keys of the optimiser's settings (HKLM) and of the profile data editor (HKCU)
    Public Const DashRegPath As String = "SOFTWARE\AspenTech\Aspen Utilities\38.0\Dash"
    Public Const ProfileRegPath As String = "SOFTWARE\AspenTech\Aspen Utilities\38.0\Data Editors\Profile"

    ''' <summary>
    ''' Reads the modeler name from the local-machine registry. When the value is absent or empty it
    ''' falls back to a fixed default name.
    ''' </summary>
    Public ReadOnly Property ModelerOption() As String
        Get
            Dim ModelerName As String
            ModelerName = RegUtility.GetRegString(DashRegPath, "ModelerOption", RegUtility.AURegHkey.AULocalMachine)
            If ModelerName = String.Empty Then ModelerName = "MOSEL"
            Return ModelerName

        End Get

    End Property

    ''' <summary>
    ''' Sets solver defaults that EditOptSettings later shows in the dialog and may replace. The
    ''' other constructor runs this one first.
    ''' </summary>
    Public Sub New()

        OptCr = 10
        CutOff = 6000000000000.0  '6.0E+12 big M
        MaxTime = 600
        MaxNumSolutions = 1
        MaxNumNodes = 15000
        'Cut off type
        CutStrat = 2
        ZeroTol = 0.000001
        Presolve = 1

    End Sub

    Public Sub New(ByVal SteamSys As Main)
        ' Runs the default constructor first, so the solver defaults are in place before the host
        ' object and the interface database are attached.
        Me.New()
        steamSysOle = SteamSys
        Me.InterfaceDB = SteamSys.GetInterfaceDB
    End Sub

    ''' <summary>
    ''' Returns a cached short name when one exists. Otherwise it truncates to eight characters and
    ''' replaces the tail with a counter until the name is unused. For example, "BoilerFlowRate"
    ''' gives "BoilerFl"; if that is taken, it tries "BoilerF1", then "BoilerF2", and from the tenth
    ''' try onward "Boiler10", "Boiler11" and so on. Names of eight characters or fewer are kept
    ''' unchanged.
    ''' </summary>
    Public Function GetShortName(ByVal VarName As String) As String
        Dim ID As Integer = 1
        If VarNames.ContainsKey(VarName) Then
            Return VarNames.Item(VarName)
        Else
            ' Names longer than eight characters are shortened. The loop keeps the length at eight
            ' by cutting one character for counters below 10 and two characters for larger
            ' counters.
            If VarName.Length > 8 Then
                GetShortName = VarName.Substring(0, 8)
                While VarIDs.ContainsKey(GetShortName)
                    If ID < 10 Then
                        GetShortName = String.Format("{0}{1}", GetShortName.Substring(0, 7), ID)
                    Else
                        GetShortName = String.Format("{0}{1}", GetShortName.Substring(0, 6), ID)
                    End If
                    ID += 1
                End While
            Else
                GetShortName = VarName
            End If
            ' Both maps are updated together, so a repeated call with the same VarName returns the
            ' cached name at once.
            VarIDs.Add(GetShortName, ID)
            VarNames.Add(VarName, GetShortName)
        End If

    End Function

    ''' <summary>
    ''' Returns 99 to signal that no optimisation ran, either because errors were found or because
    ''' the run was terminated. Otherwise it returns whatever DashMainLP returns.
    ''' </summary>
    Public Function Optimise() As Integer
        Dim i As Integer
        Dim sError As String
        Dim MyArrayManager As ArrayManager

        'Execute optimisation
        If ErrorList.Count > 0 Then
            steamSysOle.TextToLogger("The following errors have been detected:")
            For Each sError In ErrorList
                steamSysOle.TextToLogger(sError)
            Next
            i = 99
        ElseIf Me.TerminateRun Then
            i = 99
        Else
            ' ArrayManager is given this object and the host, so it works on the dictionaries and
            ' settings filled before this call.
            MyArrayManager = New ArrayManager(Me, Me.steamSysOle)
            Try
                i = MyArrayManager.DashMainLP()
            Catch ex As Exception
                sError = "Error during optimisation:" & ex.Message
                ' In interactive mode the failure is shown to the user and reported as 99.
                ' Otherwise the message goes to the host and UserException carries the failure to
                ' the caller.
                If steamSysOle.AUIsVisible Then
                    MsgBox(sError)
                    i = 99
                Else
                    steamSysOle.SetErrorString(sError)
                    Throw New UserException()
                End If
            End Try

        End If

        Return i

    End Function

    ''' <summary>
    ''' Validates every OptInput row against the flowsheet and fills in missing BlockID and PortID
    ''' columns. It then rewrites BlockID and PortID for every tblContracts row and finally
    ''' generates the ConsVal rows. Validation problems are added to ErrorList instead of stopping
    ''' the run.
    ''' </summary>
    Public Sub PrepareInput()
        Dim es As String
        Dim Stmt As String
        Dim lClause, TableName As String
        Dim da As SqlDataAdapter
        Dim dt As DataTable
        Dim r As DataRow
        Dim cmdText As String
        Dim portName, portID, blockName, blockID As String
        Dim Period As Integer
        Dim propertyValue As Double
        Dim hasPeriodNum As Boolean = False
        Dim hasPeriodLength As Boolean = False

        Dim PData As String

        If TerminateRun Then Exit Sub

        Stmt = "select * from [OptInput]"
        da = New SqlDataAdapter(Stmt, SqlUtility.InterfaceDBConn)
        dt = New DataTable()
        ' SqlDataAdapter.Fill opens the connection when it is closed and closes it again
        ' afterwards, so no explicit Open is needed here.
        da.Fill(dt)

        ' Update statements are collected and run as one batch after the loop. An exception in any
        ' row ends the method before that batch runs.
        Dim updateStmts As New List(Of String)
        If dt.Rows.Count > 0 Then
            For Each r In dt.Rows
                Try
                    portName = CStr(r.Item("PortName"))
                    blockName = CStr(r.Item("BlockName"))
                    PData = CStr(r.Item("DataType"))
                    Period = CInt(r.Item("TimePeriod"))
                    propertyValue = CDbl(r.Item("Max"))
                    ' These two marker rows must be present for the run to be valid; the checks
                    ' after the loop rely on the flags set here.
                    If blockName.Equals("Plength") Then
                        hasPeriodLength = True
                    ElseIf blockName.Equals("NumPeriods") Then
                        hasPeriodNum = True
                        ' The Double is turned into text and then parsed as an integer. A whole
                        ' value such as 24 parses, but a fractional value such as 2.5 throws and
                        ' is reported as a database error.
                        NumPeriods = Integer.Parse(CStr(propertyValue))
                    End If

                    ' The comparison here ignores case. The data-type tests further down compare
                    ' case-sensitively.
                    If PData.Equals("PData", StringComparison.CurrentCultureIgnoreCase) Then
                        ' For example, block "B1", port "Load" and period 3 give the key
                        ' "B1.Load.3". Only the first row for a key is kept.
                        Dim key As String = String.Format("{0}.{1}.{2}", blockName, portName, Period)
                        If Not PDValue.ContainsKey(key) Then
                            PDValue.Add(key, propertyValue)
                        End If
                    End If
                    'Check block name in row is in Unitblocks dictionary
                    If UnitBlocks.ContainsKey(blockName) Then

                        blockID = UnitBlocks.Item(blockName).BlockID
                    Else
                        'Flow, Mode, OnOff and BV data need a block in the flowsheet
                        blockID = "Error"
                        ' Data types other than Flow, Mode, OnOff and BV may name a block that is
                        ' not in the flowsheet, and they keep the block name as their ID.
                        If PData <> "Flow" And PData <> "Mode" And PData <> "OnOff" And PData <> "BV" Then
                            blockID = blockName
                        Else
                            es = String.Format("Block {0} in profile data does not exist in the flowsheet", blockName)
                            ErrorList.Add(es)
                            ' DeleteProfile returns an empty string when no matching profile
                            ' exists, and that empty string is still added to ErrorList.
                            ErrorList.Add(DeleteProfile(blockName, portName))
                            ' Skips the port check and the ID update for this row, because its
                            ' profile has just been removed.
                            Continue For
                        End If
                    End If


                    'Check portName exists in dictionary
                    If PortNames.ContainsKey(portName) Then
                        portID = PortNames.Item(portName)
                    Else
                        'Check port exists in the variable dictionary or is a known profile data type
                        portID = "Error"
                        ' A port name is accepted if it is "None", a known variable name, or a
                        ' name that is valid for the row's data type. Otherwise it stays "Error"
                        ' and is reported.
                        If portName = "None" Then
                            portID = portName
                        ElseIf VarNames.ContainsKey(portName) Then
                            portID = VarNames.Item(portName)
                        Else
                            If PData = "NumPeriods" Or PData = "RunPeriod" Or PData = "Length" Then
                                portID = portName

                            ElseIf PData = "OnOff" And portName = "OnOff" Then
                                portID = portName
                            ElseIf PData = "Segment" And Left(portName, 3) = "Seg" Then
                                portID = portName
                            ElseIf PData = "Price" Or PData = "Param" Or PData = "Target" Or PData = "Custom" Then
                                portID = portName
                            End If


                        End If
                    End If
                    If portID = "Error" Then
                        es = String.Format("Port {0} of Block {1} in profile data does not exist in the flowsheet", portName, blockName)
                        ErrorList.Add(es)
                    End If

                    ' Only rows lacking an ID are updated, and the block and port names are
                    ' written into the ID columns.
                    If IsDBNull(r.Item("BlockID")) Or IsDBNull(r.Item("PortID")) Then

                        cmdText = String.Format(CultureInfo.InvariantCulture,
                          String.Format("update [OptInput] set BlockID='{0}',PortID='{1}' where BlockName='{2}' and PortName='{3}' and TimePeriod={4}",
                        SqlText(blockName), SqlText(portName), SqlText(blockName), SqlText(portName), Period))
                        updateStmts.Add(cmdText)
                    End If

                Catch ex As Exception
                    es = String.Format("Database Error:  {0}", ex.Message)
                    ErrorList.Add(es)
                    es = "Database write error: Please check version of interface database"
                    If steamSysOle.AUIsVisible Then
                        MsgBox(es)
                    Else
                        Throw New UserException()
                    End If
                    Exit Sub
                End Try

            Next

            ' Only one of the two messages is added. When both markers are missing, only the
            ' message about the period length is reported.
            If hasPeriodLength = False Then
                es = "Undefined optimisation period length, please transfer profile data"
                ErrorList.Add(es)
            ElseIf hasPeriodNum = False Then
                es = "The number of optimisation periods is undefined, please transfer profile data"
                ErrorList.Add(es)
            End If
        Else
            es = "No profile data has been transferred for optimisation"
            ErrorList.Add(es)
        End If
        ' Runs even when OptInput was empty, in which case the list holds no statements.
        SqlUtility.ExecuteCommands(updateStmts, SqlUtility.InterfaceDBConn)


        updateStmts.Clear()
        ' Every contract row receives an update statement, with "Error" written as the PortID when
        ' the port is unknown. The assignments to r only change the in-memory table.
        TableName = "tblContracts"
        lClause = "select * from " & TableName
        da = New SqlDataAdapter(lClause, SqlUtility.InterfaceDBConn)
        dt = New DataTable()
        da.Fill(dt)

        For Each r In dt.Rows
            Try
                portName = CStr(r.Item("PortName"))
                blockName = CStr(r.Item("BlockName"))
                If UnitBlocks.ContainsKey(blockName) Then
                    blockID = UnitBlocks.Item(blockName).BlockID
                Else
                    blockID = "Error"
                    es = String.Format("Block {0} in {1} cost data does not exist in the flowsheet", blockName, TableName)
                    ErrorList.Add(es)
                    ' The contract and its tiers are deleted, and a summary of what was removed is
                    ' added to the error list.
                    ErrorList.Add(DeleteContract(blockName, portName))
                    Continue For
                End If
                r.Item("BlockID") = blockID
                'check portNames dictionary
                If PortNames.ContainsKey(portName) Then
                    portID = PortNames.Item(portName)
                Else
                    portID = "Error"
                    es = String.Format("Port {0} of Block {1} in {2} cost data does not exist in the flowsheet", portName, blockName, TableName)
                    ErrorList.Add(es)
                End If
                r.Item("PortID") = portID
                cmdText = String.Format(CultureInfo.InvariantCulture,
                    "update tblContracts set BlockID='{0}', PortID='{1}' where UtilityRef='{2}'",
                    SqlText(blockID), SqlText(portID), SqlText(r.Item("UtilityRef")))
                updateStmts.Add(cmdText)


            Catch ex As Exception
                es = String.Format("Database Error: {0}", ex.Message)
                ErrorList.Add(es)
                es = "Database write error: Please check version of interface database"
                If steamSysOle.AUIsVisible Then
                    MsgBox(es)
                Else
                    Throw New UserException()
                End If
                Exit Sub
            End Try
        Next
        SqlUtility.ExecuteCommands(updateStmts, SqlUtility.InterfaceDBConn)

        'Run calculations for specification blocks and revise the ConsVal values in the database
        RunParseCalculations()


    End Sub
    ''' <summary>
    ''' Looks up the first equipment property of this block and port with profile type 107 or 108.
    ''' It builds a summary from its area, units and the first availability or demand limits, then
    ''' deletes the property, variable-map and profile-value rows. It returns the summary, or an
    ''' empty string when no property matches.
    ''' </summary>
    Private Function DeleteProfile(ByVal blockName As String, ByVal portName As String) As String

        Dim cnProfile As SqlClient.SqlConnection = SqlUtility.GetConnection(steamSysOle.GetProfileDB)
        cnProfile.Open()
        Dim sbError As New StringBuilder()

        Dim Stmt As String = String.Format("select * from tblEquipmentProperties where EquipmentID='{0}' and PortName='{1}' and (ProfileType=107 or ProfileType=108)", SqlText(blockName), SqlText(portName))
        Dim objCmd As New SqlClient.SqlCommand(Stmt, cnProfile)
        Dim objDataReader As SqlClient.SqlDataReader = objCmd.ExecuteReader
        If Not objDataReader.HasRows Then
            cnProfile.Close()
            DeleteProfile = String.Empty
        Else
            Try
                objDataReader.Read()
                Dim Legend As String = objDataReader.Item("Legend").ToString
                Dim units As String = objDataReader.Item("UnitsId").ToString

                Stmt = "select * from tblAreas where ID=@AreaID"
                Dim objCmd2 As SqlClient.SqlCommand = New SqlClient.SqlCommand(Stmt, cnProfile)
                objCmd2.Parameters.AddWithValue("@AreaID", objDataReader.Item("AreaName"))
                ' A SqlConnection allows only one open data reader unless multiple active result
                ' sets are enabled. Each reader is therefore closed before the next command is
                ' executed.
                objDataReader.Close()

                Dim objDataReader2 As SqlClient.SqlDataReader = objCmd2.ExecuteReader
                objDataReader2.Read()
                Dim areaName As String = objDataReader2.Item("AreaName").ToString
                objDataReader2.Close()
                Dim Min As Double
                Dim Max As Double

                Stmt = String.Format("select * from tblAvailabilityProfileValues where AvailabilityVarId='{0}.{1}.A1'", SqlText(blockName), SqlText(portName))
                Dim objCmd3 As SqlClient.SqlCommand = New SqlClient.SqlCommand(Stmt, cnProfile)
                objDataReader = objCmd3.ExecuteReader
                If objDataReader.HasRows Then
                    objDataReader.Read()
                    Min = CDbl(objDataReader.Item("AvailabilityMin"))
                    Max = CDbl(objDataReader.Item("AvailabilityMax"))
                Else
                    objDataReader.Close()
                    'select from demand
                    Stmt = String.Format("select * from tblDemandProfileValues where DemandProfileVarId='{0}.{1}.D1'", SqlText(blockName), SqlText(portName))
                    Dim objCmd4 As SqlClient.SqlCommand = New SqlClient.SqlCommand(Stmt, cnProfile)
                    objDataReader = objCmd4.ExecuteReader
                    objDataReader.Read()
                    Min = CDbl(objDataReader.Item("DemandMin"))
                    Max = CDbl(objDataReader.Item("DemandMax"))
                End If

                sbError.AppendLine("Delete profile...")
                sbError.AppendLine(String.Format("Block Name: {0}, Port Name: {1}, Legend: {2}, Area: {3}, Units: {4}, Min: {5}, Max: {6}", blockName, portName, Legend, areaName, units, Min, Max))

            Finally
                cnProfile.Close()
            End Try

            ' The deletes run only after the summary has been built, so the message records the
            ' values as they were before removal.
            SqlUtility.ExecuteCommand(String.Format("delete from tblEquipmentProperties where EquipmentID='{0}' and PortName='{1}'", SqlText(blockName), SqlText(portName)), cnProfile)
            SqlUtility.ExecuteCommand(String.Format("delete from tblDemandVarMap where ID like'{0}.{1}.D1'", SqlText(blockName), SqlText(portName)), cnProfile)
            SqlUtility.ExecuteCommand(String.Format("delete from tblDemandProfileValues where DemandProfileVarId like'{0}.{1}.D1'", SqlText(blockName), SqlText(portName)), cnProfile)
            SqlUtility.ExecuteCommand(String.Format("delete from tblAvailVarMap where ID like'{0}.{1}.A1'", SqlText(blockName), SqlText(portName)), cnProfile)
            SqlUtility.ExecuteCommand(String.Format("delete from tblAvailabilityProfileValues where AvailabilityVarId like'{0}.{1}.A1'", SqlText(blockName), SqlText(portName)), cnProfile)

            DeleteProfile = sbError.ToString

        End If

    End Function

    ''' <summary>
    ''' Reads the first contract of this block and port and every tier of that contract into a
    ''' summary. It then deletes the contract and its tiers from the tariff database and the tiers
    ''' from the interface database. It returns an empty string when no contract matches.
    ''' </summary>
    Private Function DeleteContract(ByVal blockName As String, ByVal portName As String) As String

        Dim cnTariff As SqlClient.SqlConnection = SqlUtility.GetConnection(steamSysOle.GetTariffDB)
        cnTariff.Open()
        Dim sbError As New StringBuilder()

        Dim Stmt As String = String.Format("select * from tblContracts where BlockName='{0}' and PortName='{1}'", SqlText(blockName), SqlText(portName))
        Dim objCmd As New SqlClient.SqlCommand(Stmt, cnTariff)
        Dim objDataReader As SqlClient.SqlDataReader = objCmd.ExecuteReader

        If Not objDataReader.HasRows Then
            cnTariff.Close()
            DeleteContract = String.Empty
        Else
            objDataReader.Read()
            Dim ctrctName As String = objDataReader.Item("UtilityRef").ToString
            Dim ctrctType As String = objDataReader.Item("ContractType").ToString
            Dim units As String = objDataReader.Item("DisplayUnit").ToString

            sbError.AppendLine("Delete contract...")
            sbError.AppendLine(String.Format("Contract Name: {0}, Block Name: {1}, Port Name: {2}, Contract Type: {3}, Units: {4}", ctrctName, blockName, portName, ctrctType, units))
            ' The contract reader is closed before the tier query runs on the same connection.
            objDataReader.Close()

            Stmt = String.Format("select * from Tiers where UtilityRef='{0}'", SqlText(ctrctName))
            Dim objCmd2 As SqlClient.SqlCommand = New SqlClient.SqlCommand(Stmt, cnTariff)

            objDataReader = objCmd2.ExecuteReader
            If objDataReader.HasRows Then

                While objDataReader.Read
                    Dim tierName As String = objDataReader.Item("TierID").ToString
                    Dim Legend As String = objDataReader.Item("PeriodSetID").ToString
                    Dim Priority As String = objDataReader.Item("Priority").ToString
                    Dim Min, Max As Double
                    ' ByTotal equal to 0 selects the usage limits; any other value selects the
                    ' rate limits.
                    If objDataReader.Item("ByTotal") = 0 Then 'by usage
                        Min = CDbl(objDataReader.Item("MinUsage"))
                        Max = CDbl(objDataReader.Item("MaxUsage"))
                    Else 'by rate
                        Min = CDbl(objDataReader.Item("MinRate"))
                        Max = CDbl(objDataReader.Item("MaxRate"))
                    End If

                    Dim fixedCost As Double = CDbl(objDataReader.Item("FixedCost"))
                    Dim variableCost As Double = CDbl(objDataReader.Item("VariableCost"))

                    sbError.AppendLine(String.Format("Tier Name: {0}, Legend: {1}, Priority: {2}, Min: {3}, Max: {4}, Fixed Cost: {5}, Variable Cost: {6}", tierName, Legend, Priority, Min, Max, fixedCost, variableCost))
                End While
            End If
            cnTariff.Close()

            SqlUtility.ExecuteCommand(String.Format("delete from tblContracts where BlockName='{0}' and PortName='{1}'", SqlText(blockName), SqlText(portName)), cnTariff)
            SqlUtility.ExecuteCommand(String.Format("delete from Tiers where UtilityRef='{0}'", SqlText(ctrctName)), cnTariff)

            ' Tier rows are also removed from the interface database, so that it stays consistent
            ' with the tariff database.
            SqlUtility.ExecuteCommand(String.Format("delete from Tiers where UtilityRef='{0}'", SqlText(ctrctName)), SqlUtility.InterfaceDBConn)

            DeleteContract = sbError.ToString
        End If

    End Function
    ''' <summary>
    ''' Fills the settings dialog from the fields, the current-user registry and SpecialSettings.
    ''' Only when the user confirms does it copy the values back, save the registry option, call
    ''' SetGlobals and write SpecialSettings and OptFlags.
    ''' </summary>
    Friend Sub EditOptSettings()
        Dim Sql, UpdateFromFlowsheetSetting As String
        Dim AIMS_RegPath, AIMS_RegKey As String
        Dim OptDialog As OptSettingsDlg
        Dim Cmds As New List(Of String)
        Dim cmdText As String

        AIMS_RegPath = ProfileRegPath
        AIMS_RegKey = "UpdateFromFlowsheet"
        UpdateFromFlowsheetSetting = RegUtility.GetRegString(AIMS_RegPath, AIMS_RegKey, RegUtility.AURegHkey.AUCurrentUser)

        ' Without a stored value, the dialog starts with the "Once" option.
        If UpdateFromFlowsheetSetting = String.Empty Then UpdateFromFlowsheetSetting = "Once"

        OptDialog = New OptSettingsDlg
        With OptDialog
            .CutOff = CutOff
            .CutStrat = CutStrat
            .MaxNod = MaxNumNodes
            .MaxSol = MaxNumSolutions
            .MaxTim = MaxTime
            .Presolve = Presolve
            .OptCr = OptCr
            .ZeroTol = ZeroTol
            .MargCosts = CalcMarginalCosts <> 0
            .FlowsheetUpdateString = FlowsheetUpdateOption
            .DataOptionString = UpdateFromFlowsheetSetting
            .ReconSnapshotPath = SnapshotForRecon
            If ACMInit = "Yes" Then
                .StartStopFromFlowsheet = True
            Else
                .StartStopFromFlowsheet = False
            End If
            .LoadSheddingEnabled = LoadSheddingEnabled

            If StartupShutdown = "Yes" Then
                .DoStartStop = True

            Else
                .DoStartStop = False
            End If
            If StartupShutdownForbidden = "Yes" Then
                .StartStopForbidden = True

            Else
                .StartStopForbidden = False
            End If
            If HotStandBy = "Yes" Then
                .DoStandBy = True
            Else
                .DoStandBy = False
            End If

            'Read back value for hot standby from database
            Sql = "select * from SpecialSettings where Param='HotStdby'"
            Dim command As New SqlClient.SqlCommand(Sql, SqlUtility.InterfaceDBConn)
            ' ExecuteReader, unlike Fill, needs an open connection. The Finally block closes it
            ' again so later Fill and ExecuteCommands calls find it in the state they expect.
            SqlUtility.InterfaceDBConn.Open()


            Try
                Dim reader As SqlClient.SqlDataReader = command.ExecuteReader()
                If reader.HasRows Then
                    reader.Read()
                    ' Reads the second column as a Double, so the Value column of SpecialSettings
                    ' must hold a floating-point type.
                    .HotStandby = reader.GetDouble(1)
                Else
                    MsgBox("No rows With cloumn Param=""HotStdby"" found.")
                End If
                reader.Close()
            Finally
                SqlUtility.InterfaceDBConn.Close()
            End Try

        End With
        If OptDialog.ShowDialog() = DialogResult.OK Then
            With OptDialog
                CutOff = .CutOff
                CutStrat = .CutStrat
                MaxNumNodes = .MaxNod
                MaxNumSolutions = .MaxSol
                MaxTime = .MaxTim
                Presolve = .Presolve
                OptCr = .OptCr
                ZeroTol = .ZeroTol
                CalcMarginalCosts = CInt(IIf(.MargCosts, 1, 0))
                HotStandBy = CStr(.HotStandby)
                FlowsheetUpdateOption = .FlowsheetUpdateString
                If .StartStopForbidden Then
                    StartupShutdownForbidden = "Yes"
                Else
                    StartupShutdownForbidden = "No"
                End If


                If .StartStopFromFlowsheet = True Then
                    ACMInit = "Yes"
                Else
                    ACMInit = "No"
                End If

                If .DoStartStop Then
                    StartupShutdown = "Yes"
                Else
                    StartupShutdown = "No"
                End If
                ' HotStandBy keeps the Yes/No flag that SetGlobalSettingsInDB writes as flag 2.
                ' The numeric hot-standby value is stored in SpecialSettings below.
                If .DoStandBy Then
                    HotStandBy = "Yes"
                Else
                    HotStandBy = "No"
                End If

                LoadSheddingEnabled = .LoadSheddingEnabled
                SnapshotForRecon = .ReconSnapshotPath
                RegUtility.SetRegString(AIMS_RegPath, AIMS_RegKey, .DataOptionString, RegUtility.AURegHkey.AUCurrentUser)
            End With
            steamSysOle.SetGlobals()

            'write settings to Database 

            'Write the Hotstandby value in Special_Settings
            Cmds.Clear()
            ' The invariant culture keeps the decimal point, so a value of 0.5 is written as '0.5'
            ' whatever the user's locale.
            cmdText = String.Format(CultureInfo.InvariantCulture, "UPDATE [SpecialSettings] Set [Value]='{0}' WHERE [Param]='HotStdby'", OptDialog.HotStandby)

            Cmds.Add(cmdText)
            ' Uses the same flag numbers as SetGlobalSettingsInDB: 2 for standby, 3 for
            ' start-stop, 4 for starting from the flowsheet, 7 for error checking and 9 for
            ' forbidden start-stop.
            cmdText = String.Format("UPDATE [OptFlags] Set [FlagID]='{0}' WHERE [FlagNumber]=2", IIf(OptDialog.DoStandBy, "Yes", "No"))
            Cmds.Add(cmdText)
            cmdText = String.Format("UPDATE [OptFlags] Set [FlagID]='{0}' WHERE [FlagNumber]=3", IIf(OptDialog.DoStartStop, "Yes", "No"))
            Cmds.Add(cmdText)
            cmdText = String.Format("UPDATE [OptFlags] Set [FlagID]='{0}' WHERE [FlagNumber]=7", IIf(OptDialog.DoErrorCheck, "Yes", "No"))
            Cmds.Add(cmdText)
            cmdText = String.Format("UPDATE [OptFlags] Set [FlagID]='{0}' WHERE [FlagNumber]=4", IIf(OptDialog.StartStopFromFlowsheet, "Yes", "No"))
            Cmds.Add(cmdText)
            cmdText = String.Format("UPDATE [OptFlags] Set [FlagID]='{0}' WHERE [FlagNumber]=9", IIf(OptDialog.StartStopForbidden, "Yes", "No"))
            Cmds.Add(cmdText)
            SqlUtility.ExecuteCommands(Cmds, SqlUtility.InterfaceDBConn)
        End If
    End Sub


    ''' <summary>
    ''' Creates the editor through late-bound COM by its ProgID and hands it the host application
    ''' before showing it.
    ''' </summary>
    Public Sub ShowCombinedEditor()
        Dim profilemgr As Object
        profilemgr = CreateObject("AspenTech.ATUEditorLauncher.38.0")
        With profilemgr
            .SetAUInterface(steamSysOle.Application)
            .Show()
        End With
    End Sub
    Friend Sub ShowDemandForecasting()
    End Sub

    ''' <summary>
    ''' Rebuilds OptInput as NumCases periods. Each period is a copy of the period-1 base case,
    ''' overlaid with that period's rows from OptInputMods, plus one NumPeriods row equal to
    ''' NumCases. For example, with NumCases 2 the base key "B.P.1" yields "B.P.1" and "B.P.2", and
    ''' a mod row for period 2 replaces "B.P.2". Mod rows with no base counterpart are added as new
    ''' rows.
    ''' </summary>
    Public Sub CreateOptInputForRange(ByVal NumCases As Int16)

        'Create a table for optinputs into dictionary and database

        Dim colInputs As New Dictionary(Of String, OptInputData)
        Dim item As OptInputData
        ' The base case is read once; each loop pass then only reloads the overrides for its own
        ' period.
        ReadOptInputData()  'Base case table

        For j As Integer = 1 To NumCases
            ReadModData(j)
            'write Numperiod='1'
            If j = 1 Then
                ' Added only once, with NumCases as both the minimum and the maximum.
                item.TimePeriod = 1
                item.BlockName = "NumPeriods"
                item.BlockID = "NumPeriods"
                item.PortName = "None"
                item.PortID = "None"
                item.MinVal = NumCases
                item.MaxVal = NumCases
                item.DataType = "NumPeriods"

                Dim key As String = String.Format("{0}.{1}.{2}", "NumPeriods", "NumPeriods", 1)

                colInputs.Add(key, item)
            End If


            For Each item In colOptInputData.Values
                If item.BlockName <> "NumPeriods" Then
                    ' Assigning the period before building the key keeps the keys of different
                    ' periods distinct, so Add does not meet duplicates.
                    item.TimePeriod = j
                    Dim key As String = String.Format("{0}.{1}.{2}", item.BlockName, item.PortName, item.TimePeriod)

                    colInputs.Add(key, item)
                End If

            Next

            For Each kv As KeyValuePair(Of String, OptInputData) In colOptInputModData
                ' Remove does nothing when the key is absent, so an override either replaces a
                ' base row or adds a new one.
                colInputs.Remove(kv.Key)
                colInputs.Add(kv.Key, kv.Value)
            Next

        Next


        'write colInputs to database
        Dim Cmds As New List(Of String)
        Dim cmdText As String

        ' The delete is queued first, so the old contents of the table are removed before the new
        ' rows are inserted.
        cmdText = "delete From [OptInput]"
        Cmds.Add(cmdText)

        For Each item In colInputs.Values
            ' The values are positional, so the column order of OptInput must be TimePeriod,
            ' BlockName, BlockID, PortName, PortID, Min, Max, DataType.
            cmdText = String.Format(CultureInfo.InvariantCulture, "insert into [OptInput] values({0},'{1}','{2}','{3}','{4}',{5},{6},'{7}')",
                         item.TimePeriod, SqlText(item.BlockName), SqlText(item.BlockID), SqlText(item.PortName), SqlText(item.PortID), item.MinVal, item.MaxVal, SqlText(item.DataType))

            Cmds.Add(cmdText)
        Next
        SqlUtility.ExecuteCommands(Cmds, SqlUtility.InterfaceDBConn)
    End Sub


    ''' <summary>
    ''' Replaces colOptInputModData with the OptInputMods rows of one period. When two rows share a
    ''' key, the later row wins.
    ''' </summary>
    Private Sub ReadModData(ByVal periodNumber As Integer)
        Dim cn As SqlClient.SqlConnection
        Dim da As SqlClient.SqlDataAdapter
        Dim dt As DataTable
        Dim r As DataRow
        Dim item As OptInputData

        cn = SqlUtility.InterfaceDBConn
        Dim sqlString As String = String.Format("select * from OptInputMods where TimePeriod = {0}", periodNumber)
        da = New SqlClient.SqlDataAdapter(sqlString, cn)
        dt = New DataTable
        da.Fill(dt)
        colOptInputModData.Clear()
        For Each r In dt.Rows
            item.TimePeriod = CLng(r.Item("TimePeriod"))
            item.BlockName = CStr(r.Item("BlockName"))
            item.BlockID = CStr(r.Item("BlockID"))
            item.PortName = CStr(r.Item("PortName"))
            item.PortID = CStr(r.Item("PortID"))
            item.MinVal = CDbl(r.Item("Min"))
            item.MaxVal = CDbl(r.Item("Max"))
            item.DataType = CStr(r.Item("DataType"))

            Dim key As String
            key = String.Format("{0}.{1}.{2}", item.BlockName, item.PortName, item.TimePeriod)
            If colOptInputModData.ContainsKey(key) Then
                colOptInputModData(key) = item
            Else
                colOptInputModData.Add(key, item)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Excludes the NumPeriods, RunPeriod and ConsVal rows, so these are never copied into
    ''' generated periods. CStr throws on a null BlockID or PortID, so the rows need the IDs that
    ''' PrepareInput fills in.
    ''' </summary>
    Private Sub ReadOptInputData()
        'Reads the base case inputs of the first period into colOptInputData
        Dim Sql As String
        Dim da As SqlClient.SqlDataAdapter
        Dim table1 As DataTable
        Dim row As DataRow
        Dim item As OptInputData

        Sql = "select * from OptInput Where TimePeriod = 1 and BlockName <> 'NumPeriods' and DataType <> 'RunPeriod' and DataType <> 'ConsVal'"
        da = New SqlClient.SqlDataAdapter(Sql, SqlUtility.InterfaceDBConn)
        table1 = New DataTable
        da.Fill(table1)
        colOptInputData.Clear()
        For Each row In table1.Rows
            item.TimePeriod = CLng(row.Item("TimePeriod"))
            item.BlockName = CStr(row.Item("BlockName"))
            item.BlockID = CStr(row.Item("BlockID"))
            item.PortName = CStr(row.Item("PortName"))
            item.PortID = CStr(row.Item("PortID"))
            item.MinVal = CDbl(row.Item("Min"))
            item.MaxVal = CDbl(row.Item("Max"))
            item.DataType = CStr(row.Item("DataType"))

            Dim key As String
            key = String.Format("{0}.{1}.{2}", item.BlockName, item.PortName, item.TimePeriod)
            If colOptInputData.ContainsKey(key) Then
                colOptInputData(key) = item
            Else
                colOptInputData.Add(key, item)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Runs the online data transfer through a COM component and then writes flowsheet results into
    ''' OptInput for period 1. Only variables whose ResultsPresent flag is set are written, and the
    ''' flag is cleared afterwards, so each result is inserted once.
    ''' </summary>
    Friend Sub CreateOptInput(ByVal Flag As Int16)

        Dim blockName As String
        Dim portName As String

        Dim ACMVar As ACMVar

        Dim transferResult As Long
        ' Starts as 2 so that, unless the component changes the value, the run is treated as a
        ' failed transfer. Values other than 1 and 2 produce no message, and the method continues
        ' either way.
        transferResult = 2
        Dim blockvar As UnitBlock

        If Not TerminateRun Then

            Dim profileCmd As Object
            profileCmd = CreateObject("AspenTech.ATUDataManager.DataManager.38.0")
            'pass value by reference
            transferResult = profileCmd.CombinedTransferOnline(transferResult)
            If transferResult = 1 Then
                MsgBox("The transfer completed sucessfully but profile data was out of data with respect to current time.So default was used")
            ElseIf transferResult = 2 Then
                MsgBox("The transfer to the optimiser failed")
            End If

            'write results of unit blocks that correspond to model vars or plant data to OptInput
            For Each kv As KeyValuePair(Of String, UnitBlock) In UnitBlocks

                blockName = kv.Key
                blockvar = kv.Value
                If blockvar.InOptInput Then
                    ' Each model variable must have a "block.port.MVvalue" key in FlowVars,
                    ' because Item throws otherwise. These are the keys that ProcessOutput fills
                    ' for MVvalue results.
                    For Each portName In blockvar.ModelVars.Values
                        Dim key As String = String.Format("{0}.{1}.MVvalue", blockName, portName)
                        ACMVar = FlowVars.Item(key)
                        If ACMVar.ResultsPresent Then
                            ' The {3} placeholder appears twice, so the value is written as both
                            ' the Min and the Max of a Flow row.
                            SqlUtility.ExecuteCommand(String.Format(CultureInfo.InvariantCulture, "insert into [OptInput] ([TimePeriod],[BlockName],[PortName],[Min],[Max],[DataType]) values({0},'{1}','{2}',{3},{3},'{4}')",
                       1, SqlText(blockvar.BlockName), SqlText(portName), ACMVar.value, "Flow"), SqlUtility.InterfaceDBConn)
                            ACMVar.ResultsPresent = False
                            ' Writing the changed variable back keeps the cleared flag in the
                            ' dictionary entry.
                            FlowVars.Item(key) = ACMVar  'Avoid entering in table again
                        End If
                    Next
                End If

                ' Plant data is written for every block, whether or not InOptInput is set, using
                ' the "block.port" keys that ProcessOutput fills for PDvalue results.
                For Each portName In blockvar.PlantData.Values
                    Dim key As String = String.Format("{0}.{1}", blockName, portName)
                    ACMVar = FlowVars.Item(key)
                    If ACMVar.ResultsPresent Then
                        SqlUtility.ExecuteCommand(String.Format(CultureInfo.InvariantCulture, "insert into [OptInput] ([TimePeriod],[BlockName],[PortName],[Min],[Max],[DataType]) values({0},'{1}','{2}',{3},{3},'{4}')",
                       1, SqlText(blockvar.BlockName), SqlText(portName), ACMVar.value, "Pdata"), SqlUtility.InterfaceDBConn)
                        ACMVar.ResultsPresent = False
                        FlowVars.Item(key) = ACMVar  'Avoid entering in table again

                    End If
                Next
            Next

        End If

    End Sub
    ''' <summary>
    ''' Returns the Max of the first Length row of the given period. It throws when the period has
    ''' no such row.
    ''' </summary>
    Private Function GetPeriodLength(ByVal PeriodID As Int16) As Integer
        'get from the value of a time period
        Dim Sql As String
        Dim da As SqlClient.SqlDataAdapter

        Dim dt As DataTable

        Sql = String.Format("select * from OptInput where DataType = 'Length' and TimePeriod='{0}'", PeriodID)

        da = New SqlClient.SqlDataAdapter(Sql, SqlUtility.InterfaceDBConn)
        dt = New DataTable
        da.Fill(dt)
        'assume only one record
        Return CInt(dt.Rows(0).Item("Max"))

    End Function
    ''' <summary>
    ''' Resolves each OptResults row of the period to flowsheet block and port names. It then stores
    ''' the value in StrmVars or FlowVars according to ResultType and turns the period's marginal
    ''' costs into per-unit-of-length values. Values with a magnitude below 1e-6 are stored as 0.
    ''' </summary>
    Public Sub ProcessOutput(ByVal PeriodID As Int16)

        'Read the optimisation results of a period into the stream and flowsheet variables
        'BV value are either 1 or 0

        Dim strm As ACMStrm
        Dim ACMVar As ACMVar
        Dim message As String
        Dim hasError As Boolean = False
        Dim Period As Integer

        Dim portID As String
        Dim blockID As String
        Dim Flow As Double
        Dim ResultType As String
        Dim VarPath As String
        Dim equipName As String
        Dim PortKey As String
        Dim duration As Integer

        ' The period length is read first because every marginal cost below is divided by it.
        duration = GetPeriodLength(PeriodID)
        'For each record in OptResults
        Dim Sql As String
        Dim da As SqlClient.SqlDataAdapter
        Dim dt As DataTable
        Dim r As DataRow

        Sql = String.Format("Select * from [OptResults] where TimePeriod={0}", PeriodID)
        da = New SqlClient.SqlDataAdapter(Sql, SqlUtility.InterfaceDBConn)
        dt = New DataTable
        da.Fill(dt)

        For Each r In dt.Rows
            Period = CInt(r.Item("TimePeriod"))
            portID = CStr(r.Item("PortID"))
            blockID = CStr(r.Item("BlockID"))
            Flow = CDbl(r.Item("Flow"))
            ResultType = CStr(r.Item("ResultType"))

            ' Stream rows resolve through StrmVars and all other rows through UnitBlocks.
            ' equipName is set only when the lookup succeeds; otherwise the raw BlockID is used as
            ' the block name.
            If ResultType = "Strm" Then
                If StrmVars.ContainsKey(blockID) = True Then


                    VarPath = StrmVars.Item(blockID).VarPath
                Else
                    VarPath = "Error"
                End If
            ElseIf UnitBlocks.ContainsKey(blockID) = True Then

                VarPath = UnitBlocks.Item(blockID).BlockID
            Else
                VarPath = "Error"
            End If
            equipName = String.Empty
            If VarPath = "Error" Then
                VarPath = blockID
            Else
                equipName = blockID
            End If

            'Set BlockName
            r.Item("BlockName") = VarPath

            'Set PortName
            PortKey = String.Empty
            ' PortKey stays empty when the port is not resolved. Flow rows then do not match,
            ' because the Flow branch requires both names to be resolved.
            If PortNames.ContainsKey(portID) = True Then
                VarPath = PortNames.Item(portID)
                PortKey = VarPath
            Else
                VarPath = portID
                If VarNames.ContainsKey(PortKey) = True Then 'we locate MVar etc data
                    VarPath = VarNames.Item(PortKey)

                ElseIf Left(VarPath, 4) = "Mode" Or Left(VarPath, 5) = "OnOff" Then

                    PortKey = VarPath
                ElseIf ResultType = "PDvalue" Then

                    PortKey = VarPath
                ElseIf ResultType = "BVvalue" Then
                    PortKey = VarPath
                ElseIf ResultType = "MVvalue" Then

                    PortKey = VarPath

                End If
            End If

            r.Item("PortName") = VarPath

            If Period = PeriodID Then

                ' Error rows carry balance residuals, and only those with a magnitude above 1e-6
                ' are reported. The header line is logged once per call.
                If ResultType = "Error" Then
                    If Math.Abs(Flow) > 0.000001 Then
                        If hasError = False Then
                            hasError = True
                            steamSysOle.TextToLogger("ERRORS !!!" & vbCrLf)
                        End If
                        message = String.Format("Error In balance {0} Of {1}", portID, equipName)
                        steamSysOle.TextToLogger(message)
                        ErrorList.Add(message)
                    End If

                ElseIf ResultType = "Strm" Then
                    'update stream variables 
                    If StrmVars.ContainsKey(blockID) Then
                        strm = StrmVars.Item(blockID)
                        strm.value = Flow
                        If Math.Abs(strm.value) < 0.000001 Then
                            strm.value = 0.0
                        End If
                        strm.RultsPresent = True
                        StrmVars.Item(blockID) = strm


                    End If
                ElseIf ResultType = "BVvalue" Then

                    Dim keyBV As String = String.Format("{0}.{1}", equipName, PortKey)
                    If FlowVars.ContainsKey(keyBV) Then
                        ACMVar = FlowVars.Item(keyBV)
                        ACMVar.value = Flow
                        ' Binary results are rounded to 0 or 1. For example, 0.0004 becomes 0,
                        ' while 0.9996 and -0.5 both become 1.
                        If Math.Abs(ACMVar.value) < 0.001 Then
                            ACMVar.value = 0.0
                        Else
                            ACMVar.value = 1.0
                        End If
                        ACMVar.ResultsPresent = True
                        FlowVars.Item(keyBV) = ACMVar
                    End If

                ElseIf ResultType = "PDvalue" Then
                    Dim keyPD As String = String.Format("{0}.{1}", equipName, PortKey)
                    If FlowVars.ContainsKey(keyPD) Then
                        ACMVar = FlowVars.Item(keyPD)
                        ACMVar.value = Flow
                        If Math.Abs(ACMVar.value) < 0.000001 Then
                            ACMVar.value = 0.0
                        End If
                        ACMVar.ResultsPresent = True
                        FlowVars.Item(keyPD) = ACMVar

                    End If
                ElseIf ResultType = "MVvalue" Then

                    ' Model-variable results use the MVvalue suffix, which CreateOptInput later
                    ' reads back to fill OptInput.
                    Dim keyMV As String = String.Format("{0}.{1}.MVvalue", equipName, PortKey)
                    If FlowVars.ContainsKey(keyMV) Then

                        ACMVar = FlowVars.Item(keyMV)
                        ACMVar.value = Flow
                        If Math.Abs(ACMVar.value) < 0.000001 Then
                            ACMVar.value = 0.0
                        End If
                        ACMVar.ResultsPresent = True
                        FlowVars.Item(keyMV) = ACMVar

                    End If
                ElseIf ResultType = "OnOff" Then

                    'onoff and BV both have result type for records but same name to share the same OptResults table

                    Dim keyOnOff As String = String.Format("{0}.{1}", equipName, PortKey)
                    If FlowVars.ContainsKey(keyOnOff) Then

                        ACMVar = FlowVars.Item(keyOnOff)
                        ACMVar.value = Flow
                        If Math.Abs(ACMVar.value) < 0.000001 Then ACMVar.value = 0.0

                        ACMVar.ResultsPresent = True
                        FlowVars.Item(keyOnOff) = ACMVar

                    End If

                ElseIf ResultType = "Flow" And equipName <> String.Empty And PortKey <> String.Empty Then
                    Dim keyFlow As String = String.Format("{0}.{1}", equipName, PortKey)
                    If FlowVars.ContainsKey(keyFlow) Then
                        ACMVar = FlowVars.Item(keyFlow)
                        ACMVar.value = Flow
                        If Math.Abs(ACMVar.value) < 0.000001 Then ACMVar.value = 0.0

                        ACMVar.ResultsPresent = True
                        FlowVars.Item(keyFlow) = ACMVar

                    End If

                End If
            End If
        Next

        'read the marginal costs of the period
        Sql = String.Format("Select * from [MargCost] where TimePeriod={0}", PeriodID)
        da = New SqlClient.SqlDataAdapter(Sql, SqlUtility.InterfaceDBConn)
        dt = New DataTable
        da.Fill(dt)
        For Each r In dt.Rows

            ' Null IDs become empty strings and a null CostUp becomes 0, so the lookups below do
            ' not throw.
            portID = CStr(IIf(IsDBNull(r.Item("PortID")), String.Empty, r.Item("PortID")))
            blockID = CStr(IIf(IsDBNull(r.Item("BlockID")), String.Empty, r.Item("BlockID")))
            Dim totalCost As Double = CDbl(IIf(IsDBNull(r.Item("CostUp")), 0.0, r.Item("CostUp")))
            equipName = String.Empty

            'set Blockname
            If UnitBlocks.ContainsKey(blockID) Then
                VarPath = UnitBlocks.Item(blockID).BlockID
                equipName = VarPath
            Else
                VarPath = blockID
            End If

            r.Item("BlockName") = VarPath

            PortKey = String.Empty

            'set port name
            If PortNames.ContainsKey(portID) = True Then
                VarPath = PortNames.Item(portID)
                PortKey = VarPath
            Else
                VarPath = portID

            End If

            r.Item("PortName") = VarPath

            For Each col As String In New String() {"UpperAct", "LowerAct", "UpperCost", "LowerCost", "CostDown", "CostUp", "Type", "ReducedCost"}
                ' Nulls in these columns are replaced with 0 in the in-memory row only.
                r.Item(col) = IIf(IsDBNull(r.Item(col)), 0, r.Item(col))
            Next

            'update the marginal cost in the flowsheet variables, per unit of period length
            Dim key As String = String.Format("{0}.MarginalCost", equipName)
            If FlowVars.ContainsKey(key) Then
                ACMVar = FlowVars.Item(key)
                ' The magnitude of CostUp is spread over the period length. For example, a CostUp
                ' of -120 with a length of 4 gives 30. Because the division is on Doubles, a
                ' length of 0 gives an infinite or NaN value rather than an exception.
                ACMVar.value = Math.Abs(totalCost) / duration
                If Math.Abs(ACMVar.value) < 0.000001 Then ACMVar.value = 0.0
                ACMVar.ResultsPresent = True
                FlowVars.Item(key) = ACMVar

            End If



        Next

        ' In non-interactive runs, the errors appear only in the logger and in ErrorList.
        If hasError AndAlso steamSysOle.AUIsVisible Then
            MsgBox("Infeasible Optimisation: See Messages")
        End If

    End Sub


    ''' <summary>
    ''' For each equation ID, segment and period, substitutes the PData values for the placeholders,
    ''' solves the equation with a COM parser and stores the result as a ConsVal row. For example,
    ''' for ID "B1.Cap" with placeholder "Load" and PDValue "B1.Load.2" = 45, every "Load" in the
    ''' period-2 equation text becomes "45" before solving.
    ''' </summary>
    Private Sub RunParseCalculations()

        Dim parser As Object
        Dim i As Integer
        Dim j As Integer
        Dim key As String
        Dim ID As String
        Dim eqn As String
        Dim VarName As String
        Dim dblValue As Double
        Dim dblValueStr As String
        Dim eqnType As String
        Dim BlockName As String
        Dim Segment As Integer
        Dim placeholder As String

        parser = CreateObject("AspenTech.ATParse.clsEquation.38.0")

        For Each kv As KeyValuePair(Of String, String) In ParseLHS
            ID = kv.Key
            eqnType = kv.Value
            ' The block name is the ID up to its last dot. An ID without a dot gives Left a
            ' negative length, which throws.
            BlockName = Left(ID, ID.LastIndexOf("."))

            ' The block must exist in UnitBlocks, and ParseEqns must hold an equation for every
            ' segment, because both lookups throw on a missing key.
            For Segment = 1 To UnitBlocks.Item(BlockName).nSegs

                VarName = String.Format("{0}.{1}", ID, Segment)
                eqn = ParseEqns(VarName)

                Dim sTempEqn As String = eqn
                For i = 1 To NumPeriods
                    j = 1
                    key = String.Format("{0}.{1}", ID, j)

                    ' Walks "ID.1", "ID.2" and so on until a number is missing. key is reused for
                    ' the PDValue lookup, which is why it is rebuilt at the end of each pass.
                    While ParseVariables.ContainsKey(key)


                        placeholder = ParseVariables.Item(key)
                        key = String.Format("{0}.{1}.{2}", BlockName, placeholder, i)

                        ' A placeholder with no value for this block and period takes 0.
                        If PDValue.ContainsKey(key) Then
                            dblValue = PDValue(key)
                        Else
                            dblValue = 0
                        End If

                        ' The invariant culture keeps a decimal point in the number, so the parser
                        ' receives text such as "2.5" in any locale.
                        dblValueStr = dblValue.ToString(CultureInfo.InvariantCulture)
                        ' Replace changes every occurrence. A placeholder that is part of another
                        ' placeholder's text therefore also alters that text, so the order in
                        ' ParseVariables matters.
                        eqn = eqn.Replace(placeholder, dblValueStr)

                        j = j + 1
                        key = String.Format("{0}.{1}", ID, j)
                    End While
                    parser.Equation = eqn
                    parser.Solve()

                    dblValue = parser.Solution
                    SetConsValue(BlockName, eqnType, Segment, i, dblValue)
                    ' Restores the template so the next period substitutes its own values into the
                    ' original placeholders.
                    eqn = sTempEqn
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Inserts one ConsVal row in which the block name fills both BlockName and BlockID, the
    ''' equation type fills PortName, "SegN" fills PortID and the value fills Min and Max. For
    ''' example, block B, type Cap, segment 2, period 3 and value 12.5 give
    ''' (3,'B','B','Cap','Seg2',12.5,12.5,'ConsVal').
    ''' </summary>
    Private Sub SetConsValue(ByVal BlockName As String, ByVal EqnType As String, ByVal Segment As Integer, ByVal Period As Integer, ByVal Value As Double)
        Dim portID As String
        Dim cmdText As String
        portID = String.Format("Seg{0}", Segment)
        cmdText = String.Format(CultureInfo.InvariantCulture, "INSERT INTO [OptInput] values({0},'{1}','{1}','{2}','{3}',{4},{4},'{5}')",
                         Period, SqlText(BlockName), SqlText(EqnType), portID, Value, "ConsVal")

        SqlUtility.ExecuteCommand(cmdText, SqlUtility.InterfaceDBConn)
    End Sub


    ''' <summary>
    ''' Writes the current settings into OptFlags as one batch and returns the result of
    ''' ExecuteCommands. Flags 7 and 8 are always reset to 'No'.
    ''' </summary>
    Public Function SetGlobalSettingsInDB() As Boolean
        Dim cmdText As String
        Dim Cmds As New List(Of String)

        ' Flag 1 takes only the last four characters of OptObj.
        cmdText = String.Format("UPDATE [OptFlags] Set [FlagID]='{0}' WHERE [FlagNumber]=1", SqlText(Right(OptObj, 4)))
        Cmds.Add(cmdText)
        cmdText = String.Format("UPDATE [OptFlags] SET [FlagID]='{0}' WHERE [FlagNumber]=2", SqlText(HotStandBy))
        Cmds.Add(cmdText)
        cmdText = String.Format("UPDATE [OptFlags] SET [FlagID]='{0}' WHERE [FlagNumber]=3", SqlText(StartupShutdown))
        Cmds.Add(cmdText)
        cmdText = String.Format("UPDATE [OptFlags] SET [FlagID]='{0}' WHERE [FlagNumber]=4", SqlText(ACMInit))
        Cmds.Add(cmdText)
        cmdText = "UPDATE [OptFlags] SET [FlagID]='No' WHERE [FlagNumber]=7"
        Cmds.Add(cmdText)
        cmdText = "UPDATE [OptFlags] SET [FlagID]='No' WHERE [FlagNumber]=8"
        Cmds.Add(cmdText)
        cmdText = String.Format("UPDATE [OptFlags] SET [FlagID]='{0}' WHERE [FlagNumber]=9", SqlText(StartupShutdownForbidden))
        Cmds.Add(cmdText)
        cmdText = String.Format("UPDATE [OptFlags] SET [FlagID]='{0}' WHERE [FlagNumber]=10", SqlText(MultiPeriodRunMode))
        Cmds.Add(cmdText)
        ' Adds flag 10 when the update found no row to change. The SELECT reads from OptFlags
        ' itself, so nothing is inserted when the table is empty.
        cmdText = String.Format("INSERT INTO [OptFlags] ([FlagNumber],[FlagID]) SELECT DISTINCT 10,'{0}' FROM [OptFlags] WHERE NOT EXISTS(SELECT * FROM [OptFlags] WHERE [FlagNumber]=10)", SqlText(MultiPeriodRunMode))
        Cmds.Add(cmdText)

        Return SqlUtility.ExecuteCommands(Cmds, SqlUtility.InterfaceDBConn)


    End Function
    ''' <summary>
    ''' Builds Equipments by giving each block path a PropertyRecord for every FlowVars key that
    ''' belongs to it, excluding marginal-cost and model-variable keys. ID is a running count across
    ''' all blocks. A second call throws, because Add meets the same block paths again.
    ''' </summary>
    Friend Sub PopulateEquipmentMap()
        'builds a map of ACMBlocks to PortNames, the variables in each block that can be profiled
        'unitblocks has a list of acmblocks so run through blocks getting vars for each block
        Dim blkName As String
        Dim objACMVar As ACMVar
        Dim item As PropertyRecord
        Dim varCount As Integer = 0
        Dim objType As String
        Dim validPorts As New List(Of String)
        Dim blockRecords As List(Of PropertyRecord)

        For Each ublock As UnitBlock In UnitBlocks.Values

            blockRecords = New List(Of PropertyRecord)
            blkName = ublock.BlockPath

            ' The same list is reused for every block; GetValidPorts clears it before refilling
            ' it.
            GetValidPorts(blkName, validPorts)


            For Each var As String In validPorts

                ' Name and PortName hold the full FlowVars key, and that key is then used for the
                ' lookup.
                item = New PropertyRecord With {.Name = var, .BlockName = blkName, .PortName = var, .ID = CStr(varCount)} 'keep ID as string at this stage
                objACMVar = FlowVars.Item(var)

                'get profile type from the block type
                If objACMVar.BlockType.Contains("Demand") _
                    Or objACMVar.BlockType = "GeneralModel" _
                    Or objACMVar.BlockType = "FeedSteam" Or objACMVar.BlockType = "Pdata" Then
                    item.ProfileType = "Demand"
                Else
                    item.ProfileType = "Availability"
                End If

                objType = objACMVar.VarType
                If objType = "BVvalue" Then objType = "BV"
                item.OptValType = objType

                If objType = "OnOff" Or objType = "BV" Then
                    item.VariableType = "Binary"
                Else
                    item.VariableType = "Normal"
                End If

                ' Empty units are stored as "none", so every record carries a non-empty unit
                ' string.
                If objACMVar.BaseUOM = "" Then
                    item.BaseUOM = "none"
                Else
                    item.BaseUOM = objACMVar.BaseUOM
                End If
                If objACMVar.CurrentUOM = "" Then
                    item.CurrentUOM = "none"
                Else
                    item.CurrentUOM = objACMVar.CurrentUOM
                End If
                If objACMVar.GlobalUOM = "" Then
                    item.GlobalUOM = "none"
                Else
                    item.GlobalUOM = objACMVar.GlobalUOM

                End If
                Dim legend As String

                If objType = "OnOff" Then
                    legend = String.Format("{0} {1}", blkName, "Availability")

                Else
                    legend = item.PortName
                End If

                item.Legend = legend
                item.defMin = "0"
                ' Binary variables default to a range of 0 to 1; all others default to 0 to
                ' 1000000.
                If objType = "OnOff" Or objType = "BV" Then
                    item.defMax = "1"
                Else
                    item.defMax = "1000000"
                End If
                varCount += 1

                blockRecords.Add(item)
            Next
            Equipments.Add(blkName, blockRecords)
        Next

    End Sub

    ''' <summary>
    ''' Keeps the block's FlowVars keys that contain neither "MarginalCost" nor "MVvalue". The test
    ''' is a substring match anywhere in the key.
    ''' </summary>
    Private Sub GetValidPorts(ByVal blkName As String, ByRef ValidPorts As List(Of String))

        'gets range of ports for a block, without marginal costs and model vars

        ValidPorts.Clear()
        Dim flowVarKeys As New List(Of String)
        GetAllFlowVarInBlock(blkName, flowVarKeys)
        For Each vr As String In flowVarKeys
            If Not (vr.Contains("MarginalCost") Or vr.Contains("MVvalue")) Then
                ValidPorts.Add(vr)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Matches on the variable's BlockName, so FlowVars entries must carry the same block path that
    ''' PopulateEquipmentMap passes in.
    ''' </summary>
    Private Sub GetAllFlowVarInBlock(ByVal blkName As String, ByRef FlowVarKeys As List(Of String))
        'gets the keys of all flow variables of a block
        FlowVarKeys.Clear()

        For Each kv As KeyValuePair(Of String, ACMVar) In FlowVars
            If kv.Value.BlockName = blkName Then
                FlowVarKeys.Add(kv.Key)

            End If

        Next

    End Sub

    ''' <summary>
    ''' Converts the value with the invariant culture and doubles every single quote, so the text
    ''' can sit inside a quoted SQL literal. For example, "Tank'A" becomes "Tank''A".
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value, CultureInfo.InvariantCulture).Replace("'", "''")
    End Function

End Class
