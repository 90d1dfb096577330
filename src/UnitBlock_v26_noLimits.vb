''' <summary>
''' UnitBlock is a reference type, so every holder of an instance shares the same PortMap and
''' balance dictionaries.
''' </summary>
Public Class UnitBlock
    'Block identification info
    Public BlockName As String              'Name of Unit Block defined in ACM
    Public BlockID As String                'Unique ID generated for block to associate blocks in ACM with those in optimizer
    Public BlockType As String              'Unit Type of block e.g. Heater, HX1A
    Public KeyPortName As String            'Name of Key port for a block. Important for ACM solution
    Public BlockPath As String              'Path of block in ACM Flowsheet
    Public Parent As String                 'Path of parent if BlockType = Valve
    Public MassBal As Boolean               'Indicates whether a massbalance is present for the block
    Public EnergyBal As Boolean             'Indicates whether a energybalance is present for the block
    Public IsHeaderBlock As Boolean         'Indicates whether a block is a header block i.e. IsHeaderBlock = MakeUp, Product, Compr, Tur, Drum, Column, etc
    Public OnOff As Boolean                 'OnOff = True if the block is switchable, False otherwise. The block is switched OnOff when the block is consistently OFF for a given time period resulting in an equp
    Public BlockCost As Boolean             'Indicates whether a block has a cost associated with it
    Public AllowLoadShed As Boolean         'Allow block load shedding
    Public StartStop As Boolean             'Indicates whether block can startup or shutdown
    Public StmReserve As Boolean            'Indicates whether steam reserve is present for the block
    ''' <summary>
    ''' Each instance creates its own dictionaries, so none is Nothing after construction. String
    ''' keys use the default case-sensitive comparison, so port names must match exactly, including
    ''' case.
    ''' </summary>
    Public PortMap As New Dictionary(Of String, BlockPort)   'ACM Port name is the Key while the BlockPort object data structure is the Value of the Dictionary. The connectivity structure is stored in the BlockPort data structure.
    '^^PortData.VarNum is set to the Header block period when all ports are processed.
    'Port Dictionary Key = PortName. BlockPort Data Structure =  Public PortName As String : Public PortID As String : Public VarID As String : Public Flow As Double : Public BlockID As String : Public KeyPort As Boolean
    Public BalVars As New Dictionary(Of String, String)
    Public BalCoeffs As New Dictionary(Of String, Double)
    Public PlantData As New Dictionary(Of String, String)
    Public ModelVars As New Dictionary(Of String, String)
    'Optimization Data
    Public IniFlow As Double                'Initial Flow just before optimization is turned on. This determines whether a unit is off (IniFlow = 0) and may not turn on before a startuptime or on (IniFlow > 0) so that it may not shutdown before a shutdown time
    Public SUT As Double                    'Start up delay
    Public SDT As Double                    'Shut down delay
    Public SUcost As Double
    Public SDcost As Double
    Public LSCost As Double
    Public nSegs As Integer
    Public nFuels As Integer                ' Only for Facility ACMBlock object
    Public nMixFuels As Integer             ' Only for Facility ACMBlock object
    Public SUmode As Integer
    'User Defined data
    Public Hout As Double
    Public O2out As Double
    Public CO2out As Double
    Public SOXout As Double
    Public NOXout As Double
    Public HoutFix As Boolean
    Public O2outFix As Boolean
    Public CO2outFix As Boolean
    Public SOXoutFix As Boolean
    Public NOXoutFix As Boolean
    Public InOptInput As Boolean            'True if the block is present in OptInputs else False
    'Keeping the important info of the block in UB to enhance performance of optimizer
    Public nBals As Integer               'Number of balances for the block
    Public nEqns As Integer               'No of equations
    Public nBinaries As Integer           'No of binaries for the block
End Class
Public Class BlockPort
    'Important: At some places the VarNum number is used for the Header block priod when all the port are processed
    Public Flow As Double               'Flow through the port
    ''' <summary>
    ''' The meaning of this field changes once all ports are processed. Read before that point, it
    ''' holds a link index, not a header period.
    ''' </summary>
    Public VarNum As Integer            'Link index when processing ports and store the headerperiod number when all ports are processed for the block
    Public PortName As String
    Public PortID As String
    Public VarID As String              'Important for getting the reference to the corresponding port variable. VarID = VarPath for non-gams blocks and VarID = VarName for GAms blocks
    Public BlockID As String            'ACMVariable.VarRef
    ''' <summary>
    ''' In VB one As clause applies to every name in the list, so both HVarID and HVarName are
    ''' String. The same holds for the four declarations below.
    ''' </summary>
    Public HVarID, HVarName As String   'ACMVariable.VarPath
    Public OVarID, OVarName As String   'ACMVariable.VarPath for O2 flow
    Public SVarID, SVarName As String   'ACMVariable.VarPath for SOX flow
    Public CVarID, CVarName As String   'ACMVariable.VarPath for CO2 flow
    Public NVarID, NVarName As String   'ACMVariable.VarPath for NOX flow
    Public EqnPresent As Boolean
    Public KeyPort As Boolean           'Indicates whether the port is a key port. An inlet order port different from the keyport is ranked as a keyport for optimization purposes
    Public PortConstant As Double       'Useful when the port is not to be varied
    Public MinFlow As Double
    Public MaxFlow As Double
End Class
''' <summary>
''' In a new EqnCoeff, A, B and C all default to 0.
''' </summary>
Public Structure EqnCoeff
    Public A As Double                  'Independent term
    Public B As Double
    Public C As Double
