<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OptSettingsDlg
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.chkMargCosts = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.chkDoStartStop = New System.Windows.Forms.CheckBox()
        Me.lblStartStopForbidden = New System.Windows.Forms.Label()
        Me.chkStartStopForbidden = New System.Windows.Forms.CheckBox()
        Me.lblStartStopFromFlowsheet = New System.Windows.Forms.Label()
        Me.chkStartStopFromFlowsheet = New System.Windows.Forms.CheckBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.chkLoadShedding = New System.Windows.Forms.CheckBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.chkDoStandBy = New System.Windows.Forms.CheckBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtHotStandy = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cmbFlowsheetUpdateOption = New System.Windows.Forms.ComboBox()
        Me.cmbGetDataOption = New System.Windows.Forms.ComboBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtReconSnapshotPath = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtCutStrat = New System.Windows.Forms.TextBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.txtMaxSol = New System.Windows.Forms.TextBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.txtMaxTim = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.txtCutOff = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.txtMaxNod = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.txtPresolve = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtOPtCr = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkMargCosts
        '
        Me.chkMargCosts.AutoSize = True
        Me.chkMargCosts.Location = New System.Drawing.Point(13, 13)
        Me.chkMargCosts.Name = "chkMargCosts"
        Me.chkMargCosts.Size = New System.Drawing.Size(15, 14)
        Me.chkMargCosts.TabIndex = 0
        Me.chkMargCosts.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(35, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(147, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Calculate marginal utility costs"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(35, 37)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(147, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Enable start/stop calculations"
        '
        'chkDoStartStop
        '
        Me.chkDoStartStop.AutoSize = True
        Me.chkDoStartStop.Location = New System.Drawing.Point(13, 37)
        Me.chkDoStartStop.Name = "chkDoStartStop"
        Me.chkDoStartStop.Size = New System.Drawing.Size(15, 14)
        Me.chkDoStartStop.TabIndex = 2
        Me.chkDoStartStop.UseVisualStyleBackColor = True
        '
        'lblStartStopForbidden
        '
        Me.lblStartStopForbidden.AutoSize = True
        Me.lblStartStopForbidden.Location = New System.Drawing.Point(35, 62)
        Me.lblStartStopForbidden.Name = "lblStartStopForbidden"
        Me.lblStartStopForbidden.Size = New System.Drawing.Size(208, 13)
        Me.lblStartStopForbidden.TabIndex = 5
        Me.lblStartStopForbidden.Text = "No equipment startup or shutdown allowed"
        '
        'chkStartStopForbidden
        '
        Me.chkStartStopForbidden.AutoSize = True
        Me.chkStartStopForbidden.Location = New System.Drawing.Point(13, 62)
        Me.chkStartStopForbidden.Name = "chkStartStopForbidden"
        Me.chkStartStopForbidden.Size = New System.Drawing.Size(15, 14)
        Me.chkStartStopForbidden.TabIndex = 4
        Me.chkStartStopForbidden.UseVisualStyleBackColor = True
        '
        'lblStartStopFromFlowsheet
        '
        Me.lblStartStopFromFlowsheet.AutoSize = True
        Me.lblStartStopFromFlowsheet.Location = New System.Drawing.Point(35, 84)
        Me.lblStartStopFromFlowsheet.Name = "lblStartStopFromFlowsheet"
        Me.lblStartStopFromFlowsheet.Size = New System.Drawing.Size(153, 13)
        Me.lblStartStopFromFlowsheet.TabIndex = 7
        Me.lblStartStopFromFlowsheet.Text = "Get current flow from flowsheet"
        '
        'chkStartStopFromFlowsheet
        '
        Me.chkStartStopFromFlowsheet.AutoSize = True
        Me.chkStartStopFromFlowsheet.Location = New System.Drawing.Point(13, 84)
        Me.chkStartStopFromFlowsheet.Name = "chkStartStopFromFlowsheet"
        Me.chkStartStopFromFlowsheet.Size = New System.Drawing.Size(15, 14)
        Me.chkStartStopFromFlowsheet.TabIndex = 6
        Me.chkStartStopFromFlowsheet.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(307, 8)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 8
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(307, 37)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(35, 104)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(106, 13)
        Me.Label5.TabIndex = 11
        Me.Label5.Text = "Enable loadshedding"
        '
        'chkLoadShedding
        '
        Me.chkLoadShedding.AutoSize = True
        Me.chkLoadShedding.Location = New System.Drawing.Point(13, 104)
        Me.chkLoadShedding.Name = "chkLoadShedding"
        Me.chkLoadShedding.Size = New System.Drawing.Size(15, 14)
        Me.chkLoadShedding.TabIndex = 10
        Me.chkLoadShedding.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(35, 124)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(151, 13)
        Me.Label6.TabIndex = 13
        Me.Label6.Text = "Enable hot standy caluclations"
        '
        'chkDoStandBy
        '
        Me.chkDoStandBy.AutoSize = True
        Me.chkDoStandBy.Location = New System.Drawing.Point(13, 124)
        Me.chkDoStandBy.Name = "chkDoStandBy"
        Me.chkDoStandBy.Size = New System.Drawing.Size(15, 14)
        Me.chkDoStandBy.TabIndex = 12
        Me.chkDoStandBy.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(183, 145)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(60, 13)
        Me.Label7.TabIndex = 14
        Me.Label7.Text = "Hot Standy"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(332, 145)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(50, 13)
        Me.Label8.TabIndex = 15
        Me.Label8.Text = "tonnes/h"
        '
        'txtHotStandy
        '
        Me.txtHotStandy.Location = New System.Drawing.Point(252, 141)
        Me.txtHotStandy.Name = "txtHotStandy"
        Me.txtHotStandy.Size = New System.Drawing.Size(74, 20)
        Me.txtHotStandy.TabIndex = 16
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(38, 174)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(205, 13)
        Me.Label9.TabIndex = 17
        Me.Label9.Text = "Flowsheet update option after optimization"
        '
        'cmbFlowsheetUpdateOption
        '
        Me.cmbFlowsheetUpdateOption.FormattingEnabled = True
        Me.cmbFlowsheetUpdateOption.Items.AddRange(New Object() {"Express Update", "Full Update", "Semi-Express Update"})
        Me.cmbFlowsheetUpdateOption.Location = New System.Drawing.Point(282, 172)
        Me.cmbFlowsheetUpdateOption.Name = "cmbFlowsheetUpdateOption"
        Me.cmbFlowsheetUpdateOption.Size = New System.Drawing.Size(100, 21)
        Me.cmbFlowsheetUpdateOption.TabIndex = 18
        '
        'cmbGetDataOption
        '
        Me.cmbGetDataOption.FormattingEnabled = True
        Me.cmbGetDataOption.Items.AddRange(New Object() {"Everytime", "Once"})
        Me.cmbGetDataOption.Location = New System.Drawing.Point(282, 201)
        Me.cmbGetDataOption.Name = "cmbGetDataOption"
        Me.cmbGetDataOption.Size = New System.Drawing.Size(100, 21)
        Me.cmbGetDataOption.TabIndex = 20
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(38, 203)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(142, 13)
        Me.Label10.TabIndex = 19
        Me.Label10.Text = "Retrieve data from flowsheet"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(38, 232)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(301, 13)
        Me.Label11.TabIndex = 21
        Me.Label11.Text = "Description of the snapshot to be loaded in data reconciliation:"
        '
        'txtReconSnapshotPath
        '
        Me.txtReconSnapshotPath.Location = New System.Drawing.Point(41, 261)
        Me.txtReconSnapshotPath.Name = "txtReconSnapshotPath"
        Me.txtReconSnapshotPath.Size = New System.Drawing.Size(344, 20)
        Me.txtReconSnapshotPath.TabIndex = 22
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtCutStrat)
        Me.GroupBox1.Controls.Add(Me.Label18)
        Me.GroupBox1.Controls.Add(Me.txtMaxSol)
        Me.GroupBox1.Controls.Add(Me.Label17)
        Me.GroupBox1.Controls.Add(Me.txtMaxTim)
        Me.GroupBox1.Controls.Add(Me.Label16)
        Me.GroupBox1.Controls.Add(Me.txtCutOff)
        Me.GroupBox1.Controls.Add(Me.Label15)
        Me.GroupBox1.Controls.Add(Me.txtMaxNod)
        Me.GroupBox1.Controls.Add(Me.Label14)
        Me.GroupBox1.Controls.Add(Me.txtPresolve)
        Me.GroupBox1.Controls.Add(Me.Label13)
        Me.GroupBox1.Controls.Add(Me.txtOPtCr)
        Me.GroupBox1.Controls.Add(Me.Label12)
        Me.GroupBox1.Location = New System.Drawing.Point(41, 300)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(344, 196)
        Me.GroupBox1.TabIndex = 23
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "MILP Optimiser settings"
        '
        'txtCutStrat
        '
        Me.txtCutStrat.Location = New System.Drawing.Point(221, 144)
        Me.txtCutStrat.Name = "txtCutStrat"
        Me.txtCutStrat.Size = New System.Drawing.Size(100, 20)
        Me.txtCutStrat.TabIndex = 13
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(18, 165)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(111, 13)
        Me.Label18.TabIndex = 12
        Me.Label18.Text = "Presolve Strategy(0-1)"
        '
        'txtMaxSol
        '
        Me.txtMaxSol.Location = New System.Drawing.Point(221, 48)
        Me.txtMaxSol.Name = "txtMaxSol"
        Me.txtMaxSol.Size = New System.Drawing.Size(100, 20)
        Me.txtMaxSol.TabIndex = 11
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(18, 27)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(161, 13)
        Me.Label17.TabIndex = 10
        Me.Label17.Text = "Maximunm gap from optimality(%)"
        '
        'txtMaxTim
        '
        Me.txtMaxTim.Location = New System.Drawing.Point(221, 72)
        Me.txtMaxTim.Name = "txtMaxTim"
        Me.txtMaxTim.Size = New System.Drawing.Size(100, 20)
        Me.txtMaxTim.TabIndex = 9
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(18, 73)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(156, 13)
        Me.Label16.TabIndex = 8
        Me.Label16.Text = "Maximum search time(Seconds)"
        '
        'txtCutOff
        '
        Me.txtCutOff.Location = New System.Drawing.Point(221, 120)
        Me.txtCutOff.Name = "txtCutOff"
        Me.txtCutOff.Size = New System.Drawing.Size(100, 20)
        Me.txtCutOff.TabIndex = 7
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(18, 142)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(59, 13)
        Me.Label15.TabIndex = 6
        Me.Label15.Text = "Cut Stratey"
        '
        'txtMaxNod
        '
        Me.txtMaxNod.Location = New System.Drawing.Point(221, 96)
        Me.txtMaxNod.Name = "txtMaxNod"
        Me.txtMaxNod.Size = New System.Drawing.Size(100, 20)
        Me.txtMaxNod.TabIndex = 5
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(18, 119)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(166, 13)
        Me.Label14.TabIndex = 4
        Me.Label14.Text = "Cut off value(Max. expected cost)"
        '
        'txtPresolve
        '
        Me.txtPresolve.Location = New System.Drawing.Point(221, 168)
        Me.txtPresolve.Name = "txtPresolve"
        Me.txtPresolve.Size = New System.Drawing.Size(100, 20)
        Me.txtPresolve.TabIndex = 3
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(18, 96)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(182, 13)
        Me.Label13.TabIndex = 2
        Me.Label13.Text = "Maximum number of nodes to explore"
        '
        'txtOPtCr
        '
        Me.txtOPtCr.Location = New System.Drawing.Point(221, 24)
        Me.txtOPtCr.Name = "txtOPtCr"
        Me.txtOPtCr.Size = New System.Drawing.Size(100, 20)
        Me.txtOPtCr.TabIndex = 1
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(18, 50)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(180, 13)
        Me.Label12.TabIndex = 0
        Me.Label12.Text = "Maximum number of integer solutions"
        '
        'OptSettingsDlg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(418, 520)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.txtReconSnapshotPath)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.cmbGetDataOption)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.cmbFlowsheetUpdateOption)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.txtHotStandy)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.chkDoStandBy)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.chkLoadShedding)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.lblStartStopFromFlowsheet)
        Me.Controls.Add(Me.chkStartStopFromFlowsheet)
        Me.Controls.Add(Me.lblStartStopForbidden)
        Me.Controls.Add(Me.chkStartStopForbidden)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.chkDoStartStop)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.chkMargCosts)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "OptSettingsDlg"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Optimization Settings"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkMargCosts As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents chkDoStartStop As System.Windows.Forms.CheckBox
    Friend WithEvents lblStartStopForbidden As System.Windows.Forms.Label
    Friend WithEvents chkStartStopForbidden As System.Windows.Forms.CheckBox
    Friend WithEvents lblStartStopFromFlowsheet As System.Windows.Forms.Label
    Friend WithEvents chkStartStopFromFlowsheet As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents chkLoadShedding As System.Windows.Forms.CheckBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents chkDoStandBy As System.Windows.Forms.CheckBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtHotStandy As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents cmbFlowsheetUpdateOption As System.Windows.Forms.ComboBox
    Friend WithEvents cmbGetDataOption As System.Windows.Forms.ComboBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtReconSnapshotPath As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtCutStrat As System.Windows.Forms.TextBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents txtMaxSol As System.Windows.Forms.TextBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents txtMaxTim As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents txtCutOff As System.Windows.Forms.TextBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents txtMaxNod As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents txtPresolve As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents txtOPtCr As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
End Class
