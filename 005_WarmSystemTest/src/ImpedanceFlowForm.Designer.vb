<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ImpedanceFlowForm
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
        Me.btnClose = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.btnAbort = New System.Windows.Forms.Button
        Me.btnStart = New System.Windows.Forms.Button
        Me.lblStatus = New System.Windows.Forms.Label
        Me.btnSavePdf = New System.Windows.Forms.Button
        Me.trImpedanceFlow = New Warm_System_Test.TestReporter
        Me.lblPdfSaved = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(252, 188)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 0
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(325, 52)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "In order to perform this test:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "1. Remove the cold head from the bucket." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "2. Seal the CFE i" & _
            "nlet ""snorkel"" using an ultra-torr fitting." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "3. Press the ""Star" & _
            "t Test"" button below."
        '
        'btnAbort
        '
        Me.btnAbort.Enabled = False
        Me.btnAbort.Location = New System.Drawing.Point(92, 188)
        Me.btnAbort.Name = "btnAbort"
        Me.btnAbort.Size = New System.Drawing.Size(75, 23)
        Me.btnAbort.TabIndex = 5
        Me.btnAbort.Text = "Abort"
        Me.btnAbort.UseVisualStyleBackColor = True
        '
        'btnStart
        '
        Me.btnStart.Location = New System.Drawing.Point(12, 188)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(75, 23)
        Me.btnStart.TabIndex = 4
        Me.btnStart.Text = "Start Test"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.Location = New System.Drawing.Point(12, 102)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(304, 74)
        Me.lblStatus.TabIndex = 6
        Me.lblStatus.Text = "Press 'Start Test' to perform the impedance flow test."
        '
        'btnSavePdf
        '
        Me.btnSavePdf.Location = New System.Drawing.Point(172, 188)
        Me.btnSavePdf.Name = "btnSavePdf"
        Me.btnSavePdf.Size = New System.Drawing.Size(75, 23)
        Me.btnSavePdf.TabIndex = 7
        Me.btnSavePdf.Text = "Save PDF"
        Me.btnSavePdf.UseVisualStyleBackColor = True
        '
        'trImpedanceFlow
        '
        Me.trImpedanceFlow.Expected = "285 to 305"
        Me.trImpedanceFlow.IsHeader = False
        Me.trImpedanceFlow.Location = New System.Drawing.Point(12, 76)
        Me.trImpedanceFlow.Measured = "----"
        Me.trImpedanceFlow.Name = "trImpedanceFlow"
        Me.trImpedanceFlow.Size = New System.Drawing.Size(304, 15)
        Me.trImpedanceFlow.Success = Microsoft.VisualBasic.TriState.UseDefault
        Me.trImpedanceFlow.TabIndex = 2
        Me.trImpedanceFlow.TestName = "Second Stage Heater (W)"
        Me.trImpedanceFlow.ToolTipText = ""
        '
        'lblPdfSaved
        '
        Me.lblPdfSaved.AutoSize = True
        Me.lblPdfSaved.Location = New System.Drawing.Point(9, 228)
        Me.lblPdfSaved.Name = "lblPdfSaved"
        Me.lblPdfSaved.Size = New System.Drawing.Size(74, 13)
        Me.lblPdfSaved.TabIndex = 8
        Me.lblPdfSaved.Text = "PDF Saved to"
        '
        'ImpedanceFlowForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(339, 261)
        Me.Controls.Add(Me.lblPdfSaved)
        Me.Controls.Add(Me.btnSavePdf)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnAbort)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(Me.trImpedanceFlow)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnClose)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(355, 300)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(355, 300)
        Me.Name = "ImpedanceFlowForm"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Impedance Flow Test"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents trImpedanceFlow As Warm_System_Test.TestReporter
    Friend WithEvents btnAbort As System.Windows.Forms.Button
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents btnSavePdf As System.Windows.Forms.Button
    Friend WithEvents lblPdfSaved As System.Windows.Forms.Label
End Class
