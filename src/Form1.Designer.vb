<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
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

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意:  以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cbSourceRoot = New System.Windows.Forms.ComboBox()
        Me.rbUpdataByFTP = New System.Windows.Forms.RadioButton()
        Me.rbUpdateByDisk = New System.Windows.Forms.RadioButton()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.chkCreateDir = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cbAllRoot = New System.Windows.Forms.ComboBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.chkAirPhoto = New System.Windows.Forms.CheckBox()
        Me.chkOtherMap = New System.Windows.Forms.CheckBox()
        Me.chkLandMap = New System.Windows.Forms.CheckBox()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.cbTown = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cbCity = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.chkRememberAccount = New System.Windows.Forms.CheckBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cbSourceRoot)
        Me.GroupBox1.Controls.Add(Me.rbUpdataByFTP)
        Me.GroupBox1.Controls.Add(Me.rbUpdateByDisk)
        Me.GroupBox1.Location = New System.Drawing.Point(20, 20)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox1.Size = New System.Drawing.Size(721, 93)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "1.請指定更新來源位置"
        '
        'cbSourceRoot
        '
        Me.cbSourceRoot.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbSourceRoot.Enabled = False
        Me.cbSourceRoot.FormattingEnabled = True
        Me.cbSourceRoot.Location = New System.Drawing.Point(192, 39)
        Me.cbSourceRoot.Margin = New System.Windows.Forms.Padding(4)
        Me.cbSourceRoot.Name = "cbSourceRoot"
        Me.cbSourceRoot.Size = New System.Drawing.Size(106, 37)
        Me.cbSourceRoot.TabIndex = 2
        '
        'rbUpdataByFTP
        '
        Me.rbUpdataByFTP.AutoSize = True
        Me.rbUpdataByFTP.Checked = True
        Me.rbUpdataByFTP.Location = New System.Drawing.Point(479, 39)
        Me.rbUpdataByFTP.Margin = New System.Windows.Forms.Padding(4)
        Me.rbUpdataByFTP.Name = "rbUpdataByFTP"
        Me.rbUpdataByFTP.Size = New System.Drawing.Size(176, 33)
        Me.rbUpdataByFTP.TabIndex = 1
        Me.rbUpdataByFTP.TabStop = True
        Me.rbUpdataByFTP.Text = "網路雲端磁碟"
        Me.rbUpdataByFTP.UseVisualStyleBackColor = True
        '
        'rbUpdateByDisk
        '
        Me.rbUpdateByDisk.AutoSize = True
        Me.rbUpdateByDisk.Enabled = False
        Me.rbUpdateByDisk.Location = New System.Drawing.Point(34, 40)
        Me.rbUpdateByDisk.Margin = New System.Windows.Forms.Padding(4)
        Me.rbUpdateByDisk.Name = "rbUpdateByDisk"
        Me.rbUpdateByDisk.Size = New System.Drawing.Size(153, 33)
        Me.rbUpdateByDisk.TabIndex = 0
        Me.rbUpdateByDisk.Text = "移動式磁碟"
        Me.rbUpdateByDisk.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.chkCreateDir)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.cbAllRoot)
        Me.GroupBox2.Location = New System.Drawing.Point(20, 129)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox2.Size = New System.Drawing.Size(555, 124)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "2.請指定更新目標磁碟"
        '
        'chkCreateDir
        '
        Me.chkCreateDir.AutoSize = True
        Me.chkCreateDir.ForeColor = System.Drawing.Color.Red
        Me.chkCreateDir.Location = New System.Drawing.Point(290, 60)
        Me.chkCreateDir.Margin = New System.Windows.Forms.Padding(4)
        Me.chkCreateDir.Name = "chkCreateDir"
        Me.chkCreateDir.Size = New System.Drawing.Size(246, 33)
        Me.chkCreateDir.TabIndex = 2
        Me.chkCreateDir.Text = "自動建立目標資料夾"
        Me.chkCreateDir.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(28, 62)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(128, 29)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "目標磁碟機"
        '
        'cbAllRoot
        '
        Me.cbAllRoot.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbAllRoot.FormattingEnabled = True
        Me.cbAllRoot.Location = New System.Drawing.Point(164, 57)
        Me.cbAllRoot.Margin = New System.Windows.Forms.Padding(4)
        Me.cbAllRoot.Name = "cbAllRoot"
        Me.cbAllRoot.Size = New System.Drawing.Size(104, 37)
        Me.cbAllRoot.TabIndex = 0
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.chkAirPhoto)
        Me.GroupBox3.Controls.Add(Me.chkOtherMap)
        Me.GroupBox3.Controls.Add(Me.chkLandMap)
        Me.GroupBox3.Location = New System.Drawing.Point(20, 442)
        Me.GroupBox3.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox3.Size = New System.Drawing.Size(555, 106)
        Me.GroupBox3.TabIndex = 2
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "3.請選擇欲更新的地圖項目"
        '
        'chkAirPhoto
        '
        Me.chkAirPhoto.AutoSize = True
        Me.chkAirPhoto.Location = New System.Drawing.Point(406, 48)
        Me.chkAirPhoto.Margin = New System.Windows.Forms.Padding(4)
        Me.chkAirPhoto.Name = "chkAirPhoto"
        Me.chkAirPhoto.Size = New System.Drawing.Size(131, 33)
        Me.chkAirPhoto.TabIndex = 2
        Me.chkAirPhoto.Text = "正射影像"
        Me.chkAirPhoto.UseVisualStyleBackColor = True
        '
        'chkOtherMap
        '
        Me.chkOtherMap.AutoSize = True
        Me.chkOtherMap.Location = New System.Drawing.Point(153, 48)
        Me.chkOtherMap.Margin = New System.Windows.Forms.Padding(4)
        Me.chkOtherMap.Name = "chkOtherMap"
        Me.chkOtherMap.Size = New System.Drawing.Size(246, 33)
        Me.chkOtherMap.TabIndex = 1
        Me.chkOtherMap.Text = "道路、地標、村里界"
        Me.chkOtherMap.UseVisualStyleBackColor = True
        '
        'chkLandMap
        '
        Me.chkLandMap.AutoSize = True
        Me.chkLandMap.Checked = True
        Me.chkLandMap.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkLandMap.Location = New System.Drawing.Point(34, 48)
        Me.chkLandMap.Margin = New System.Windows.Forms.Padding(4)
        Me.chkLandMap.Name = "chkLandMap"
        Me.chkLandMap.Size = New System.Drawing.Size(108, 33)
        Me.chkLandMap.TabIndex = 0
        Me.chkLandMap.Text = "地籍圖"
        Me.chkLandMap.UseVisualStyleBackColor = True
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(20, 626)
        Me.ProgressBar1.Margin = New System.Windows.Forms.Padding(4)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(555, 56)
        Me.ProgressBar1.TabIndex = 3
        '
        'btnOK
        '
        Me.btnOK.ForeColor = System.Drawing.Color.Blue
        Me.btnOK.Location = New System.Drawing.Point(358, 699)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(4)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(216, 75)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "開始"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.ForeColor = System.Drawing.Color.Red
        Me.Button2.Location = New System.Drawing.Point(18, 699)
        Me.Button2.Margin = New System.Windows.Forms.Padding(4)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(216, 75)
        Me.Button2.TabIndex = 5
        Me.Button2.Text = "取消/離開"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.cbTown)
        Me.GroupBox4.Controls.Add(Me.Label3)
        Me.GroupBox4.Controls.Add(Me.cbCity)
        Me.GroupBox4.Controls.Add(Me.Label2)
        Me.GroupBox4.Location = New System.Drawing.Point(20, 264)
        Me.GroupBox4.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox4.Size = New System.Drawing.Size(417, 170)
        Me.GroupBox4.TabIndex = 6
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "3.請指定要更新的區域"
        '
        'cbTown
        '
        Me.cbTown.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbTown.FormattingEnabled = True
        Me.cbTown.Location = New System.Drawing.Point(106, 110)
        Me.cbTown.Margin = New System.Windows.Forms.Padding(4)
        Me.cbTown.Name = "cbTown"
        Me.cbTown.Size = New System.Drawing.Size(289, 37)
        Me.cbTown.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(28, 114)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(70, 29)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "鄉鎮 :"
        '
        'cbCity
        '
        Me.cbCity.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbCity.FormattingEnabled = True
        Me.cbCity.Location = New System.Drawing.Point(106, 45)
        Me.cbCity.Margin = New System.Windows.Forms.Padding(4)
        Me.cbCity.Name = "cbCity"
        Me.cbCity.Size = New System.Drawing.Size(289, 37)
        Me.cbCity.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(28, 50)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(70, 29)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "縣市 :"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.ForeColor = System.Drawing.Color.Blue
        Me.Label4.Location = New System.Drawing.Point(32, 572)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(105, 29)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "更新進度"
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.chkRememberAccount)
        Me.GroupBox5.Controls.Add(Me.Label7)
        Me.GroupBox5.Controls.Add(Me.ListView1)
        Me.GroupBox5.Controls.Add(Me.Button1)
        Me.GroupBox5.Controls.Add(Me.Label6)
        Me.GroupBox5.Controls.Add(Me.Label5)
        Me.GroupBox5.Controls.Add(Me.TextBox2)
        Me.GroupBox5.Controls.Add(Me.TextBox1)
        Me.GroupBox5.Location = New System.Drawing.Point(20, 129)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(721, 670)
        Me.GroupBox5.TabIndex = 7
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "雲端圖資更新"
        '
        'chkRememberAccount
        '
        Me.chkRememberAccount.AutoSize = True
        Me.chkRememberAccount.Location = New System.Drawing.Point(262, 41)
        Me.chkRememberAccount.Name = "chkRememberAccount"
        Me.chkRememberAccount.Size = New System.Drawing.Size(200, 33)
        Me.chkRememberAccount.TabIndex = 7
        Me.chkRememberAccount.Text = "記憶帳號及密碼"
        Me.chkRememberAccount.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(21, 42)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(70, 29)
        Me.Label7.TabIndex = 6
        Me.Label7.Text = "目標 :"
        '
        'ListView1
        '
        Me.ListView1.Font = New System.Drawing.Font("微軟正黑體", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.ListView1.HideSelection = False
        Me.ListView1.Location = New System.Drawing.Point(15, 208)
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(684, 443)
        Me.ListView1.TabIndex = 5
        Me.ListView1.UseCompatibleStateImageBehavior = False
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(503, 92)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(196, 98)
        Me.Button1.TabIndex = 4
        Me.Button1.Text = "登入"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(21, 157)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(70, 29)
        Me.Label6.TabIndex = 3
        Me.Label6.Text = "密碼 :"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(21, 95)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(70, 29)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "帳號 :"
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(106, 153)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(373, 37)
        Me.TextBox2.TabIndex = 1
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(106, 92)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(373, 37)
        Me.TextBox1.TabIndex = 0
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(144.0!, 144.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(756, 810)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Font = New System.Drawing.Font("微軟正黑體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.Name = "Form1"
        Me.Text = "PadGIS地圖更新程式"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents rbUpdataByFTP As System.Windows.Forms.RadioButton
    Friend WithEvents rbUpdateByDisk As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents chkAirPhoto As System.Windows.Forms.CheckBox
    Friend WithEvents chkOtherMap As System.Windows.Forms.CheckBox
    Friend WithEvents chkLandMap As System.Windows.Forms.CheckBox
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cbAllRoot As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents cbTown As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cbCity As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents chkCreateDir As System.Windows.Forms.CheckBox
    Friend WithEvents cbSourceRoot As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents chkRememberAccount As System.Windows.Forms.CheckBox
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label

End Class
