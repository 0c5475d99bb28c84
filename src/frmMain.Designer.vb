<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.components = New System.ComponentModel.Container()
        Me.lstPorts = New System.Windows.Forms.ListBox()
        Me.lblReadings = New System.Windows.Forms.Label()
        Me.btnCenterSticks = New System.Windows.Forms.Button()
        Me.tmrController = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'lstPorts
        '
        Me.lstPorts.FormattingEnabled = True
        Me.lstPorts.Location = New System.Drawing.Point(12, 12)
        Me.lstPorts.Name = "lstPorts"
        Me.lstPorts.Size = New System.Drawing.Size(260, 95)
        Me.lstPorts.TabIndex = 0
        '
        'lblReadings
        '
        Me.lblReadings.AutoSize = True
        Me.lblReadings.Location = New System.Drawing.Point(12, 118)
        Me.lblReadings.Name = "lblReadings"
        Me.lblReadings.Size = New System.Drawing.Size(0, 13)
        Me.lblReadings.TabIndex = 1
        '
        'btnCenterSticks
        '
        Me.btnCenterSticks.Location = New System.Drawing.Point(12, 226)
        Me.btnCenterSticks.Name = "btnCenterSticks"
        Me.btnCenterSticks.Size = New System.Drawing.Size(100, 23)
        Me.btnCenterSticks.TabIndex = 2
        Me.btnCenterSticks.Text = "Center sticks"
        Me.btnCenterSticks.UseVisualStyleBackColor = True
        '
        'tmrController
        '
        Me.tmrController.Interval = 100
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 261)
        Me.Controls.Add(Me.btnCenterSticks)
        Me.Controls.Add(Me.lblReadings)
        Me.Controls.Add(Me.lstPorts)
        Me.Name = "frmMain"
        Me.Text = "NorreVia"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lstPorts As System.Windows.Forms.ListBox
    Friend WithEvents lblReadings As System.Windows.Forms.Label
    Friend WithEvents btnCenterSticks As System.Windows.Forms.Button
    Friend WithEvents tmrController As System.Windows.Forms.Timer
End Class
