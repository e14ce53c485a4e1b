<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmSpeaker
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSpeaker))
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RecognitionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StartListeningToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.status1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.LblListen = New System.Windows.Forms.Label()
        Me.PicListen = New System.Windows.Forms.PictureBox()
        Me.Listen = New System.Windows.Forms.Button()
        Me.ButMute = New System.Windows.Forms.Button()
        Me.PicMute = New System.Windows.Forms.PictureBox()
        Me.LblMuteStatus = New System.Windows.Forms.Label()
        Me.PicConnect = New System.Windows.Forms.PictureBox()
        Me.ButConnect = New System.Windows.Forms.Button()
        Me.LblConnectionStatus = New System.Windows.Forms.Label()
        Me.GroupMediaPlayer = New System.Windows.Forms.GroupBox()
        Me.AxWindowsMediaPlayer3 = New AxWMPLib.AxWindowsMediaPlayer()
        Me.TxtSpeak = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.AxWindowsMediaPlayer4 = New AxWMPLib.AxWindowsMediaPlayer()
        Me.MenuStrip1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.PicListen, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PicMute, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PicConnect, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupMediaPlayer.SuspendLayout()
        CType(Me.AxWindowsMediaPlayer3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        CType(Me.AxWindowsMediaPlayer4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.OptionsToolStripMenuItem, Me.RecognitionToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(545, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "&File"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(92, 22)
        Me.ExitToolStripMenuItem.Text = "&Exit"
        '
        'OptionsToolStripMenuItem
        '
        Me.OptionsToolStripMenuItem.Name = "OptionsToolStripMenuItem"
        Me.OptionsToolStripMenuItem.Size = New System.Drawing.Size(61, 20)
        Me.OptionsToolStripMenuItem.Text = "&Options"
        '
        'RecognitionToolStripMenuItem
        '
        Me.RecognitionToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StartListeningToolStripMenuItem})
        Me.RecognitionToolStripMenuItem.Name = "RecognitionToolStripMenuItem"
        Me.RecognitionToolStripMenuItem.Size = New System.Drawing.Size(83, 20)
        Me.RecognitionToolStripMenuItem.Text = "&Recognition"
        '
        'StartListeningToolStripMenuItem
        '
        Me.StartListeningToolStripMenuItem.Name = "StartListeningToolStripMenuItem"
        Me.StartListeningToolStripMenuItem.Size = New System.Drawing.Size(149, 22)
        Me.StartListeningToolStripMenuItem.Text = "Start &Listening"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem.Text = "&Help"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(119, 22)
        Me.AboutToolStripMenuItem.Text = "&About ..."
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.status1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 420)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(545, 22)
        Me.StatusStrip1.TabIndex = 1
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'status1
        '
        Me.status1.Name = "status1"
        Me.status1.Size = New System.Drawing.Size(121, 17)
        Me.status1.Text = "ToolStripStatusLabel1"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.LblListen)
        Me.GroupBox1.Controls.Add(Me.PicListen)
        Me.GroupBox1.Controls.Add(Me.Listen)
        Me.GroupBox1.Controls.Add(Me.ButMute)
        Me.GroupBox1.Controls.Add(Me.PicMute)
        Me.GroupBox1.Controls.Add(Me.LblMuteStatus)
        Me.GroupBox1.Controls.Add(Me.PicConnect)
        Me.GroupBox1.Controls.Add(Me.ButConnect)
        Me.GroupBox1.Controls.Add(Me.LblConnectionStatus)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 43)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(246, 153)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Status"
        '
        'LblListen
        '
        Me.LblListen.Location = New System.Drawing.Point(32, 101)
        Me.LblListen.Name = "LblListen"
        Me.LblListen.Size = New System.Drawing.Size(95, 20)
        Me.LblListen.TabIndex = 14
        Me.LblListen.Text = "Not Listening"
        '
        'PicListen
        '
        Me.PicListen.Location = New System.Drawing.Point(8, 97)
        Me.PicListen.Name = "PicListen"
        Me.PicListen.Size = New System.Drawing.Size(24, 24)
        Me.PicListen.TabIndex = 17
        Me.PicListen.TabStop = False
        '
        'Listen
        '
        Me.Listen.Location = New System.Drawing.Point(133, 97)
        Me.Listen.Name = "Listen"
        Me.Listen.Size = New System.Drawing.Size(96, 24)
        Me.Listen.TabIndex = 15
        Me.Listen.Text = "Start Listening"
        Me.ToolTip1.SetToolTip(Me.Listen, "Start or Stop Voice Recognition")
        '
        'ButMute
        '
        Me.ButMute.Location = New System.Drawing.Point(133, 65)
        Me.ButMute.Name = "ButMute"
        Me.ButMute.Size = New System.Drawing.Size(96, 24)
        Me.ButMute.TabIndex = 13
        Me.ButMute.Text = "Mute"
        Me.ToolTip1.SetToolTip(Me.ButMute, "Mute or UnMute audio")
        '
        'PicMute
        '
        Me.PicMute.Location = New System.Drawing.Point(8, 65)
        Me.PicMute.Name = "PicMute"
        Me.PicMute.Size = New System.Drawing.Size(24, 24)
        Me.PicMute.TabIndex = 16
        Me.PicMute.TabStop = False
        '
        'LblMuteStatus
        '
        Me.LblMuteStatus.Location = New System.Drawing.Point(32, 69)
        Me.LblMuteStatus.Name = "LblMuteStatus"
        Me.LblMuteStatus.Size = New System.Drawing.Size(104, 16)
        Me.LblMuteStatus.TabIndex = 11
        Me.LblMuteStatus.Text = "Not Connected"
        '
        'PicConnect
        '
        Me.PicConnect.Location = New System.Drawing.Point(8, 33)
        Me.PicConnect.Name = "PicConnect"
        Me.PicConnect.Size = New System.Drawing.Size(24, 24)
        Me.PicConnect.TabIndex = 12
        Me.PicConnect.TabStop = False
        '
        'ButConnect
        '
        Me.ButConnect.Location = New System.Drawing.Point(133, 33)
        Me.ButConnect.Name = "ButConnect"
        Me.ButConnect.Size = New System.Drawing.Size(96, 24)
        Me.ButConnect.TabIndex = 10
        Me.ButConnect.Text = "Connect"
        Me.ToolTip1.SetToolTip(Me.ButConnect, "Connect to the HomeSeer application")
        '
        'LblConnectionStatus
        '
        Me.LblConnectionStatus.Location = New System.Drawing.Point(32, 37)
        Me.LblConnectionStatus.Name = "LblConnectionStatus"
        Me.LblConnectionStatus.Size = New System.Drawing.Size(104, 16)
        Me.LblConnectionStatus.TabIndex = 9
        Me.LblConnectionStatus.Text = "Not Connected"
        '
        'GroupMediaPlayer
        '
        Me.GroupMediaPlayer.Controls.Add(Me.AxWindowsMediaPlayer3)
        Me.GroupMediaPlayer.Location = New System.Drawing.Point(272, 124)
        Me.GroupMediaPlayer.Name = "GroupMediaPlayer"
        Me.GroupMediaPlayer.Size = New System.Drawing.Size(268, 72)
        Me.GroupMediaPlayer.TabIndex = 4
        Me.GroupMediaPlayer.TabStop = False
        Me.GroupMediaPlayer.Text = "Media Player"
        '
        'AxWindowsMediaPlayer3
        '
        Me.AxWindowsMediaPlayer3.Enabled = True
        Me.AxWindowsMediaPlayer3.Location = New System.Drawing.Point(6, 20)
        Me.AxWindowsMediaPlayer3.Name = "AxWindowsMediaPlayer3"
        Me.AxWindowsMediaPlayer3.OcxState = CType(resources.GetObject("AxWindowsMediaPlayer3.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxWindowsMediaPlayer3.Size = New System.Drawing.Size(253, 46)
        Me.AxWindowsMediaPlayer3.TabIndex = 0
        '
        'TxtSpeak
        '
        Me.TxtSpeak.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtSpeak.Location = New System.Drawing.Point(12, 235)
        Me.TxtSpeak.MaxLength = 32768
        Me.TxtSpeak.Multiline = True
        Me.TxtSpeak.Name = "TxtSpeak"
        Me.TxtSpeak.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TxtSpeak.Size = New System.Drawing.Size(519, 182)
        Me.TxtSpeak.TabIndex = 6
        '
        'Label1
        '
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(17, 216)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 16)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "Log:"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.AxWindowsMediaPlayer4)
        Me.GroupBox3.Location = New System.Drawing.Point(272, 43)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(267, 75)
        Me.GroupBox3.TabIndex = 10
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Wave/Audio Player"
        '
        'AxWindowsMediaPlayer4
        '
        Me.AxWindowsMediaPlayer4.Enabled = True
        Me.AxWindowsMediaPlayer4.Location = New System.Drawing.Point(6, 19)
        Me.AxWindowsMediaPlayer4.Name = "AxWindowsMediaPlayer4"
        Me.AxWindowsMediaPlayer4.OcxState = CType(resources.GetObject("AxWindowsMediaPlayer4.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxWindowsMediaPlayer4.Size = New System.Drawing.Size(253, 50)
        Me.AxWindowsMediaPlayer4.TabIndex = 0
        '
        'FrmSpeaker
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(545, 442)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TxtSpeak)
        Me.Controls.Add(Me.GroupMediaPlayer)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "FrmSpeaker"
        Me.Text = "FrmSpeaker"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.PicListen, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PicMute, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PicConnect, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupMediaPlayer.ResumeLayout(False)
        CType(Me.AxWindowsMediaPlayer3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        CType(Me.AxWindowsMediaPlayer4, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OptionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RecognitionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StartListeningToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupMediaPlayer As System.Windows.Forms.GroupBox
    Friend WithEvents LblListen As System.Windows.Forms.Label
    Friend WithEvents PicListen As System.Windows.Forms.PictureBox
    Friend WithEvents Listen As System.Windows.Forms.Button
    Friend WithEvents ButMute As System.Windows.Forms.Button
    Friend WithEvents PicMute As System.Windows.Forms.PictureBox
    Friend WithEvents LblMuteStatus As System.Windows.Forms.Label
    Friend WithEvents PicConnect As System.Windows.Forms.PictureBox
    Friend WithEvents ButConnect As System.Windows.Forms.Button
    Friend WithEvents LblConnectionStatus As System.Windows.Forms.Label
    Friend WithEvents TxtSpeak As System.Windows.Forms.TextBox
    Friend WithEvents AxWindowsMediaPlayer1 As WMPLib.WindowsMediaPlayer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents status1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents AxWindowsMediaPlayer2 As WMPLib.WindowsMediaPlayer
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents AxWindowsMediaPlayer3 As AxWMPLib.AxWindowsMediaPlayer
    Friend WithEvents AxWindowsMediaPlayer4 As AxWMPLib.AxWindowsMediaPlayer

End Class
