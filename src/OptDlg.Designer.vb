<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OptDlg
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
		Me.btnPresolveErrorCheck = New System.Windows.Forms.Button()
		Me.btnErrorTracking = New System.Windows.Forms.Button()
		Me.btnViewLPModel = New System.Windows.Forms.Button()
		Me.btnViewLogFile = New System.Windows.Forms.Button()
		Me.btnExit = New System.Windows.Forms.Button()
		Me.OptControl1 = New AUOptMosel.OptControl()
		Me.SuspendLayout()
		'
		'btnPresolveErrorCheck
		'
		Me.btnPresolveErrorCheck.AutoSize = True
		Me.btnPresolveErrorCheck.Location = New System.Drawing.Point(12, 12)
		Me.btnPresolveErrorCheck.Name = "btnPresolveErrorCheck"
		Me.btnPresolveErrorCheck.Size = New System.Drawing.Size(143, 31)
		Me.btnPresolveErrorCheck.TabIndex = 0
		Me.btnPresolveErrorCheck.Text = "Run Presolve Error Check"
		Me.btnPresolveErrorCheck.UseVisualStyleBackColor = True
		'
		'btnErrorTracking
		'
		Me.btnErrorTracking.AutoSize = True
		Me.btnErrorTracking.Location = New System.Drawing.Point(12, 59)
		Me.btnErrorTracking.Name = "btnErrorTracking"
		Me.btnErrorTracking.Size = New System.Drawing.Size(143, 31)
		Me.btnErrorTracking.TabIndex = 1
		Me.btnErrorTracking.Text = "Excute Error Tracking Run"
		Me.btnErrorTracking.UseVisualStyleBackColor = True
		'
		'btnViewLPModel
		'
		Me.btnViewLPModel.AutoSize = True
		Me.btnViewLPModel.Location = New System.Drawing.Point(175, 12)
		Me.btnViewLPModel.Name = "btnViewLPModel"
		Me.btnViewLPModel.Size = New System.Drawing.Size(88, 31)
		Me.btnViewLPModel.TabIndex = 2
		Me.btnViewLPModel.Text = "View LP Model"
		Me.btnViewLPModel.UseVisualStyleBackColor = True
		'
		'btnViewLogFile
		'
		Me.btnViewLogFile.AutoSize = True
		Me.btnViewLogFile.Location = New System.Drawing.Point(175, 59)
		Me.btnViewLogFile.Name = "btnViewLogFile"
		Me.btnViewLogFile.Size = New System.Drawing.Size(88, 31)
		Me.btnViewLogFile.TabIndex = 3
		Me.btnViewLogFile.Text = "View Log File"
		Me.btnViewLogFile.UseVisualStyleBackColor = True
		'
		'btnExit
		'
		Me.btnExit.Location = New System.Drawing.Point(303, 12)
		Me.btnExit.Name = "btnExit"
		Me.btnExit.Size = New System.Drawing.Size(81, 31)
		Me.btnExit.TabIndex = 4
		Me.btnExit.Text = "Exit"
		Me.btnExit.UseVisualStyleBackColor = True
		'
		'OptControl1
		'
		Me.OptControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
						Or System.Windows.Forms.AnchorStyles.Left) _
						Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.OptControl1.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.OptControl1.Location = New System.Drawing.Point(12, 96)
		Me.OptControl1.Name = "OptControl1"
		Me.OptControl1.Size = New System.Drawing.Size(372, 264)
		Me.OptControl1.TabIndex = 5
		'
		'OptDlg
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(396, 368)
		Me.Controls.Add(Me.OptControl1)
		Me.Controls.Add(Me.btnExit)
		Me.Controls.Add(Me.btnViewLogFile)
		Me.Controls.Add(Me.btnViewLPModel)
		Me.Controls.Add(Me.btnErrorTracking)
		Me.Controls.Add(Me.btnPresolveErrorCheck)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.MinimumSize = New System.Drawing.Size(412, 407)
		Me.Name = "OptDlg"
		Me.ShowIcon = False
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "Optimisation Diagnostics"
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents btnPresolveErrorCheck As System.Windows.Forms.Button
	Friend WithEvents btnErrorTracking As System.Windows.Forms.Button
	Friend WithEvents btnViewLPModel As System.Windows.Forms.Button
	Friend WithEvents btnViewLogFile As System.Windows.Forms.Button
	Friend WithEvents btnExit As System.Windows.Forms.Button
	Friend WithEvents OptControl1 As AUOptMosel.OptControl
End Class
