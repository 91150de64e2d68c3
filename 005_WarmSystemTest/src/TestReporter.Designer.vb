<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TestReporter
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container
        Me.lblTestName = New System.Windows.Forms.Label
        Me.lblExpected = New System.Windows.Forms.Label
        Me.lblMeasured = New System.Windows.Forms.Label
        Me.ttRow = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'lblTestName
        '
        Me.lblTestName.Location = New System.Drawing.Point(0, 0)
        Me.lblTestName.Name = "lblTestName"
        Me.lblTestName.Size = New System.Drawing.Size(150, 15)
        Me.lblTestName.TabIndex = 0
        Me.lblTestName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblExpected
        '
        Me.lblExpected.Location = New System.Drawing.Point(150, 0)
        Me.lblExpected.Name = "lblExpected"
        Me.lblExpected.Size = New System.Drawing.Size(75, 15)
        Me.lblExpected.TabIndex = 1
        Me.lblExpected.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblMeasured
        '
        Me.lblMeasured.Location = New System.Drawing.Point(225, 0)
        Me.lblMeasured.Name = "lblMeasured"
        Me.lblMeasured.Size = New System.Drawing.Size(79, 15)
        Me.lblMeasured.TabIndex = 2
        Me.lblMeasured.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'TestReporter
        '
        Me.Controls.Add(Me.lblMeasured)
        Me.Controls.Add(Me.lblExpected)
        Me.Controls.Add(Me.lblTestName)
        Me.Name = "TestReporter"
        Me.Size = New System.Drawing.Size(304, 15)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblTestName As System.Windows.Forms.Label
    Friend WithEvents lblExpected As System.Windows.Forms.Label
    Friend WithEvents lblMeasured As System.Windows.Forms.Label
    Friend WithEvents ttRow As System.Windows.Forms.ToolTip

End Class