End Structure
''' <summary>
''' ACMStrm is a value type, so reading it from a list or dictionary gives a copy. Setting value or
''' RultsPresent on that copy leaves the stored entry unchanged unless it is written back.
''' </summary>
Public Structure ACMStrm
    Public VarPath As String                                    'VarPath = BlockPath & ".Inflow.Specifications(Spec_Flow)"
    Public VarRef As String                                     'VarRef = BlockID & "Mol" & PortID & Compounds[i]
    Public StrmType As String                                     'Stream Type. "Spec_Flow" for non-GAMS blocks and "MWE/MWS" e.g. for GAMS blocks
    Public Name As String
    Public Scope As String
    Public value As Double
    Public RultsPresent As Boolean 'boolean flag if values are loaded (for faster querrying)
    Public IsLinkedSource As Boolean ' tells if the stream is either linked source (pulling data from another flowsheet)
    Public IsLinkedSink As Boolean ' tells if the stream is either linked sink (pushing data to another flowsheet)
End Structure
''' <summary>
''' ACMVar has the same copy behaviour as ACMStrm. ResultsPresent starts as False, so a new ACMVar
''' reads as not loaded with value 0.
''' </summary>
Public Structure ACMVar
    Public VarPath As String
    Public VarRef As String
    Public VarType As String
    Public BlockType As String
    Public BlockName As String
    Public EnumType As String
    Public GUILoc As String
    Public BaseUOM As String
    Public CurrentUOM As String
    Public GlobalUOM As String
    Public value As Double
    Public ResultsPresent As Boolean 'boolean flag if values are loaded (for faster querrying)
End Structure
Public Structure PropertyRecord
    Public ID As String
    Public Name As String
    Public OptValType As String
    Public PortName As String
    Public BlockName As String
    Public ProfileType As String
    Public VariableType As String
    Public Legend As String             'Useful for Excel and CSV outputs
    ''' <summary>
    ''' These bounds are stored as text and must be parsed before numeric use, unlike
    ''' OptInputData.MinVal and MaxVal, which are Double.
    ''' </summary>
    Public defMin As String
    Public defMax As String
    Public BaseUOM As String            'Already in ACMVariable
    Public CurrentUOM As String         'Already in ACMVariable
    Public GlobalUOM As String          'Already in ACMVariable
    Public AreaName As String           'Could be used for grouping
    Public VarMapID As String
End Structure
Public Structure OptInputData
    Public BlockName As String          'Can be used as Value
    Public BlockID As String            'Can be used as unique ID
    Public PortName As String           'Can be used as Value
    Public PortID As String             'Can be used as unique ID
    Public DataType As String           'Belongs to Properties Sheet
    Public MinVal As Double
    Public MaxVal As Double
    Public TimePeriod As Long
End Structure
