Partial Class MainForm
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

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SendToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SendSimplexToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SendToWAVFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SendWithRetryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReceiveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReceiveSimplexToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReceiveFromWAVFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReceiveWithRetryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InputDeviceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OutputDeviceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.にゃんToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SendSimplexButton = New System.Windows.Forms.Button()
        Me.SendGroupBox = New System.Windows.Forms.GroupBox()
        Me.SendToWAVFileButton = New System.Windows.Forms.Button()
        Me.SendWithRetryButton = New System.Windows.Forms.Button()
        Me.ReceiveGroupBox = New System.Windows.Forms.GroupBox()
        Me.ReceiveFromWAVFileButton = New System.Windows.Forms.Button()
        Me.ReceiveWithRetryButton = New System.Windows.Forms.Button()
        Me.ReceiveSimplexButton = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.FileNameTextBox = New System.Windows.Forms.TextBox()
        Me.InfoTextBox = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.StopButton = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.ComboBoxSpeed = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.PictureBoxLevelMeter = New System.Windows.Forms.PictureBox()
        Me.MenuStrip1.SuspendLayout()
        Me.SendGroupBox.SuspendLayout()
        Me.ReceiveGroupBox.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBoxLevelMeter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.SendToolStripMenuItem, Me.ReceiveToolStripMenuItem, Me.SettingsToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(561, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(93, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'SendToolStripMenuItem
        '
        Me.SendToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SendSimplexToolStripMenuItem, Me.SendToWAVFileToolStripMenuItem, Me.SendWithRetryToolStripMenuItem})
        Me.SendToolStripMenuItem.Name = "SendToolStripMenuItem"
        Me.SendToolStripMenuItem.Size = New System.Drawing.Size(45, 20)
        Me.SendToolStripMenuItem.Text = "Send"
        '
        'SendSimplexToolStripMenuItem
        '
        Me.SendSimplexToolStripMenuItem.Name = "SendSimplexToolStripMenuItem"
        Me.SendSimplexToolStripMenuItem.Size = New System.Drawing.Size(136, 22)
        Me.SendSimplexToolStripMenuItem.Text = "Simplex"
        '
        'SendToWAVFileToolStripMenuItem
        '
        Me.SendToWAVFileToolStripMenuItem.Name = "SendToWAVFileToolStripMenuItem"
        Me.SendToWAVFileToolStripMenuItem.Size = New System.Drawing.Size(136, 22)
        Me.SendToWAVFileToolStripMenuItem.Text = "To WAV File"
        '
        'SendWithRetryToolStripMenuItem
        '
        Me.SendWithRetryToolStripMenuItem.Name = "SendWithRetryToolStripMenuItem"
        Me.SendWithRetryToolStripMenuItem.Size = New System.Drawing.Size(136, 22)
        Me.SendWithRetryToolStripMenuItem.Text = "With Retry"
        '
        'ReceiveToolStripMenuItem
        '
        Me.ReceiveToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ReceiveSimplexToolStripMenuItem, Me.ReceiveFromWAVFileToolStripMenuItem, Me.ReceiveWithRetryToolStripMenuItem})
        Me.ReceiveToolStripMenuItem.Name = "ReceiveToolStripMenuItem"
        Me.ReceiveToolStripMenuItem.Size = New System.Drawing.Size(59, 20)
        Me.ReceiveToolStripMenuItem.Text = "Receive"
        '
        'ReceiveSimplexToolStripMenuItem
        '
        Me.ReceiveSimplexToolStripMenuItem.Name = "ReceiveSimplexToolStripMenuItem"
        Me.ReceiveSimplexToolStripMenuItem.Size = New System.Drawing.Size(150, 22)
        Me.ReceiveSimplexToolStripMenuItem.Text = "Simplex"
        '
        'ReceiveFromWAVFileToolStripMenuItem
        '
        Me.ReceiveFromWAVFileToolStripMenuItem.Name = "ReceiveFromWAVFileToolStripMenuItem"
        Me.ReceiveFromWAVFileToolStripMenuItem.Size = New System.Drawing.Size(150, 22)
        Me.ReceiveFromWAVFileToolStripMenuItem.Text = "From WAV File"
        '
        'ReceiveWithRetryToolStripMenuItem
        '
        Me.ReceiveWithRetryToolStripMenuItem.Name = "ReceiveWithRetryToolStripMenuItem"
        Me.ReceiveWithRetryToolStripMenuItem.Size = New System.Drawing.Size(150, 22)
        Me.ReceiveWithRetryToolStripMenuItem.Text = "With Retry"
        '
        'SettingsToolStripMenuItem
        '
        Me.SettingsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InputDeviceToolStripMenuItem, Me.OutputDeviceToolStripMenuItem})
        Me.SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
        Me.SettingsToolStripMenuItem.Size = New System.Drawing.Size(61, 20)
        Me.SettingsToolStripMenuItem.Text = "Settings"
        '
        'InputDeviceToolStripMenuItem
        '
        Me.InputDeviceToolStripMenuItem.Name = "InputDeviceToolStripMenuItem"
        Me.InputDeviceToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.InputDeviceToolStripMenuItem.Text = "Input Device"
        '
        'OutputDeviceToolStripMenuItem
        '
        Me.OutputDeviceToolStripMenuItem.Name = "OutputDeviceToolStripMenuItem"
        Me.OutputDeviceToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.OutputDeviceToolStripMenuItem.Text = "Output Device"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.にゃんToolStripMenuItem, Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'にゃんToolStripMenuItem
        '
        Me.にゃんToolStripMenuItem.Name = "にゃんToolStripMenuItem"
        Me.にゃんToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.にゃんToolStripMenuItem.Text = "にゃ～ん"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'SendSimplexButton
        '
        Me.SendSimplexButton.AllowDrop = True
        Me.SendSimplexButton.Location = New System.Drawing.Point(16, 24)
        Me.SendSimplexButton.Name = "SendSimplexButton"
        Me.SendSimplexButton.Size = New System.Drawing.Size(104, 32)
        Me.SendSimplexButton.TabIndex = 0
        Me.SendSimplexButton.Text = "Send Simplex"
        Me.SendSimplexButton.UseVisualStyleBackColor = True
        '
        'SendGroupBox
        '
        Me.SendGroupBox.Controls.Add(Me.SendToWAVFileButton)
        Me.SendGroupBox.Controls.Add(Me.SendWithRetryButton)
        Me.SendGroupBox.Controls.Add(Me.SendSimplexButton)
        Me.SendGroupBox.Location = New System.Drawing.Point(8, 64)
        Me.SendGroupBox.Name = "SendGroupBox"
        Me.SendGroupBox.Size = New System.Drawing.Size(136, 152)
        Me.SendGroupBox.TabIndex = 0
        Me.SendGroupBox.TabStop = False
        Me.SendGroupBox.Text = "Send"
        '
        'SendToWAVFileButton
        '
        Me.SendToWAVFileButton.AllowDrop = True
        Me.SendToWAVFileButton.Location = New System.Drawing.Point(16, 64)
        Me.SendToWAVFileButton.Name = "SendToWAVFileButton"
        Me.SendToWAVFileButton.Size = New System.Drawing.Size(104, 32)
        Me.SendToWAVFileButton.TabIndex = 1
        Me.SendToWAVFileButton.Text = "To WAV File"
        Me.SendToWAVFileButton.UseVisualStyleBackColor = True
        '
        'SendWithRetryButton
        '
        Me.SendWithRetryButton.AllowDrop = True
        Me.SendWithRetryButton.Location = New System.Drawing.Point(16, 104)
        Me.SendWithRetryButton.Name = "SendWithRetryButton"
        Me.SendWithRetryButton.Size = New System.Drawing.Size(104, 32)
        Me.SendWithRetryButton.TabIndex = 2
        Me.SendWithRetryButton.Text = "Send w/ ARQ"
        Me.SendWithRetryButton.UseVisualStyleBackColor = True
        '
        'ReceiveGroupBox
        '
        Me.ReceiveGroupBox.Controls.Add(Me.ReceiveFromWAVFileButton)
        Me.ReceiveGroupBox.Controls.Add(Me.ReceiveWithRetryButton)
        Me.ReceiveGroupBox.Controls.Add(Me.ReceiveSimplexButton)
        Me.ReceiveGroupBox.Location = New System.Drawing.Point(152, 64)
        Me.ReceiveGroupBox.Name = "ReceiveGroupBox"
        Me.ReceiveGroupBox.Size = New System.Drawing.Size(136, 152)
        Me.ReceiveGroupBox.TabIndex = 1
        Me.ReceiveGroupBox.TabStop = False
        Me.ReceiveGroupBox.Text = "Receive"
        '
        'ReceiveFromWAVFileButton
        '
        Me.ReceiveFromWAVFileButton.AllowDrop = True
        Me.ReceiveFromWAVFileButton.Location = New System.Drawing.Point(16, 64)
        Me.ReceiveFromWAVFileButton.Name = "ReceiveFromWAVFileButton"
        Me.ReceiveFromWAVFileButton.Size = New System.Drawing.Size(104, 32)
        Me.ReceiveFromWAVFileButton.TabIndex = 1
        Me.ReceiveFromWAVFileButton.Text = "From WAV File"
        Me.ReceiveFromWAVFileButton.UseVisualStyleBackColor = True
        '
        'ReceiveWithRetryButton
        '
        Me.ReceiveWithRetryButton.Location = New System.Drawing.Point(16, 104)
        Me.ReceiveWithRetryButton.Name = "ReceiveWithRetryButton"
        Me.ReceiveWithRetryButton.Size = New System.Drawing.Size(104, 32)
        Me.ReceiveWithRetryButton.TabIndex = 2
        Me.ReceiveWithRetryButton.Text = "Receive w/ ARQ"
        Me.ReceiveWithRetryButton.UseVisualStyleBackColor = True
        '
        'ReceiveSimplexButton
        '
        Me.ReceiveSimplexButton.Location = New System.Drawing.Point(16, 24)
        Me.ReceiveSimplexButton.Name = "ReceiveSimplexButton"
        Me.ReceiveSimplexButton.Size = New System.Drawing.Size(104, 32)
        Me.ReceiveSimplexButton.TabIndex = 0
        Me.ReceiveSimplexButton.Text = "Receive Simplex"
        Me.ReceiveSimplexButton.UseVisualStyleBackColor = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'FileNameTextBox
        '
        Me.FileNameTextBox.Location = New System.Drawing.Point(40, 248)
        Me.FileNameTextBox.Name = "FileNameTextBox"
        Me.FileNameTextBox.ReadOnly = True
        Me.FileNameTextBox.Size = New System.Drawing.Size(248, 19)
        Me.FileNameTextBox.TabIndex = 3
        '
        'InfoTextBox
        '
        Me.InfoTextBox.Location = New System.Drawing.Point(40, 272)
        Me.InfoTextBox.Name = "InfoTextBox"
        Me.InfoTextBox.ReadOnly = True
        Me.InfoTextBox.Size = New System.Drawing.Size(248, 19)
        Me.InfoTextBox.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 248)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(24, 12)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "File"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'StopButton
        '
        Me.StopButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.StopButton.Location = New System.Drawing.Point(480, 328)
        Me.StopButton.Name = "StopButton"
        Me.StopButton.Size = New System.Drawing.Size(72, 23)
        Me.StopButton.TabIndex = 2
        Me.StopButton.Text = "Stop"
        Me.StopButton.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Interval = 10
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Black
        Me.PictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PictureBox1.Location = New System.Drawing.Point(8, 296)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(280, 24)
        Me.PictureBox1.TabIndex = 5
        Me.PictureBox1.TabStop = False
        '
        'ComboBoxSpeed
        '
        Me.ComboBoxSpeed.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxSpeed.FormattingEnabled = True
        Me.ComboBoxSpeed.Items.AddRange(New Object() {"300bps(V.21)", "600bps(V.23)", "1200bps(V.23)", "2400bps(V.26)", "75bps(test)"})
        Me.ComboBoxSpeed.Location = New System.Drawing.Point(64, 32)
        Me.ComboBoxSpeed.Name = "ComboBoxSpeed"
        Me.ComboBoxSpeed.Size = New System.Drawing.Size(121, 20)
        Me.ComboBoxSpeed.TabIndex = 6
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 32)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(36, 12)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Speed"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'PictureBox2
        '
        Me.PictureBox2.BackColor = System.Drawing.Color.Black
        Me.PictureBox2.Location = New System.Drawing.Point(296, 64)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(256, 256)
        Me.PictureBox2.TabIndex = 7
        Me.PictureBox2.TabStop = False
        '
        'PictureBoxLevelMeter
        '
        Me.PictureBoxLevelMeter.BackColor = System.Drawing.Color.Black
        Me.PictureBoxLevelMeter.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PictureBoxLevelMeter.Location = New System.Drawing.Point(296, 32)
        Me.PictureBoxLevelMeter.Name = "PictureBoxLevelMeter"
        Me.PictureBoxLevelMeter.Size = New System.Drawing.Size(256, 24)
        Me.PictureBoxLevelMeter.TabIndex = 8
        Me.PictureBoxLevelMeter.TabStop = False
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(561, 361)
        Me.Controls.Add(Me.PictureBoxLevelMeter)
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.ComboBoxSpeed)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.StopButton)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.InfoTextBox)
        Me.Controls.Add(Me.FileNameTextBox)
        Me.Controls.Add(Me.ReceiveGroupBox)
        Me.Controls.Add(Me.SendGroupBox)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(313, 327)
        Me.Name = "MainForm"
        Me.Text = "PetitModem"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.SendGroupBox.ResumeLayout(False)
        Me.ReceiveGroupBox.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBoxLevelMeter, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SendSimplexButton As System.Windows.Forms.Button
    Friend WithEvents SendGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents SendToWAVFileButton As System.Windows.Forms.Button
    Friend WithEvents SendWithRetryButton As System.Windows.Forms.Button
    Friend WithEvents ReceiveGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents ReceiveFromWAVFileButton As System.Windows.Forms.Button
    Friend WithEvents ReceiveWithRetryButton As System.Windows.Forms.Button
End Class
