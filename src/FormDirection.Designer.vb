<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormDirection
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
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

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtSceneText = New System.Windows.Forms.TextBox()
        Me.txtEmail = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.btnApply = New System.Windows.Forms.Button()
        Me.chkCNEN = New System.Windows.Forms.CheckBox()
        Me.chkWritor = New System.Windows.Forms.CheckBox()
        Me.chkBookEditor = New System.Windows.Forms.CheckBox()
        Me.chkJournalEditor = New System.Windows.Forms.CheckBox()
        Me.chkEngneer = New System.Windows.Forms.CheckBox()
        Me.chkMedi = New System.Windows.Forms.CheckBox()
        Me.chkMix = New System.Windows.Forms.CheckBox()
        Me.chkAgriculture = New System.Windows.Forms.CheckBox()
        Me.chkSSCI = New System.Windows.Forms.CheckBox()
        Me.chkSCI = New System.Windows.Forms.CheckBox()
        Me.chkEN = New System.Windows.Forms.CheckBox()
        Me.chkCN = New System.Windows.Forms.CheckBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtAffiliation = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.lblAuthored = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtSceneText)
        Me.GroupBox1.Controls.Add(Me.txtEmail)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.btnApply)
        Me.GroupBox1.Controls.Add(Me.chkCNEN)
        Me.GroupBox1.Controls.Add(Me.chkWritor)
        Me.GroupBox1.Controls.Add(Me.chkBookEditor)
        Me.GroupBox1.Controls.Add(Me.chkJournalEditor)
        Me.GroupBox1.Controls.Add(Me.chkEngneer)
        Me.GroupBox1.Controls.Add(Me.chkMedi)
        Me.GroupBox1.Controls.Add(Me.chkMix)
        Me.GroupBox1.Controls.Add(Me.chkAgriculture)
        Me.GroupBox1.Controls.Add(Me.chkSSCI)
        Me.GroupBox1.Controls.Add(Me.chkSCI)
        Me.GroupBox1.Controls.Add(Me.chkEN)
        Me.GroupBox1.Controls.Add(Me.chkCN)
        Me.GroupBox1.Controls.Add(Me.Label16)
        Me.GroupBox1.Controls.Add(Me.Label15)
        Me.GroupBox1.Controls.Add(Me.Label13)
        Me.GroupBox1.Controls.Add(Me.txtAffiliation)
        Me.GroupBox1.Controls.Add(Me.Label14)
        Me.GroupBox1.Controls.Add(Me.lblAuthored)
        Me.GroupBox1.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(349, 241)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "应用场景·提示词优化"
        '
        'txtSceneText
        '
        Me.txtSceneText.Location = New System.Drawing.Point(72, 208)
        Me.txtSceneText.Name = "txtSceneText"
        Me.txtSceneText.Size = New System.Drawing.Size(193, 21)
        Me.txtSceneText.TabIndex = 55
        '
        'txtEmail
        '
        Me.txtEmail.Location = New System.Drawing.Point(72, 55)
        Me.txtEmail.Name = "txtEmail"
        Me.txtEmail.Size = New System.Drawing.Size(270, 21)
        Me.txtEmail.TabIndex = 54
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(9, 59)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(65, 12)
        Me.Label6.TabIndex = 53
        Me.Label6.Text = "您的邮箱："
        '
        'btnApply
        '
        Me.btnApply.Location = New System.Drawing.Point(271, 207)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New System.Drawing.Size(72, 23)
        Me.btnApply.TabIndex = 52
        Me.btnApply.Text = "申请试用"
        Me.btnApply.UseVisualStyleBackColor = True
        '
        'chkCNEN
        '
        Me.chkCNEN.AutoSize = True
        Me.chkCNEN.Location = New System.Drawing.Point(266, 113)
        Me.chkCNEN.Name = "chkCNEN"
        Me.chkCNEN.Size = New System.Drawing.Size(60, 16)
        Me.chkCNEN.TabIndex = 51
        Me.chkCNEN.Text = "中英文"
        Me.chkCNEN.UseVisualStyleBackColor = True
        '
        'chkWritor
        '
        Me.chkWritor.AutoSize = True
        Me.chkWritor.Location = New System.Drawing.Point(266, 185)
        Me.chkWritor.Name = "chkWritor"
        Me.chkWritor.Size = New System.Drawing.Size(72, 16)
        Me.chkWritor.TabIndex = 50
        Me.chkWritor.Text = "科研写作"
        Me.chkWritor.UseVisualStyleBackColor = True
        '
        'chkBookEditor
        '
        Me.chkBookEditor.AutoSize = True
        Me.chkBookEditor.Location = New System.Drawing.Point(169, 186)
        Me.chkBookEditor.Name = "chkBookEditor"
        Me.chkBookEditor.Size = New System.Drawing.Size(72, 16)
        Me.chkBookEditor.TabIndex = 49
        Me.chkBookEditor.Text = "图书编校"
        Me.chkBookEditor.UseVisualStyleBackColor = True
        '
        'chkJournalEditor
        '
        Me.chkJournalEditor.AutoSize = True
        Me.chkJournalEditor.Location = New System.Drawing.Point(72, 186)
        Me.chkJournalEditor.Name = "chkJournalEditor"
        Me.chkJournalEditor.Size = New System.Drawing.Size(72, 16)
        Me.chkJournalEditor.TabIndex = 48
        Me.chkJournalEditor.Text = "期刊编校"
        Me.chkJournalEditor.UseVisualStyleBackColor = True
        '
        'chkEngneer
        '
        Me.chkEngneer.AutoSize = True
        Me.chkEngneer.Location = New System.Drawing.Point(72, 160)
        Me.chkEngneer.Name = "chkEngneer"
        Me.chkEngneer.Size = New System.Drawing.Size(48, 16)
        Me.chkEngneer.TabIndex = 47
        Me.chkEngneer.Text = "工程"
        Me.chkEngneer.UseVisualStyleBackColor = True
        '
        'chkMedi
        '
        Me.chkMedi.AutoSize = True
        Me.chkMedi.Location = New System.Drawing.Point(266, 160)
        Me.chkMedi.Name = "chkMedi"
        Me.chkMedi.Size = New System.Drawing.Size(48, 16)
        Me.chkMedi.TabIndex = 46
        Me.chkMedi.Text = "医药"
        Me.chkMedi.UseVisualStyleBackColor = True
        '
        'chkMix
        '
        Me.chkMix.AutoSize = True
        Me.chkMix.Location = New System.Drawing.Point(266, 140)
        Me.chkMix.Name = "chkMix"
        Me.chkMix.Size = New System.Drawing.Size(48, 16)
        Me.chkMix.TabIndex = 45
        Me.chkMix.Text = "文理"
        Me.chkMix.UseVisualStyleBackColor = True
        '
        'chkAgriculture
        '
        Me.chkAgriculture.AutoSize = True
        Me.chkAgriculture.Location = New System.Drawing.Point(169, 160)
        Me.chkAgriculture.Name = "chkAgriculture"
        Me.chkAgriculture.Size = New System.Drawing.Size(48, 16)
        Me.chkAgriculture.TabIndex = 44
        Me.chkAgriculture.Text = "农业"
        Me.chkAgriculture.UseVisualStyleBackColor = True
        '
        'chkSSCI
        '
        Me.chkSSCI.AutoSize = True
        Me.chkSSCI.Location = New System.Drawing.Point(169, 138)
        Me.chkSSCI.Name = "chkSSCI"
        Me.chkSSCI.Size = New System.Drawing.Size(48, 16)
        Me.chkSSCI.TabIndex = 43
        Me.chkSSCI.Text = "社科"
        Me.chkSSCI.UseVisualStyleBackColor = True
        '
        'chkSCI
        '
        Me.chkSCI.AutoSize = True
        Me.chkSCI.Location = New System.Drawing.Point(72, 138)
        Me.chkSCI.Name = "chkSCI"
        Me.chkSCI.Size = New System.Drawing.Size(48, 16)
        Me.chkSCI.TabIndex = 42
        Me.chkSCI.Text = "自科"
        Me.chkSCI.UseVisualStyleBackColor = True
        '
        'chkEN
        '
        Me.chkEN.AutoSize = True
        Me.chkEN.Location = New System.Drawing.Point(169, 113)
        Me.chkEN.Name = "chkEN"
        Me.chkEN.Size = New System.Drawing.Size(48, 16)
        Me.chkEN.TabIndex = 41
        Me.chkEN.Text = "英文"
        Me.chkEN.UseVisualStyleBackColor = True
        '
        'chkCN
        '
        Me.chkCN.AutoSize = True
        Me.chkCN.Location = New System.Drawing.Point(72, 113)
        Me.chkCN.Name = "chkCN"
        Me.chkCN.Size = New System.Drawing.Size(48, 16)
        Me.chkCN.TabIndex = 40
        Me.chkCN.Text = "中文"
        Me.chkCN.UseVisualStyleBackColor = True
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(11, 117)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(65, 12)
        Me.Label16.TabIndex = 37
        Me.Label16.Text = "语言文种："
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(11, 189)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(65, 12)
        Me.Label15.TabIndex = 27
        Me.Label15.Text = "应用场景："
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(10, 140)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(65, 12)
        Me.Label13.TabIndex = 21
        Me.Label13.Text = "学科分类："
        '
        'txtAffiliation
        '
        Me.txtAffiliation.Location = New System.Drawing.Point(72, 82)
        Me.txtAffiliation.Name = "txtAffiliation"
        Me.txtAffiliation.Size = New System.Drawing.Size(270, 21)
        Me.txtAffiliation.TabIndex = 20
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(10, 86)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(65, 12)
        Me.Label14.TabIndex = 19
        Me.Label14.Text = "单位名称："
        '
        'lblAuthored
        '
        Me.lblAuthored.Location = New System.Drawing.Point(22, 19)
        Me.lblAuthored.Name = "lblAuthored"
        Me.lblAuthored.Size = New System.Drawing.Size(320, 30)
        Me.lblAuthored.TabIndex = 1
        Me.lblAuthored.Text = "请根据您的应用场景，选择合适的参数。该窗口仅程序升级且必要时出现，设置成功，后续一般不会出现。"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(41, 12)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Label1"
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(1, 247)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(41, 12)
        Me.lblStatus.TabIndex = 5
        Me.lblStatus.Text = "状态："
        '
        'FormDirection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(354, 264)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "FormDirection"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "角色定位"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents chkCNEN As CheckBox
    Friend WithEvents chkWritor As CheckBox
    Friend WithEvents chkBookEditor As CheckBox
    Friend WithEvents chkJournalEditor As CheckBox
    Friend WithEvents chkEngneer As CheckBox
    Friend WithEvents chkMedi As CheckBox
    Friend WithEvents chkMix As CheckBox
    Friend WithEvents chkAgriculture As CheckBox
    Friend WithEvents chkSSCI As CheckBox
    Friend WithEvents chkSCI As CheckBox
    Friend WithEvents chkEN As CheckBox
    Friend WithEvents chkCN As CheckBox
    Friend WithEvents Label16 As Label
    Friend WithEvents Label15 As Label
    Friend WithEvents Label13 As Label
    Friend WithEvents txtAffiliation As TextBox
    Friend WithEvents Label14 As Label
    Friend WithEvents lblAuthored As Label
    Friend WithEvents btnApply As Button
    Friend WithEvents txtEmail As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents lblStatus As Label
    Friend WithEvents txtSceneText As TextBox
End Class
