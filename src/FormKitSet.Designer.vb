<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormKitSet
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormKitSet))
        Me.LabelDescription = New System.Windows.Forms.Label()
        Me.LabelMakeKit1 = New System.Windows.Forms.Label()
        Me.ButtonSelectKit = New System.Windows.Forms.Button()
        Me.CheckBoxKitSend = New System.Windows.Forms.CheckBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.LabelKitIdString = New System.Windows.Forms.Label()
        Me.LabelKitId = New System.Windows.Forms.Label()
        Me.ButtonCnacel = New System.Windows.Forms.Button()
        Me.ButtonOk = New System.Windows.Forms.Button()
        Me.LabelSelect = New System.Windows.Forms.Label()
        Me.LinkLabelMakeKit = New System.Windows.Forms.LinkLabel()
        Me.LabelMakeKit2 = New System.Windows.Forms.Label()
        Me.CheckBoxUserfileDelete = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'LabelDescription
        '
        Me.LabelDescription.AutoSize = True
        Me.LabelDescription.ForeColor = System.Drawing.Color.Black
        Me.LabelDescription.Location = New System.Drawing.Point(13, 13)
        Me.LabelDescription.Name = "LabelDescription"
        Me.LabelDescription.Size = New System.Drawing.Size(715, 18)
        Me.LabelDescription.TabIndex = 0
        Me.LabelDescription.Text = "The kit is a function to distribute the same application, system settings, and fi" & _
    "les to multiple OPH-5000i."
        '
        'LabelMakeKit1
        '
        Me.LabelMakeKit1.AutoSize = True
        Me.LabelMakeKit1.Location = New System.Drawing.Point(12, 53)
        Me.LabelMakeKit1.Name = "LabelMakeKit1"
        Me.LabelMakeKit1.Size = New System.Drawing.Size(314, 18)
        Me.LabelMakeKit1.TabIndex = 0
        Me.LabelMakeKit1.Text = "Please follow the steps below to create a kit:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'ButtonSelectKit
        '
        Me.ButtonSelectKit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonSelectKit.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ButtonSelectKit.Location = New System.Drawing.Point(16, 142)
        Me.ButtonSelectKit.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.ButtonSelectKit.Name = "ButtonSelectKit"
        Me.ButtonSelectKit.Size = New System.Drawing.Size(92, 31)
        Me.ButtonSelectKit.TabIndex = 7
        Me.ButtonSelectKit.Text = "Select kit"
        Me.ButtonSelectKit.UseVisualStyleBackColor = True
        '
        'CheckBoxKitSend
        '
        Me.CheckBoxKitSend.AutoSize = True
        Me.CheckBoxKitSend.Checked = True
        Me.CheckBoxKitSend.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxKitSend.Location = New System.Drawing.Point(12, 218)
        Me.CheckBoxKitSend.Name = "CheckBoxKitSend"
        Me.CheckBoxKitSend.Size = New System.Drawing.Size(542, 22)
        Me.CheckBoxKitSend.TabIndex = 17
        Me.CheckBoxKitSend.Text = "Send the kit: When checked, it will send the kit following the system update."
        Me.CheckBoxKitSend.UseVisualStyleBackColor = True
        Me.CheckBoxKitSend.Visible = False
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "KIT file|*.KIT"
        Me.OpenFileDialog1.Title = "Select KIT file"
        '
        'LabelKitIdString
        '
        Me.LabelKitIdString.AutoSize = True
        Me.LabelKitIdString.BackColor = System.Drawing.Color.White
        Me.LabelKitIdString.Location = New System.Drawing.Point(57, 176)
        Me.LabelKitIdString.Name = "LabelKitIdString"
        Me.LabelKitIdString.Size = New System.Drawing.Size(230, 18)
        Me.LabelKitIdString.TabIndex = 18
        Me.LabelKitIdString.Text = "###### YYYY/MM/DD hh:mm:ss"
        '
        'LabelKitId
        '
        Me.LabelKitId.AutoSize = True
        Me.LabelKitId.BackColor = System.Drawing.Color.White
        Me.LabelKitId.Location = New System.Drawing.Point(12, 176)
        Me.LabelKitId.Name = "LabelKitId"
        Me.LabelKitId.Size = New System.Drawing.Size(39, 18)
        Me.LabelKitId.TabIndex = 18
        Me.LabelKitId.Text = "Kit : "
        '
        'ButtonCnacel
        '
        Me.ButtonCnacel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonCnacel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCnacel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ButtonCnacel.Location = New System.Drawing.Point(639, 273)
        Me.ButtonCnacel.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.ButtonCnacel.Name = "ButtonCnacel"
        Me.ButtonCnacel.Size = New System.Drawing.Size(92, 31)
        Me.ButtonCnacel.TabIndex = 19
        Me.ButtonCnacel.Text = "Cancel"
        Me.ButtonCnacel.UseVisualStyleBackColor = True
        '
        'ButtonOk
        '
        Me.ButtonOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.ButtonOk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ButtonOk.Location = New System.Drawing.Point(543, 273)
        Me.ButtonOk.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.ButtonOk.Name = "ButtonOk"
        Me.ButtonOk.Size = New System.Drawing.Size(92, 31)
        Me.ButtonOk.TabIndex = 19
        Me.ButtonOk.Text = "OK"
        Me.ButtonOk.UseVisualStyleBackColor = True
        '
        'LabelSelect
        '
        Me.LabelSelect.AutoSize = True
        Me.LabelSelect.Location = New System.Drawing.Point(108, 148)
        Me.LabelSelect.Name = "LabelSelect"
        Me.LabelSelect.Size = New System.Drawing.Size(189, 18)
        Me.LabelSelect.TabIndex = 20
        Me.LabelSelect.Text = ": Select the kit you maked."
        '
        'LinkLabelMakeKit
        '
        Me.LinkLabelMakeKit.AutoSize = True
        Me.LinkLabelMakeKit.Location = New System.Drawing.Point(13, 75)
        Me.LinkLabelMakeKit.Name = "LinkLabelMakeKit"
        Me.LinkLabelMakeKit.Size = New System.Drawing.Size(416, 18)
        Me.LinkLabelMakeKit.TabIndex = 21
        Me.LinkLabelMakeKit.TabStop = True
        Me.LinkLabelMakeKit.Text = "OPH-5000i system menu ⇒ Install ⇒ Kit: Make ⇒ USB MSD"
        '
        'LabelMakeKit2
        '
        Me.LabelMakeKit2.AutoSize = True
        Me.LabelMakeKit2.Location = New System.Drawing.Point(12, 98)
        Me.LabelMakeKit2.Name = "LabelMakeKit2"
        Me.LabelMakeKit2.Size = New System.Drawing.Size(503, 18)
        Me.LabelMakeKit2.TabIndex = 0
        Me.LabelMakeKit2.Text = "Copy OPH-5000i 1: /SYSTEM/MASTER.KIT to your PC with USB MSD."
        '
        'CheckBoxUserfileDelete
        '
        Me.CheckBoxUserfileDelete.AutoSize = True
        Me.CheckBoxUserfileDelete.Location = New System.Drawing.Point(11, 246)
        Me.CheckBoxUserfileDelete.Name = "CheckBoxUserfileDelete"
        Me.CheckBoxUserfileDelete.Size = New System.Drawing.Size(619, 22)
        Me.CheckBoxUserfileDelete.TabIndex = 17
        Me.CheckBoxUserfileDelete.Text = "Delete all user files: When the check is enabled, the files in OPH-5000i will be " & _
    "deleted."
        Me.CheckBoxUserfileDelete.UseVisualStyleBackColor = True
        Me.CheckBoxUserfileDelete.Visible = False
        '
        'FormKitSet
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 18.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(742, 316)
        Me.Controls.Add(Me.LinkLabelMakeKit)
        Me.Controls.Add(Me.LabelSelect)
        Me.Controls.Add(Me.ButtonOk)
        Me.Controls.Add(Me.ButtonCnacel)
        Me.Controls.Add(Me.LabelKitId)
        Me.Controls.Add(Me.LabelKitIdString)
        Me.Controls.Add(Me.CheckBoxUserfileDelete)
        Me.Controls.Add(Me.CheckBoxKitSend)
        Me.Controls.Add(Me.ButtonSelectKit)
        Me.Controls.Add(Me.LabelMakeKit2)
        Me.Controls.Add(Me.LabelMakeKit1)
        Me.Controls.Add(Me.LabelDescription)
        Me.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.Color.FromArgb(CType(CType(57, Byte), Integer), CType(CType(115, Byte), Integer), CType(CType(197, Byte), Integer))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormKitSet"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Kit"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LabelDescription As Label
    Friend WithEvents LabelMakeKit1 As Label
    Friend WithEvents ButtonSelectKit As Button
    Friend WithEvents CheckBoxKitSend As CheckBox
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents LabelKitIdString As Label
    Friend WithEvents LabelKitId As Label
    Friend WithEvents ButtonCnacel As Button
    Friend WithEvents ButtonOk As Button
    Friend WithEvents LabelSelect As Label
    Friend WithEvents LinkLabelMakeKit As LinkLabel
    Friend WithEvents LabelMakeKit2 As Label
    Friend WithEvents CheckBoxUserfileDelete As CheckBox
End Class
