<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class mainForm
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.btnExecute = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkCloseDoH = New System.Windows.Forms.CheckBox()
        Me.txtDNS1 = New System.Windows.Forms.TextBox()
        Me.txtDNS2 = New System.Windows.Forms.TextBox()
        Me.txtDNS3 = New System.Windows.Forms.TextBox()
        Me.TxtExcuteResult = New System.Windows.Forms.TextBox()
        Me.chkPasswdSet = New System.Windows.Forms.CheckBox()
        Me.chkScreenProtect = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkDnsSet = New System.Windows.Forms.CheckBox()
        Me.chkWinUpd = New System.Windows.Forms.CheckBox()
        Me.chkRemoveWSUS = New System.Windows.Forms.CheckBox()
        Me.chkKMSSet = New System.Windows.Forms.CheckBox()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnExecute
        '
        Me.btnExecute.Location = New System.Drawing.Point(410, 149)
        Me.btnExecute.Name = "btnExecute"
        Me.btnExecute.Size = New System.Drawing.Size(60, 36)
        Me.btnExecute.TabIndex = 0
        Me.btnExecute.Text = "執行"
        Me.btnExecute.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 29)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(86, 19)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "第一組DNS"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(9, 63)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(86, 19)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "第二組DNS"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(9, 97)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(86, 19)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "第三組DNS"
        '
        'chkCloseDoH
        '
        Me.chkCloseDoH.AutoSize = True
        Me.chkCloseDoH.Checked = True
        Me.chkCloseDoH.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCloseDoH.Location = New System.Drawing.Point(13, 141)
        Me.chkCloseDoH.Name = "chkCloseDoH"
        Me.chkCloseDoH.Size = New System.Drawing.Size(89, 23)
        Me.chkCloseDoH.TabIndex = 7
        Me.chkCloseDoH.Text = "關閉DoH"
        Me.chkCloseDoH.UseVisualStyleBackColor = True
        '
        'txtDNS1
        '
        Me.txtDNS1.Location = New System.Drawing.Point(101, 26)
        Me.txtDNS1.Name = "txtDNS1"
        Me.txtDNS1.Size = New System.Drawing.Size(120, 27)
        Me.txtDNS1.TabIndex = 8
        Me.txtDNS1.Text = "163.28.136.23"
        '
        'txtDNS2
        '
        Me.txtDNS2.Location = New System.Drawing.Point(101, 59)
        Me.txtDNS2.Name = "txtDNS2"
        Me.txtDNS2.Size = New System.Drawing.Size(120, 27)
        Me.txtDNS2.TabIndex = 9
        Me.txtDNS2.Text = "163.28.136.24"
        '
        'txtDNS3
        '
        Me.txtDNS3.Location = New System.Drawing.Point(101, 94)
        Me.txtDNS3.Name = "txtDNS3"
        Me.txtDNS3.Size = New System.Drawing.Size(120, 27)
        Me.txtDNS3.TabIndex = 10
        Me.txtDNS3.Text = "8.8.8.8"
        '
        'TxtExcuteResult
        '
        Me.TxtExcuteResult.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TxtExcuteResult.Font = New System.Drawing.Font("Microsoft JhengHei UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.TxtExcuteResult.Location = New System.Drawing.Point(232, 10)
        Me.TxtExcuteResult.Multiline = True
        Me.TxtExcuteResult.Name = "TxtExcuteResult"
        Me.TxtExcuteResult.ReadOnly = True
        Me.TxtExcuteResult.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TxtExcuteResult.Size = New System.Drawing.Size(238, 127)
        Me.TxtExcuteResult.TabIndex = 11
        '
        'chkPasswdSet
        '
        Me.chkPasswdSet.AutoSize = True
        Me.chkPasswdSet.Checked = True
        Me.chkPasswdSet.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPasswdSet.Location = New System.Drawing.Point(102, 141)
        Me.chkPasswdSet.Name = "chkPasswdSet"
        Me.chkPasswdSet.Size = New System.Drawing.Size(133, 23)
        Me.chkPasswdSet.TabIndex = 12
        Me.chkPasswdSet.Text = "密碼複雜度設定"
        Me.chkPasswdSet.UseVisualStyleBackColor = True
        '
        'chkScreenProtect
        '
        Me.chkScreenProtect.AutoSize = True
        Me.chkScreenProtect.Checked = True
        Me.chkScreenProtect.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkScreenProtect.Location = New System.Drawing.Point(12, 168)
        Me.chkScreenProtect.Name = "chkScreenProtect"
        Me.chkScreenProtect.Size = New System.Drawing.Size(118, 23)
        Me.chkScreenProtect.TabIndex = 13
        Me.chkScreenProtect.Text = "螢幕保護設定"
        Me.chkScreenProtect.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkDnsSet)
        Me.GroupBox1.Controls.Add(Me.txtDNS3)
        Me.GroupBox1.Controls.Add(Me.txtDNS2)
        Me.GroupBox1.Controls.Add(Me.txtDNS1)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(5, 3)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(230, 129)
        Me.GroupBox1.TabIndex = 14
        Me.GroupBox1.TabStop = False
        '
        'chkDnsSet
        '
        Me.chkDnsSet.AutoSize = True
        Me.chkDnsSet.Checked = True
        Me.chkDnsSet.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDnsSet.Location = New System.Drawing.Point(9, 0)
        Me.chkDnsSet.Name = "chkDnsSet"
        Me.chkDnsSet.Size = New System.Drawing.Size(90, 23)
        Me.chkDnsSet.TabIndex = 11
        Me.chkDnsSet.Text = "DNS設定"
        Me.chkDnsSet.UseVisualStyleBackColor = True
        '
        'chkWinUpd
        '
        Me.chkWinUpd.AutoSize = True
        Me.chkWinUpd.Checked = True
        Me.chkWinUpd.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkWinUpd.Location = New System.Drawing.Point(136, 168)
        Me.chkWinUpd.Name = "chkWinUpd"
        Me.chkWinUpd.Size = New System.Drawing.Size(149, 23)
        Me.chkWinUpd.TabIndex = 15
        Me.chkWinUpd.Text = "Windows Update"
        Me.chkWinUpd.UseVisualStyleBackColor = True
        '
        'chkRemoveWSUS
        '
        Me.chkRemoveWSUS.AutoSize = True
        Me.chkRemoveWSUS.Checked = True
        Me.chkRemoveWSUS.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkRemoveWSUS.Location = New System.Drawing.Point(235, 141)
        Me.chkRemoveWSUS.Name = "chkRemoveWSUS"
        Me.chkRemoveWSUS.Size = New System.Drawing.Size(102, 23)
        Me.chkRemoveWSUS.TabIndex = 16
        Me.chkRemoveWSUS.Text = "移除WSUS"
        Me.chkRemoveWSUS.UseVisualStyleBackColor = True
        '
        'chkKMSSet
        '
        Me.chkKMSSet.AutoSize = True
        Me.chkKMSSet.Checked = True
        Me.chkKMSSet.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkKMSSet.Location = New System.Drawing.Point(291, 168)
        Me.chkKMSSet.Name = "chkKMSSet"
        Me.chkKMSSet.Size = New System.Drawing.Size(90, 23)
        Me.chkKMSSet.TabIndex = 17
        Me.chkKMSSet.Text = "設定KMS"
        Me.chkKMSSet.UseVisualStyleBackColor = True
        '
        'mainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 19.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(482, 197)
        Me.Controls.Add(Me.chkKMSSet)
        Me.Controls.Add(Me.chkRemoveWSUS)
        Me.Controls.Add(Me.chkWinUpd)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.chkScreenProtect)
        Me.Controls.Add(Me.chkPasswdSet)
        Me.Controls.Add(Me.TxtExcuteResult)
        Me.Controls.Add(Me.chkCloseDoH)
        Me.Controls.Add(Me.btnExecute)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "mainForm"
        Me.Text = "資安設定"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnExecute As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents MskDNS1 As MaskedTextBox
    Friend WithEvents MaskedTextBox1 As MaskedTextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents MaskedTextBox2 As MaskedTextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents chkCloseDoH As CheckBox
    Friend WithEvents txtDNS1 As TextBox
    Friend WithEvents txtDNS2 As TextBox
    Friend WithEvents txtDNS3 As TextBox
    Friend WithEvents TxtExcuteResult As TextBox
    Friend WithEvents chkPasswdSet As CheckBox
    Friend WithEvents chkScreenProtect As CheckBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents chkDnsSet As CheckBox
    Friend WithEvents chkWinUpd As CheckBox
    Friend WithEvents chkRemoveWSUS As CheckBox
    Friend WithEvents chkKMSSet As CheckBox
End Class
