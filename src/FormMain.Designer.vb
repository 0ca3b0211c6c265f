<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMain
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.LabelVersion = New System.Windows.Forms.Label()
        Me.ButtonKit = New System.Windows.Forms.Button()
        Me.ButtonLicense = New System.Windows.Forms.Button()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.ColumnSerial = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnVersion = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnProgress = New DataGridViewProgressColumn()
        Me.ColumnButton = New DataGridViewDisableButtonColumn()
        Me.TimerScan = New System.Windows.Forms.Timer(Me.components)
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LabelVersion
        '
        Me.LabelVersion.AutoSize = True
        Me.LabelVersion.Location = New System.Drawing.Point(12, 17)
        Me.LabelVersion.Name = "LabelVersion"
        Me.LabelVersion.TabIndex = 0
        '
        'ButtonKit
        '
        Me.ButtonKit.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonKit.Location = New System.Drawing.Point(560, 10)
        Me.ButtonKit.Name = "ButtonKit"
        Me.ButtonKit.Size = New System.Drawing.Size(110, 28)
        Me.ButtonKit.TabIndex = 1
        Me.ButtonKit.Text = "Kit settings"
        Me.ButtonKit.UseVisualStyleBackColor = True
        '
        'ButtonLicense
        '
        Me.ButtonLicense.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonLicense.Location = New System.Drawing.Point(676, 10)
        Me.ButtonLicense.Name = "ButtonLicense"
        Me.ButtonLicense.Size = New System.Drawing.Size(110, 28)
        Me.ButtonLicense.TabIndex = 2
        Me.ButtonLicense.Text = "License"
        Me.ButtonLicense.UseVisualStyleBackColor = True
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGridView1.AutoGenerateColumns = False
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColumnSerial, Me.ColumnVersion, Me.ColumnStatus, Me.ColumnProgress, Me.ColumnButton})
        Me.DataGridView1.Location = New System.Drawing.Point(12, 46)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.Size = New System.Drawing.Size(774, 300)
        Me.DataGridView1.TabIndex = 3
        '
        'ColumnSerial
        '
        Me.ColumnSerial.DataPropertyName = "Serial"
        Me.ColumnSerial.HeaderText = "Serial"
        Me.ColumnSerial.Name = "ColumnSerial"
        Me.ColumnSerial.Width = 90
        '
        'ColumnVersion
        '
        Me.ColumnVersion.DataPropertyName = "Version"
        Me.ColumnVersion.Name = "ColumnVersion"
        Me.ColumnVersion.Width = 110
        '
        'ColumnStatus
        '
        Me.ColumnStatus.DataPropertyName = "StatusMsg"
        Me.ColumnStatus.HeaderText = "Status"
        Me.ColumnStatus.Name = "ColumnStatus"
        Me.ColumnStatus.Width = 360
        '
        'ColumnProgress
        '
        Me.ColumnProgress.DataPropertyName = "Progress"
        Me.ColumnProgress.HeaderText = "Progress"
        Me.ColumnProgress.Name = "ColumnProgress"
        Me.ColumnProgress.Width = 110
        '
        'ColumnButton
        '
        Me.ColumnButton.DataPropertyName = "ButtonText"
        Me.ColumnButton.HeaderText = ""
        Me.ColumnButton.Name = "ColumnButton"
        Me.ColumnButton.Width = 90
        '
        'TimerScan
        '
        Me.TimerScan.Interval = 1000
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(798, 358)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.ButtonLicense)
        Me.Controls.Add(Me.ButtonKit)
        Me.Controls.Add(Me.LabelVersion)
        Me.Name = "FormMain"
        Me.Text = "Remote PAC Installer"
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LabelVersion As Label
    Friend WithEvents ButtonKit As Button
    Friend WithEvents ButtonLicense As Button
    Friend WithEvents DataGridView1 As DataGridView
    Friend WithEvents ColumnSerial As DataGridViewTextBoxColumn
    Friend WithEvents ColumnVersion As DataGridViewTextBoxColumn
    Friend WithEvents ColumnStatus As DataGridViewTextBoxColumn
    Friend WithEvents ColumnProgress As DataGridViewProgressColumn
    Friend WithEvents ColumnButton As DataGridViewDisableButtonColumn
    Friend WithEvents TimerScan As System.Windows.Forms.Timer
End Class
