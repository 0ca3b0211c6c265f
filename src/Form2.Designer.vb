<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form2
    Inherits System.Windows.Forms.Form

    'Form は Dispose をオーバーライドしてコンポーネントの一覧をクリーンアップします。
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form2))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.BT_Close = New System.Windows.Forms.Button()
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.RB_Disagree = New System.Windows.Forms.RadioButton()
        Me.RB_Agree = New System.Windows.Forms.RadioButton()
        Me.BT_Continue = New System.Windows.Forms.Button()
        Me.BT_Cancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoEllipsis = True
        Me.Label1.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(630, 39)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Please take a moment to read the license agreement now. If you accept the terms " &
    "below, click ""I Agree"", then ""Next"". Otherwise click ""Cancel""."
        '
        'BT_Close
        '
        Me.BT_Close.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BT_Close.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.BT_Close.ForeColor = System.Drawing.Color.FromArgb(CType(CType(57, Byte), Integer), CType(CType(115, Byte), Integer), CType(CType(197, Byte), Integer))
        Me.BT_Close.Location = New System.Drawing.Point(573, 12)
        Me.BT_Close.Name = "BT_Close"
        Me.BT_Close.Size = New System.Drawing.Size(81, 26)
        Me.BT_Close.TabIndex = 1
        Me.BT_Close.Text = "Close"
        Me.BT_Close.UseVisualStyleBackColor = True
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Location = New System.Drawing.Point(12, 51)
        Me.WebBrowser1.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.Size = New System.Drawing.Size(652, 434)
        Me.WebBrowser1.TabIndex = 0
        '
        'RB_Disagree
        '
        Me.RB_Disagree.AutoSize = True
        Me.RB_Disagree.Font = New System.Drawing.Font("MS UI Gothic", 11.25!)
        Me.RB_Disagree.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.RB_Disagree.Location = New System.Drawing.Point(89, 498)
        Me.RB_Disagree.Name = "RB_Disagree"
        Me.RB_Disagree.Size = New System.Drawing.Size(122, 19)
        Me.RB_Disagree.TabIndex = 5
        Me.RB_Disagree.TabStop = True
        Me.RB_Disagree.Text = "I Do Not Agree"
        Me.RB_Disagree.UseVisualStyleBackColor = True
        '
        'RB_Agree
        '
        Me.RB_Agree.AutoSize = True
        Me.RB_Agree.Font = New System.Drawing.Font("MS UI Gothic", 11.25!)
        Me.RB_Agree.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.RB_Agree.Location = New System.Drawing.Point(260, 498)
        Me.RB_Agree.Name = "RB_Agree"
        Me.RB_Agree.Size = New System.Drawing.Size(71, 19)
        Me.RB_Agree.TabIndex = 4
        Me.RB_Agree.TabStop = True
        Me.RB_Agree.Text = "I Agree"
        Me.RB_Agree.UseVisualStyleBackColor = True
        '
        'BT_Continue
        '
        Me.BT_Continue.Font = New System.Drawing.Font("MS UI Gothic", 11.25!)
        Me.BT_Continue.ForeColor = System.Drawing.Color.FromArgb(CType(CType(57, Byte), Integer), CType(CType(115, Byte), Integer), CType(CType(197, Byte), Integer))
        Me.BT_Continue.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.BT_Continue.Location = New System.Drawing.Point(467, 494)
        Me.BT_Continue.Name = "BT_Continue"
        Me.BT_Continue.Size = New System.Drawing.Size(81, 26)
        Me.BT_Continue.TabIndex = 2
        Me.BT_Continue.Text = "Next"
        Me.BT_Continue.UseVisualStyleBackColor = True
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Font = New System.Drawing.Font("MS UI Gothic", 11.25!)
        Me.BT_Cancel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(57, Byte), Integer), CType(CType(115, Byte), Integer), CType(CType(197, Byte), Integer))
        Me.BT_Cancel.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.BT_Cancel.Location = New System.Drawing.Point(561, 494)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(81, 26)
        Me.BT_Cancel.TabIndex = 6
        Me.BT_Cancel.Text = "Cancel"
        Me.BT_Cancel.UseVisualStyleBackColor = True
        '
        'Form2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(666, 529)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_Continue)
        Me.Controls.Add(Me.RB_Agree)
        Me.Controls.Add(Me.RB_Disagree)
        Me.Controls.Add(Me.WebBrowser1)
        Me.Controls.Add(Me.BT_Close)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(682, 568)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(682, 568)
        Me.Name = "Form2"
        Me.Text = "License Agreement"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents BT_Close As Button
    Friend WithEvents WebBrowser1 As WebBrowser
    Friend WithEvents RB_Disagree As RadioButton
    Friend WithEvents RB_Agree As RadioButton
    Friend WithEvents BT_Continue As Button
    Friend WithEvents BT_Cancel As Button
End Class
