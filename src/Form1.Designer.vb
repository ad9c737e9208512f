<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.btnConnectWAN = New System.Windows.Forms.Button()
        Me.btnMOX = New System.Windows.Forms.Button()
        Me.btnDAX = New System.Windows.Forms.Button()
        Me.cbRecordAudioDevice = New System.Windows.Forms.ComboBox()
        Me.cbTXAudioDevice = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.btnDisconnect = New System.Windows.Forms.Button()
        Me.rtOutput = New System.Windows.Forms.RichTextBox()
        Me.lbLocalRadios = New System.Windows.Forms.ListBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lbWANRadios = New System.Windows.Forms.ListBox()
        Me.btnConnectLocal = New System.Windows.Forms.Button()
        Me.btnSmartLink = New System.Windows.Forms.Button()
        Me.btnVoicekeyer = New System.Windows.Forms.Button()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ToolStripMenuItemManageProfiles = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.cbAutoStartVoicekeyer = New Flex_Voicekeyer.ToggleSwitch()
        Me.cbAutoLan = New Flex_Voicekeyer.ToggleSwitch()
        Me.cbAutoWan = New Flex_Voicekeyer.ToggleSwitch()
        Me.cbAutoSmartLink = New Flex_Voicekeyer.ToggleSwitch()
        Me.cbHideMain = New Flex_Voicekeyer.ToggleSwitch()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItemCenter = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemVoicekeyer = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemExit1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.cbHideOnClose = New Flex_Voicekeyer.ToggleSwitch()
        Me.cbMON = New Flex_Voicekeyer.ToggleSwitch()
        Me.cbDebugLog = New Flex_Voicekeyer.ToggleSwitch()
        Me.pbFolderOpen = New System.Windows.Forms.PictureBox()
        Me.cbMonNoAutoOff = New Flex_Voicekeyer.ToggleSwitch()
        Me.cbDaxNoAutoOff = New Flex_Voicekeyer.ToggleSwitch()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.MenuStrip1.SuspendLayout()
        Me.ContextMenuStrip1.SuspendLayout()
        CType(Me.pbFolderOpen, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnConnectWAN
        '
        Me.btnConnectWAN.BackColor = System.Drawing.Color.SteelBlue
        Me.btnConnectWAN.FlatAppearance.BorderSize = 0
        Me.btnConnectWAN.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnConnectWAN.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnConnectWAN.ForeColor = System.Drawing.Color.Gold
        Me.btnConnectWAN.Location = New System.Drawing.Point(506, 99)
        Me.btnConnectWAN.Name = "btnConnectWAN"
        Me.btnConnectWAN.Size = New System.Drawing.Size(75, 23)
        Me.btnConnectWAN.TabIndex = 12
        Me.btnConnectWAN.Text = "connect"
        Me.btnConnectWAN.UseVisualStyleBackColor = False
        '
        'btnMOX
        '
        Me.btnMOX.BackColor = System.Drawing.Color.SteelBlue
        Me.btnMOX.FlatAppearance.BorderSize = 0
        Me.btnMOX.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnMOX.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnMOX.ForeColor = System.Drawing.Color.Gold
        Me.btnMOX.Location = New System.Drawing.Point(568, 175)
        Me.btnMOX.Name = "btnMOX"
        Me.btnMOX.Size = New System.Drawing.Size(75, 23)
        Me.btnMOX.TabIndex = 13
        Me.btnMOX.Text = "MOX"
        Me.btnMOX.UseVisualStyleBackColor = False
        Me.btnMOX.Visible = False
        '
        'btnDAX
        '
        Me.btnDAX.BackColor = System.Drawing.Color.SteelBlue
        Me.btnDAX.FlatAppearance.BorderSize = 0
        Me.btnDAX.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnDAX.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDAX.ForeColor = System.Drawing.Color.Gold
        Me.btnDAX.Location = New System.Drawing.Point(649, 175)
        Me.btnDAX.Name = "btnDAX"
        Me.btnDAX.Size = New System.Drawing.Size(75, 23)
        Me.btnDAX.TabIndex = 14
        Me.btnDAX.Text = "DAX on"
        Me.btnDAX.UseVisualStyleBackColor = False
        Me.btnDAX.Visible = False
        '
        'cbRecordAudioDevice
        '
        Me.cbRecordAudioDevice.FormattingEnabled = True
        Me.cbRecordAudioDevice.Location = New System.Drawing.Point(166, 181)
        Me.cbRecordAudioDevice.Name = "cbRecordAudioDevice"
        Me.cbRecordAudioDevice.Size = New System.Drawing.Size(334, 21)
        Me.cbRecordAudioDevice.TabIndex = 15
        '
        'cbTXAudioDevice
        '
        Me.cbTXAudioDevice.FormattingEnabled = True
        Me.cbTXAudioDevice.Location = New System.Drawing.Point(166, 208)
        Me.cbTXAudioDevice.Name = "cbTXAudioDevice"
        Me.cbTXAudioDevice.Size = New System.Drawing.Size(334, 21)
        Me.cbTXAudioDevice.TabIndex = 16
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label5.Location = New System.Drawing.Point(12, 181)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(99, 17)
        Me.Label5.TabIndex = 17
        Me.Label5.Text = "Record device"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label6.Location = New System.Drawing.Point(12, 210)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(142, 17)
        Me.Label6.TabIndex = 18
        Me.Label6.Text = "Playback device (TX)"
        '
        'btnDisconnect
        '
        Me.btnDisconnect.BackColor = System.Drawing.Color.SteelBlue
        Me.btnDisconnect.FlatAppearance.BorderSize = 0
        Me.btnDisconnect.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnDisconnect.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDisconnect.ForeColor = System.Drawing.Color.Gold
        Me.btnDisconnect.Location = New System.Drawing.Point(669, 99)
        Me.btnDisconnect.Name = "btnDisconnect"
        Me.btnDisconnect.Size = New System.Drawing.Size(116, 23)
        Me.btnDisconnect.TabIndex = 22
        Me.btnDisconnect.Text = "disconnect"
        Me.btnDisconnect.UseVisualStyleBackColor = False
        '
        'rtOutput
        '
        Me.rtOutput.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.rtOutput.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtOutput.ForeColor = System.Drawing.Color.LightBlue
        Me.rtOutput.Location = New System.Drawing.Point(12, 296)
        Me.rtOutput.Name = "rtOutput"
        Me.rtOutput.Size = New System.Drawing.Size(776, 142)
        Me.rtOutput.TabIndex = 23
        Me.rtOutput.Text = ""
        '
        'lbLocalRadios
        '
        Me.lbLocalRadios.BackColor = System.Drawing.Color.Silver
        Me.lbLocalRadios.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbLocalRadios.FormattingEnabled = True
        Me.lbLocalRadios.ItemHeight = 16
        Me.lbLocalRadios.Location = New System.Drawing.Point(166, 38)
        Me.lbLocalRadios.Name = "lbLocalRadios"
        Me.lbLocalRadios.Size = New System.Drawing.Size(334, 52)
        Me.lbLocalRadios.TabIndex = 24
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label1.Location = New System.Drawing.Point(12, 38)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(85, 17)
        Me.Label1.TabIndex = 25
        Me.Label1.Text = "Local radios"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label2.Location = New System.Drawing.Point(12, 92)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(100, 17)
        Me.Label2.TabIndex = 26
        Me.Label2.Text = "Remote radios"
        '
        'lbWANRadios
        '
        Me.lbWANRadios.BackColor = System.Drawing.Color.Silver
        Me.lbWANRadios.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbWANRadios.FormattingEnabled = True
        Me.lbWANRadios.ItemHeight = 16
        Me.lbWANRadios.Location = New System.Drawing.Point(166, 99)
        Me.lbWANRadios.Name = "lbWANRadios"
        Me.lbWANRadios.Size = New System.Drawing.Size(334, 52)
        Me.lbWANRadios.TabIndex = 27
        '
        'btnConnectLocal
        '
        Me.btnConnectLocal.BackColor = System.Drawing.Color.SteelBlue
        Me.btnConnectLocal.FlatAppearance.BorderSize = 0
        Me.btnConnectLocal.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnConnectLocal.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnConnectLocal.ForeColor = System.Drawing.Color.Gold
        Me.btnConnectLocal.Location = New System.Drawing.Point(506, 38)
        Me.btnConnectLocal.Name = "btnConnectLocal"
        Me.btnConnectLocal.Size = New System.Drawing.Size(75, 23)
        Me.btnConnectLocal.TabIndex = 28
        Me.btnConnectLocal.Text = "connect"
        Me.btnConnectLocal.UseVisualStyleBackColor = False
        '
        'btnSmartLink
        '
        Me.btnSmartLink.BackColor = System.Drawing.Color.SteelBlue
        Me.btnSmartLink.FlatAppearance.BorderSize = 0
        Me.btnSmartLink.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSmartLink.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSmartLink.ForeColor = System.Drawing.Color.Gold
        Me.btnSmartLink.Location = New System.Drawing.Point(12, 112)
        Me.btnSmartLink.Name = "btnSmartLink"
        Me.btnSmartLink.Size = New System.Drawing.Size(122, 23)
        Me.btnSmartLink.TabIndex = 29
        Me.btnSmartLink.Text = "connect SmartLink"
        Me.btnSmartLink.UseVisualStyleBackColor = False
        '
        'btnVoicekeyer
        '
        Me.btnVoicekeyer.BackColor = System.Drawing.Color.SteelBlue
        Me.btnVoicekeyer.FlatAppearance.BorderSize = 0
        Me.btnVoicekeyer.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnVoicekeyer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnVoicekeyer.ForeColor = System.Drawing.Color.Gold
        Me.btnVoicekeyer.Location = New System.Drawing.Point(639, 224)
        Me.btnVoicekeyer.Name = "btnVoicekeyer"
        Me.btnVoicekeyer.Size = New System.Drawing.Size(149, 43)
        Me.btnVoicekeyer.TabIndex = 30
        Me.btnVoicekeyer.Text = "Voicekeyer"
        Me.btnVoicekeyer.UseVisualStyleBackColor = False
        '
        'MenuStrip1
        '
        Me.MenuStrip1.BackColor = System.Drawing.Color.SteelBlue
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItemManageProfiles, Me.ToolStripMenuItemExit, Me.ToolStripMenuItemAbout})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(800, 24)
        Me.MenuStrip1.TabIndex = 31
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ToolStripMenuItemManageProfiles
        '
        Me.ToolStripMenuItemManageProfiles.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.ToolStripMenuItemManageProfiles.ForeColor = System.Drawing.Color.Orange
        Me.ToolStripMenuItemManageProfiles.Name = "ToolStripMenuItemManageProfiles"
        Me.ToolStripMenuItemManageProfiles.Size = New System.Drawing.Size(108, 20)
        Me.ToolStripMenuItemManageProfiles.Text = "Manage Profiles"
        '
        'ToolStripMenuItemExit
        '
        Me.ToolStripMenuItemExit.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.ToolStripMenuItemExit.ForeColor = System.Drawing.Color.Orange
        Me.ToolStripMenuItemExit.Name = "ToolStripMenuItemExit"
        Me.ToolStripMenuItemExit.Size = New System.Drawing.Size(40, 20)
        Me.ToolStripMenuItemExit.Text = "Exit"
        '
        'ToolStripMenuItemAbout
        '
        Me.ToolStripMenuItemAbout.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ToolStripMenuItemAbout.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.ToolStripMenuItemAbout.ForeColor = System.Drawing.Color.Orange
        Me.ToolStripMenuItemAbout.Name = "ToolStripMenuItemAbout"
        Me.ToolStripMenuItemAbout.Size = New System.Drawing.Size(53, 20)
        Me.ToolStripMenuItemAbout.Text = "About"
        '
        'cbAutoStartVoicekeyer
        '
        Me.cbAutoStartVoicekeyer.AutoSize = True
        Me.cbAutoStartVoicekeyer.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.cbAutoStartVoicekeyer.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbAutoStartVoicekeyer.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbAutoStartVoicekeyer.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.cbAutoStartVoicekeyer.Location = New System.Drawing.Point(639, 272)
        Me.cbAutoStartVoicekeyer.MinimumSize = New System.Drawing.Size(40, 20)
        Me.cbAutoStartVoicekeyer.Name = "cbAutoStartVoicekeyer"
        Me.cbAutoStartVoicekeyer.Size = New System.Drawing.Size(40, 20)
        Me.cbAutoStartVoicekeyer.TabIndex = 32
        Me.cbAutoStartVoicekeyer.UseVisualStyleBackColor = False
        '
        'cbAutoLan
        '
        Me.cbAutoLan.AutoSize = True
        Me.cbAutoLan.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.cbAutoLan.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbAutoLan.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbAutoLan.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.cbAutoLan.Location = New System.Drawing.Point(506, 67)
        Me.cbAutoLan.MinimumSize = New System.Drawing.Size(40, 20)
        Me.cbAutoLan.Name = "cbAutoLan"
        Me.cbAutoLan.Size = New System.Drawing.Size(40, 20)
        Me.cbAutoLan.TabIndex = 33
        Me.cbAutoLan.UseVisualStyleBackColor = False
        '
        'cbAutoWan
        '
        Me.cbAutoWan.AutoSize = True
        Me.cbAutoWan.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.cbAutoWan.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbAutoWan.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbAutoWan.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.cbAutoWan.Location = New System.Drawing.Point(506, 128)
        Me.cbAutoWan.MinimumSize = New System.Drawing.Size(40, 20)
        Me.cbAutoWan.Name = "cbAutoWan"
        Me.cbAutoWan.Size = New System.Drawing.Size(40, 20)
        Me.cbAutoWan.TabIndex = 34
        Me.cbAutoWan.UseVisualStyleBackColor = False
        '
        'cbAutoSmartLink
        '
        Me.cbAutoSmartLink.AutoSize = True
        Me.cbAutoSmartLink.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.cbAutoSmartLink.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbAutoSmartLink.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbAutoSmartLink.ForeColor = System.Drawing.Color.SteelBlue
        Me.cbAutoSmartLink.Location = New System.Drawing.Point(12, 140)
        Me.cbAutoSmartLink.MinimumSize = New System.Drawing.Size(40, 20)
        Me.cbAutoSmartLink.Name = "cbAutoSmartLink"
        Me.cbAutoSmartLink.Size = New System.Drawing.Size(40, 20)
        Me.cbAutoSmartLink.TabIndex = 35
        Me.cbAutoSmartLink.UseVisualStyleBackColor = False
        '
        'cbHideMain
        '
        Me.cbHideMain.AutoSize = True
        Me.cbHideMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.cbHideMain.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbHideMain.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbHideMain.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.cbHideMain.Location = New System.Drawing.Point(12, 236)
        Me.cbHideMain.MinimumSize = New System.Drawing.Size(40, 20)
        Me.cbHideMain.Name = "cbHideMain"
        Me.cbHideMain.Size = New System.Drawing.Size(40, 20)
        Me.cbHideMain.TabIndex = 36
        Me.cbHideMain.UseVisualStyleBackColor = False
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "NotifyIcon1"
        Me.NotifyIcon1.Visible = True
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItemCenter, Me.ToolStripMenuItemVoicekeyer, Me.ToolStripMenuItemExit1})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(208, 70)
        '
        'ToolStripMenuItemCenter
        '
        Me.ToolStripMenuItemCenter.Image = My.Resources.Resources.center
        Me.ToolStripMenuItemCenter.Name = "ToolStripMenuItemCenter"
        Me.ToolStripMenuItemCenter.Size = New System.Drawing.Size(207, 22)
        Me.ToolStripMenuItemCenter.Text = "Bring main to center"
        '
        'ToolStripMenuItemVoicekeyer
        '
        Me.ToolStripMenuItemVoicekeyer.Image = CType(resources.GetObject("ToolStripMenuItemVoicekeyer.Image"), System.Drawing.Image)
        Me.ToolStripMenuItemVoicekeyer.Name = "ToolStripMenuItemVoicekeyer"
        Me.ToolStripMenuItemVoicekeyer.Size = New System.Drawing.Size(207, 22)
        Me.ToolStripMenuItemVoicekeyer.Text = "Show voicekeyer window"
        '
        'ToolStripMenuItemExit1
        '
        Me.ToolStripMenuItemExit1.Image = My.Resources.Resources._exit
        Me.ToolStripMenuItemExit1.Name = "ToolStripMenuItemExit1"
        Me.ToolStripMenuItemExit1.Size = New System.Drawing.Size(207, 22)
        Me.ToolStripMenuItemExit1.Text = "Exit"
        '
        'cbHideOnClose
        '
        Me.cbHideOnClose.AutoSize = True
        Me.cbHideOnClose.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.cbHideOnClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbHideOnClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbHideOnClose.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.cbHideOnClose.Location = New System.Drawing.Point(12, 261)
        Me.cbHideOnClose.MinimumSize = New System.Drawing.Size(40, 20)
        Me.cbHideOnClose.Name = "cbHideOnClose"
        Me.cbHideOnClose.Size = New System.Drawing.Size(40, 20)
        Me.cbHideOnClose.TabIndex = 38
        Me.cbHideOnClose.UseVisualStyleBackColor = False
        '
        'cbMON
        '
        Me.cbMON.AutoSize = True
        Me.cbMON.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.cbMON.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbMON.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbMON.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.cbMON.Location = New System.Drawing.Point(226, 236)
        Me.cbMON.MinimumSize = New System.Drawing.Size(40, 20)
        Me.cbMON.Name = "cbMON"
        Me.cbMON.Size = New System.Drawing.Size(40, 20)
        Me.cbMON.TabIndex = 39
        Me.cbMON.UseVisualStyleBackColor = False
        '
        'cbDebugLog
        '
        Me.cbDebugLog.AutoSize = True
        Me.cbDebugLog.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.cbDebugLog.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbDebugLog.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbDebugLog.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.cbDebugLog.Location = New System.Drawing.Point(226, 261)
        Me.cbDebugLog.MinimumSize = New System.Drawing.Size(40, 20)
        Me.cbDebugLog.Name = "cbDebugLog"
        Me.cbDebugLog.Size = New System.Drawing.Size(40, 20)
        Me.cbDebugLog.TabIndex = 40
        Me.cbDebugLog.UseVisualStyleBackColor = False
        '
        'pbFolderOpen
        '
        Me.pbFolderOpen.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pbFolderOpen.Image = CType(resources.GetObject("pbFolderOpen.Image"), System.Drawing.Image)
        Me.pbFolderOpen.Location = New System.Drawing.Point(381, 262)
        Me.pbFolderOpen.Name = "pbFolderOpen"
        Me.pbFolderOpen.Size = New System.Drawing.Size(20, 18)
        Me.pbFolderOpen.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pbFolderOpen.TabIndex = 41
        Me.pbFolderOpen.TabStop = False
        '
        'cbMonNoAutoOff
        '
        Me.cbMonNoAutoOff.AutoSize = True
        Me.cbMonNoAutoOff.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.cbMonNoAutoOff.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbMonNoAutoOff.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbMonNoAutoOff.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.cbMonNoAutoOff.Location = New System.Drawing.Point(432, 236)
        Me.cbMonNoAutoOff.MinimumSize = New System.Drawing.Size(40, 20)
        Me.cbMonNoAutoOff.Name = "cbMonNoAutoOff"
        Me.cbMonNoAutoOff.Size = New System.Drawing.Size(40, 20)
        Me.cbMonNoAutoOff.TabIndex = 42
        Me.cbMonNoAutoOff.UseVisualStyleBackColor = False
        '
        'cbDaxNoAutoOff
        '
        Me.cbDaxNoAutoOff.AutoSize = True
        Me.cbDaxNoAutoOff.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.cbDaxNoAutoOff.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbDaxNoAutoOff.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbDaxNoAutoOff.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.cbDaxNoAutoOff.Location = New System.Drawing.Point(432, 261)
        Me.cbDaxNoAutoOff.MinimumSize = New System.Drawing.Size(40, 20)
        Me.cbDaxNoAutoOff.Name = "cbDaxNoAutoOff"
        Me.cbDaxNoAutoOff.Size = New System.Drawing.Size(40, 20)
        Me.cbDaxNoAutoOff.TabIndex = 43
        Me.cbDaxNoAutoOff.UseVisualStyleBackColor = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label3.Location = New System.Drawing.Point(58, 240)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(141, 13)
        Me.Label3.TabIndex = 46
        Me.Label3.Text = "hide main window on startup"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label4.Location = New System.Drawing.Point(58, 265)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(142, 13)
        Me.Label4.TabIndex = 47
        Me.Label4.Text = "hide main window on closing"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label7.Location = New System.Drawing.Point(272, 240)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(113, 13)
        Me.Label7.TabIndex = 48
        Me.Label7.Text = "use MON on playback"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label8.Location = New System.Drawing.Point(58, 144)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(70, 13)
        Me.Label8.TabIndex = 49
        Me.Label8.Text = "auto connect"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label9.Location = New System.Drawing.Point(553, 71)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(113, 13)
        Me.Label9.TabIndex = 50
        Me.Label9.Text = "auto connect 1st radio"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label10.Location = New System.Drawing.Point(553, 132)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(113, 13)
        Me.Label10.TabIndex = 51
        Me.Label10.Text = "auto connect 1st radio"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label11.Location = New System.Drawing.Point(272, 265)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(103, 13)
        Me.Label11.TabIndex = 52
        Me.Label11.Text = "create debug log file"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label12.Location = New System.Drawing.Point(478, 240)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(147, 13)
        Me.Label12.TabIndex = 53
        Me.Label12.Text = "don't switch off MON after PB"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label13.Location = New System.Drawing.Point(478, 265)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(144, 13)
        Me.Label13.TabIndex = 54
        Me.Label13.Text = "don't switch off DAX after PB"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label14.Location = New System.Drawing.Point(685, 276)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(51, 13)
        Me.Label14.TabIndex = 55
        Me.Label14.Text = "auto start"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cbDaxNoAutoOff)
        Me.Controls.Add(Me.cbMonNoAutoOff)
        Me.Controls.Add(Me.pbFolderOpen)
        Me.Controls.Add(Me.cbDebugLog)
        Me.Controls.Add(Me.cbMON)
        Me.Controls.Add(Me.cbHideOnClose)
        Me.Controls.Add(Me.cbHideMain)
        Me.Controls.Add(Me.cbAutoSmartLink)
        Me.Controls.Add(Me.cbAutoWan)
        Me.Controls.Add(Me.cbAutoLan)
        Me.Controls.Add(Me.cbAutoStartVoicekeyer)
        Me.Controls.Add(Me.btnVoicekeyer)
        Me.Controls.Add(Me.btnSmartLink)
        Me.Controls.Add(Me.btnConnectLocal)
        Me.Controls.Add(Me.lbWANRadios)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lbLocalRadios)
        Me.Controls.Add(Me.rtOutput)
        Me.Controls.Add(Me.btnDisconnect)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.cbTXAudioDevice)
        Me.Controls.Add(Me.cbRecordAudioDevice)
        Me.Controls.Add(Me.btnDAX)
        Me.Controls.Add(Me.btnMOX)
        Me.Controls.Add(Me.btnConnectWAN)
        Me.Controls.Add(Me.MenuStrip1)
        Me.DoubleBuffered = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximumSize = New System.Drawing.Size(816, 489)
        Me.MinimumSize = New System.Drawing.Size(816, 489)
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ContextMenuStrip1.ResumeLayout(False)
        CType(Me.pbFolderOpen, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnConnectWAN As Button
    Friend WithEvents btnMOX As Button
    Friend WithEvents btnDAX As Button
    Friend WithEvents cbRecordAudioDevice As ComboBox
    Friend WithEvents cbTXAudioDevice As ComboBox
    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents btnDisconnect As Button
    Friend WithEvents rtOutput As RichTextBox
    Friend WithEvents lbLocalRadios As ListBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents lbWANRadios As ListBox
    Friend WithEvents btnConnectLocal As Button
    Friend WithEvents btnSmartLink As Button
    Friend WithEvents btnVoicekeyer As Button
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents ToolStripMenuItemExit As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemManageProfiles As ToolStripMenuItem
    Friend WithEvents cbAutoStartVoicekeyer As ToggleSwitch
    Friend WithEvents cbAutoLan As ToggleSwitch
    Friend WithEvents cbHideMain As ToggleSwitch
    Friend WithEvents NotifyIcon1 As NotifyIcon
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents ToolStripMenuItemCenter As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemVoicekeyer As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemExit1 As ToolStripMenuItem
    Friend WithEvents cbHideOnClose As ToggleSwitch
    Friend WithEvents ToolStripMenuItemAbout As ToolStripMenuItem
    Friend WithEvents cbMON As ToggleSwitch
    Friend WithEvents cbDebugLog As ToggleSwitch
    Friend WithEvents pbFolderOpen As PictureBox
    Friend WithEvents cbMonNoAutoOff As ToggleSwitch
    Friend WithEvents cbDaxNoAutoOff As ToggleSwitch
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents cbAutoWan As ToggleSwitch
    Friend WithEvents cbAutoSmartLink As ToggleSwitch
    Friend WithEvents Label9 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents Label12 As Label
    Friend WithEvents Label13 As Label
    Friend WithEvents Label14 As Label
End Class
