''' <summary>
''' A settings dialog for solver and scheduling options that uses its own text boxes, check boxes
''' and combo boxes as the live store for every property value. Each property getter reads the
''' control's current contents into its backing field, parsing numbers where needed, and each setter
''' writes the value back into the control. Values a caller sets before the dialog is shown
''' therefore appear in its controls, and values read afterwards reflect whatever the user left
''' there. Validating handlers on the numeric boxes cancel the focus change until the text parses,
''' and for some boxes until it falls in a range, showing a message box on each rejection. The Load
''' handler and the check-box change handlers keep dependent controls enabled only while their
''' parent option is checked.
''' </summary>
Public Class OptSettingsDlg

    ''' <summary>
    ''' Each property getter below overwrites its backing field from the control, so the control,
    ''' not the field, holds the value that counts.
    ''' </summary>
    Dim mCutOff As Double
    Dim mMaxNod As Integer
    Dim mMaxSol As Integer
    Dim mMaxTim As Integer
    Dim mOptCr As Double
    Dim mCutStrat As Integer
    ''' <summary>
    ''' ZeroTol and DoErrorCheck have no control behind them, so they keep whatever a caller
    ''' assigns.
    ''' </summary>
    Public ZeroTol As Double
    Dim mDoStartStop, mDoStandBy, mMargCosts As Boolean
    Dim mPresolve As Integer
    Public DoErrorCheck As Boolean

    Public Property CutOff() As Double
        Get
            ' Double.Parse throws if the text is empty or not a number. The Validating handler for
            ' this box is what stops such text when focus moves away.
            Me.mCutOff = Double.Parse(txtCutOff.Text)
            Return mCutOff
        End Get
        Set(ByVal value As Double)
            Me.mCutOff = value
            ' ToString and Double.Parse both use the current culture, so a value set here reads
            ' back the same way in the getter.
            Me.txtCutOff.Text = Me.mCutOff.ToString
        End Set
    End Property

    Public Property MaxNod() As Integer
        Get
            ' Integer.Parse rejects decimal text such as "2.5", which matches the integer range
            ' check in the Validating handler for this box.
            Me.mMaxNod = Integer.Parse(txtMaxNod.Text)
            Return mMaxNod
        End Get
        Set(ByVal value As Integer)
            Me.mMaxNod = value
            Me.txtMaxNod.Text = Me.mMaxNod.ToString
        End Set
    End Property

    Public Property MaxSol() As Integer
        Get
            Me.mMaxSol = Integer.Parse(txtMaxSol.Text)
            Return mMaxSol
        End Get
        Set(ByVal value As Integer)
            Me.mMaxSol = value
            Me.txtMaxSol.Text = Me.mMaxSol.ToString
        End Set
    End Property

    Public Property MaxTim() As Integer
        Get
            Me.mMaxTim = Integer.Parse(txtMaxTim.Text)
            Return mMaxTim
        End Get
        Set(ByVal value As Integer)
            Me.mMaxTim = value
            Me.txtMaxTim.Text = Me.mMaxTim.ToString
        End Set
    End Property

    Public Property OptCr() As Double
        Get
            Me.mOptCr = Double.Parse(txtOPtCr.Text)
            Return mOptCr
        End Get
        Set(ByVal value As Double)
            Me.mOptCr = value
            Me.txtOPtCr.Text = Me.mOptCr.ToString
        End Set
    End Property

    Public Property CutStrat() As Integer
        Get
            Me.mCutStrat = Integer.Parse(txtCutStrat.Text)
            Return mCutStrat
        End Get
        Set(ByVal value As Integer)
            Me.mCutStrat = value
            Me.txtCutStrat.Text = Me.mCutStrat.ToString
        End Set
    End Property

    Public Property DoStartStop() As Boolean
        Get
            ' Check-box getters cannot fail to parse, so no validation handler exists for them.
            Me.mDoStartStop = chkDoStartStop.Checked
            Return mDoStartStop
        End Get
        Set(ByVal value As Boolean)
            Me.mDoStartStop = value
            chkDoStartStop.Checked = Me.mDoStartStop
        End Set
    End Property

    Dim mHotStandby As Double

    Public Property HotStandby() As Double
        Get
            ' Parses the stand-by text even while the box is disabled. Disabling only blocks
            ' editing and keeps the last value.
            Me.mHotStandby = Double.Parse(txtHotStandy.Text)
            Return mHotStandby
        End Get
        Set(ByVal value As Double)
            Me.mHotStandby = value
            txtHotStandy.Text = Me.mHotStandby.ToString
        End Set
    End Property

    Public Property DoStandBy() As Boolean
        Get
            Me.mDoStandBy = chkDoStandBy.Checked
            Return mDoStandBy
        End Get
        Set(ByVal value As Boolean)
            Me.mDoStandBy = value
            chkDoStandBy.Checked = Me.mDoStandBy
        End Set
    End Property

    Public Property MargCosts() As Boolean
        Get
            Me.mMargCosts = chkMargCosts.Checked
            Return mMargCosts
        End Get
        Set(ByVal value As Boolean)
            Me.mMargCosts = value
            chkMargCosts.Checked = Me.mMargCosts
        End Set
    End Property

    Public Property Presolve() As Integer
        Get
            Me.mPresolve = Integer.Parse(txtPresolve.Text)
            Return mPresolve
        End Get
        Set(ByVal value As Integer)
            Me.mPresolve = value
            Me.txtPresolve.Text = Me.mPresolve.ToString
        End Set
    End Property

    Dim mStartStopForbidden As Boolean

    Public Property StartStopForbidden() As Boolean
        Get
            Me.mStartStopForbidden = chkStartStopForbidden.Checked
            Return mStartStopForbidden
        End Get
        Set(ByVal value As Boolean)
            Me.mStartStopForbidden = value
            chkStartStopForbidden.Checked = Me.mStartStopForbidden
        End Set
    End Property

    Dim mStartStopFromFlowsheet As Boolean

    Public Property StartStopFromFlowsheet() As Boolean
        Get
            Me.mStartStopFromFlowsheet = chkStartStopFromFlowsheet.Checked
            Return mStartStopFromFlowsheet
        End Get
        Set(ByVal value As Boolean)
            Me.mStartStopFromFlowsheet = value
            chkStartStopFromFlowsheet.Checked = Me.mStartStopFromFlowsheet
        End Set
    End Property

    Dim mLoadSheddingEnabled As Boolean

    Public Property LoadSheddingEnabled() As Boolean
        Get
            Me.mLoadSheddingEnabled = chkLoadShedding.Checked
            Return mLoadSheddingEnabled
        End Get
        Set(ByVal value As Boolean)
            Me.mLoadSheddingEnabled = value
            chkLoadShedding.Checked = Me.mLoadSheddingEnabled
        End Set
    End Property

    Dim mFlowsheetUpdateString As String
    Public Property FlowsheetUpdateString As String
        Get
            ' Combo Text returns typed or selected text as it stands. Nothing checks that it
            ' matches one of the list items.
            Me.mFlowsheetUpdateString = cmbFlowsheetUpdateOption.Text
            Return mFlowsheetUpdateString
        End Get
        Set(value As String)
            Me.mFlowsheetUpdateString = value
            Me.cmbFlowsheetUpdateOption.Text = mFlowsheetUpdateString
        End Set
    End Property

    Dim mDataOptionString As String

    Public Property DataOptionString As String
        Get
            Me.mDataOptionString = cmbGetDataOption.Text
            Return mDataOptionString
        End Get
        Set(value As String)
            Me.mDataOptionString = value
            Me.cmbGetDataOption.Text = mDataOptionString
        End Set
    End Property

    Dim mReconSnapshotPath As String

    Public Property ReconSnapshotPath As String
        Get
            ' Returned as typed. Nothing here checks that the path exists.
            Me.mReconSnapshotPath = txtReconSnapshotPath.Text
            Return mReconSnapshotPath
        End Get
        Set(value As String)
            Me.mReconSnapshotPath = value
            Me.txtReconSnapshotPath.Text = mReconSnapshotPath
        End Set
    End Property

    ''' <summary>
    ''' CheckedChanged fires only when Checked actually changes, so a value set equal to the default
    ''' raises no event. This sets the dependent controls' enabled state once from whatever the
    ''' properties left in the check boxes.
    ''' </summary>
    Private Sub OptSettingsDlg_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        chkStartStopForbidden.Enabled = chkDoStartStop.Checked
        lblStartStopForbidden.Enabled = chkDoStartStop.Checked
        chkStartStopFromFlowsheet.Enabled = chkDoStartStop.Checked
        lblStartStopFromFlowsheet.Enabled = chkDoStartStop.Checked
        txtHotStandy.Enabled = chkDoStandBy.Checked
    End Sub

    ''' <summary>
    ''' Overload resolution picks this version when Min and Max are Double, as in the call with 0.0
    ''' and 100.0. Bounds are inclusive, so for that range "100" passes and "150" fails.
    ''' </summary>
    Private Function ValidatingText(ByVal Text As String, ByVal Min As Double, ByVal Max As Double) As Boolean
        'validate that Text is between Min and Max.
        Dim DoubleVar As Double
        ValidatingText = False

        If Double.TryParse(Text, DoubleVar) Then
            'it is a number
            If DoubleVar > Max Or DoubleVar < Min Then
                MsgBox(String.Format("Enter a number between {0} and {1}.", Min, Max), MsgBoxStyle.Exclamation)
            Else
                'valid number
                ValidatingText = True
            End If
        Else
            MsgBox("Enter a number.", MsgBoxStyle.Exclamation)
        End If
    End Function
    ''' <summary>
    ''' Chosen when Min and Max are Integer literals. Bounds are inclusive: with -1 and 2, the
    ''' values -1, 0, 1 and 2 pass, while "3" or "1.5" fails.
    ''' </summary>
    Private Function ValidatingText(ByVal Text As String, ByVal Min As Integer, ByVal Max As Integer) As Boolean
        'validate that Text is between Min and Max.
        Dim IntegerVar As Integer
        ValidatingText = False

        If Integer.TryParse(Text, IntegerVar) Then
            'it is a number
            If IntegerVar > Max Or IntegerVar < Min Then
                MsgBox(String.Format("Enter a integer between {0} and {1}.", Min, Max), MsgBoxStyle.Exclamation)
            Else
                'valid number
                ValidatingText = True
            End If
        Else
            MsgBox("Enter a integer number.", MsgBoxStyle.Exclamation)
        End If
    End Function
    ''' <summary>
    ''' Checks only that the text parses, with no range. A DataType other than Integer or Double
    ''' leaves the result False with no message, so the caller would cancel silently.
    ''' </summary>
    Private Function ValidatingText(ByVal Text As String, ByVal DataType As Type) As Boolean
        'validate that Text parses as DataType.
        ValidatingText = False
        ' Types are matched by comparing their FullName strings.
        If DataType.FullName = GetType(Integer).FullName Then
            Dim IntegerVar As Integer
            If Integer.TryParse(Text, IntegerVar) Then
                ValidatingText = True
            Else
                MsgBox("Enter a number.", MsgBoxStyle.Exclamation)
            End If
        ElseIf DataType.FullName = GetType(Double).FullName Then
            Dim DoubleVar As Double
            If Double.TryParse(Text, DoubleVar) Then
                ValidatingText = True
            Else
                MsgBox("Enter a number.", MsgBoxStyle.Exclamation)
            End If
        End If
    End Function

    Private Sub txtHotStandy_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtHotStandy.Validating
        ' Setting e.Cancel keeps focus in the box until the text parses as a Double, at any sign
        ' or size.
        If Not ValidatingText(txtHotStandy.Text, GetType(Double)) Then
            e.Cancel = True
        End If
    End Sub


    Private Sub txtOPtCr_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtOPtCr.Validating
        ' The Double literals route this call to the ranged Double overload, so a fractional value
        ' such as "12.5" is accepted.
        If Not ValidatingText(txtOPtCr.Text, 0.0, 100.0) Then
            e.Cancel = True
        End If
    End Sub

    Private Sub txtMaxSol_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtMaxSol.Validating
        ' The Integer literals route this call to the ranged Integer overload, giving an inclusive
        ' range of 0 to 1000000.
        If Not ValidatingText(txtMaxSol.Text, 0, 1000000) Then
            e.Cancel = True
        End If
    End Sub

    Private Sub txtMaxTim_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtMaxTim.Validating
        ' Uses the same 0 to 1000000 integer range as the solution and node limits.
        If Not ValidatingText(txtMaxTim.Text, 0, 1000000) Then
            e.Cancel = True
        End If
    End Sub

    Private Sub txtMaxNod_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtMaxNod.Validating
        ' Negative node counts are rejected, and so is anything above 1000000.
        If Not ValidatingText(txtMaxNod.Text, 0, 1000000) Then
            e.Cancel = True
        End If
    End Sub


    Private Sub txtCutOff_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtCutOff.Validating
        ' Any parseable Double passes here, including negative values, because no range is given.
        If Not ValidatingText(txtCutOff.Text, GetType(Double)) Then
            e.Cancel = True
        End If
    End Sub

    Private Sub txtCutStrat_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtCutStrat.Validating
        ' Only the integers -1 through 2 are accepted for the cut strategy text.
        If Not ValidatingText(txtCutStrat.Text, -1, 2) Then
            e.Cancel = True
        End If
    End Sub

    Private Sub txtPresolve_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtPresolve.Validating
        ' Any parseable integer passes, including negatives, because the type-only overload
        ' applies no range.
        If Not ValidatingText(txtPresolve.Text, GetType(Integer)) Then
            e.Cancel = True
        End If

    End Sub


    Private Sub chkDoStandBy_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkDoStandBy.CheckedChanged
        ' Only enables or disables the stand-by box. Its text stays in place and can still be read
        ' through HotStandby.
        txtHotStandy.Enabled = chkDoStandBy.Checked
    End Sub

    ''' <summary>
    ''' Enables the forbidden and from-flowsheet options, along with their labels, only while
    ''' start-stop is checked.
    ''' </summary>
    Private Sub chkDoStartStop_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkDoStartStop.CheckedChanged
        chkStartStopForbidden.Enabled = chkDoStartStop.Checked
        lblStartStopForbidden.Enabled = chkDoStartStop.Checked
        chkStartStopFromFlowsheet.Enabled = chkDoStartStop.Checked
        lblStartStopFromFlowsheet.Enabled = chkDoStartStop.Checked
        ' Refreshes the stand-by box from chkDoStandBy, not from start-stop, so its enabled state
        ' depends only on the stand-by check box.
        txtHotStandy.Enabled = chkDoStandBy.Checked
    End Sub
End Class
