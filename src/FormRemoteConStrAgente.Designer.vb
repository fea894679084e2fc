<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormRemoteConStrAgente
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
        Me.components = New System.ComponentModel.Container()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu(Me.components)
        Me.TextBoxDB = New System.Windows.Forms.TextBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ToolStripStatusLabel_AutoBakInfo = New System.Windows.Forms.StatusBar()
        Me.ButtonBAK = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.CheckBoxSQLDDNS1 = New System.Windows.Forms.CheckBox()
        Me.TextBoxDDNSPW = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.ComboBoxPort = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.ComboBoxSQLexpress = New System.Windows.Forms.ComboBox()
        Me.CheckBoxV14 = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TextBoxServername = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'TextBoxDB
        '
        Me.TextBoxDB.Location = New System.Drawing.Point(77, 61)
        Me.TextBoxDB.Name = "TextBoxDB"
        Me.TextBoxDB.Size = New System.Drawing.Size(127, 21)
        Me.TextBoxDB.TabIndex = 295
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'ToolStripStatusLabel_AutoBakInfo
        '
        Me.ToolStripStatusLabel_AutoBakInfo.Location = New System.Drawing.Point(0, 276)
        Me.ToolStripStatusLabel_AutoBakInfo.Name = "ToolStripStatusLabel_AutoBakInfo"
        Me.ToolStripStatusLabel_AutoBakInfo.Size = New System.Drawing.Size(239, 22)
        Me.ToolStripStatusLabel_AutoBakInfo.TabIndex = 296
        Me.ToolStripStatusLabel_AutoBakInfo.Text = "连接未设置"
        '
        'ButtonBAK
        '
        Me.ButtonBAK.Location = New System.Drawing.Point(128, 194)
        Me.ButtonBAK.Name = "ButtonBAK"
        Me.ButtonBAK.Size = New System.Drawing.Size(98, 23)
        Me.ButtonBAK.TabIndex = 294
        Me.ButtonBAK.Text = "下载数据"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(19, 194)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(98, 23)
        Me.Button1.TabIndex = 292
        Me.Button1.Text = "测试"
        '
        'CheckBoxSQLDDNS1
        '
        Me.CheckBoxSQLDDNS1.Location = New System.Drawing.Point(76, 169)
        Me.CheckBoxSQLDDNS1.Name = "CheckBoxSQLDDNS1"
        Me.CheckBoxSQLDDNS1.Size = New System.Drawing.Size(127, 16)
        Me.CheckBoxSQLDDNS1.TabIndex = 293
        Me.CheckBoxSQLDDNS1.Text = "DDNS"
        '
        'TextBoxDDNSPW
        '
        Me.TextBoxDDNSPW.Location = New System.Drawing.Point(77, 33)
        Me.TextBoxDDNSPW.Name = "TextBoxDDNSPW"
        Me.TextBoxDDNSPW.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TextBoxDDNSPW.Size = New System.Drawing.Size(127, 21)
        Me.TextBoxDDNSPW.TabIndex = 288
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(24, 33)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(56, 14)
        Me.Label7.TabIndex = 297
        Me.Label7.Text = "密码"
        '
        'ComboBoxPort
        '
        Me.ComboBoxPort.Items.AddRange(New Object() {"1433", "1200", "12000", "1100", "888", "999"})
        Me.ComboBoxPort.Location = New System.Drawing.Point(77, 88)
        Me.ComboBoxPort.Name = "ComboBoxPort"
        Me.ComboBoxPort.Size = New System.Drawing.Size(127, 20)
        Me.ComboBoxPort.TabIndex = 289
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(24, 88)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(56, 14)
        Me.Label6.TabIndex = 298
        Me.Label6.Text = "端口"
        '
        'ComboBoxSQLexpress
        '
        Me.ComboBoxSQLexpress.Items.AddRange(New Object() {"sqlexpress", "mssqlserver"})
        Me.ComboBoxSQLexpress.Location = New System.Drawing.Point(77, 140)
        Me.ComboBoxSQLexpress.Name = "ComboBoxSQLexpress"
        Me.ComboBoxSQLexpress.Size = New System.Drawing.Size(127, 20)
        Me.ComboBoxSQLexpress.TabIndex = 291
        '
        'CheckBoxV14
        '
        Me.CheckBoxV14.Location = New System.Drawing.Point(77, 116)
        Me.CheckBoxV14.Name = "CheckBoxV14"
        Me.CheckBoxV14.Size = New System.Drawing.Size(127, 16)
        Me.CheckBoxV14.TabIndex = 290
        Me.CheckBoxV14.Text = "2014版加密"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(24, 140)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(56, 14)
        Me.Label5.TabIndex = 299
        Me.Label5.Text = "Sql实例"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(24, 114)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(56, 14)
        Me.Label4.TabIndex = 300
        Me.Label4.Text = "V14"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(24, 60)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(56, 14)
        Me.Label3.TabIndex = 301
        Me.Label3.Text = "数据库"
        '
        'TextBoxServername
        '
        Me.TextBoxServername.Location = New System.Drawing.Point(77, 6)
        Me.TextBoxServername.Name = "TextBoxServername"
        Me.TextBoxServername.Size = New System.Drawing.Size(127, 21)
        Me.TextBoxServername.TabIndex = 285
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(24, 6)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 14)
        Me.Label2.TabIndex = 302
        Me.Label2.Text = "主机"
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(19, 223)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(98, 23)
        Me.OK_Button.TabIndex = 286
        Me.OK_Button.Text = "确定"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(128, 223)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(98, 23)
        Me.Cancel_Button.TabIndex = 287
        Me.Cancel_Button.Text = "取消"
        '
        'FormRemoteConStrAgente
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(239, 298)
        Me.Controls.Add(Me.TextBoxDB)
        Me.Controls.Add(Me.ToolStripStatusLabel_AutoBakInfo)
        Me.Controls.Add(Me.ButtonBAK)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.CheckBoxSQLDDNS1)
        Me.Controls.Add(Me.TextBoxDDNSPW)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.ComboBoxPort)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.ComboBoxSQLexpress)
        Me.Controls.Add(Me.CheckBoxV14)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TextBoxServername)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.Cancel_Button)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Menu = Me.mainMenu1
        Me.Name = "FormRemoteConStrAgente"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "链接助手"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents mainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents TextBoxDB As System.Windows.Forms.TextBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ToolStripStatusLabel_AutoBakInfo As System.Windows.Forms.StatusBar
    Friend WithEvents ButtonBAK As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents CheckBoxSQLDDNS1 As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxDDNSPW As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents ComboBoxPort As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents ComboBoxSQLexpress As System.Windows.Forms.ComboBox
    Friend WithEvents CheckBoxV14 As System.Windows.Forms.CheckBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TextBoxServername As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
