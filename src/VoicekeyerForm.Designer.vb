<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class VoiceKeyerForm
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VoiceKeyerForm))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblRadioState = New System.Windows.Forms.Label()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ToolStripMenuItemShowMain = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.cbOnTop = New Flex_Voicekeyer.ToggleSwitch()
        Me.pbPaypal = New System.Windows.Forms.PictureBox()
        Me.lblCallsign = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.MenuStrip1.SuspendLayout()
        CType(Me.pbPaypal, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 10
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 22)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(800, 229)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'lblRadioState
        '
        Me.lblRadioState.AutoSize = True
        Me.lblRadioState.BackColor = System.Drawing.Color.Red
        Me.lblRadioState.ForeColor = System.Drawing.Color.Red
        Me.lblRadioState.Location = New System.Drawing.Point(270, 5)
        Me.lblRadioState.Name = "lblRadioState"
        Me.lblRadioState.Size = New System.Drawing.Size(39, 13)
        Me.lblRadioState.TabIndex = 1
        Me.lblRadioState.Text = "Label1"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.BackColor = System.Drawing.Color.SteelBlue
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItemShowMain, Me.ToolStripMenuItemExit})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(800, 24)
        Me.MenuStrip1.TabIndex = 2
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ToolStripMenuItemShowMain
        '
        Me.ToolStripMenuItemShowMain.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.ToolStripMenuItemShowMain.ForeColor = System.Drawing.Color.Orange
        Me.ToolStripMenuItemShowMain.Name = "ToolStripMenuItemShowMain"
        Me.ToolStripMenuItemShowMain.Size = New System.Drawing.Size(127, 20)
        Me.ToolStripMenuItemShowMain.Text = "Show main window"
        '
        'ToolStripMenuItemExit
        '
        Me.ToolStripMenuItemExit.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.ToolStripMenuItemExit.ForeColor = System.Drawing.Color.Orange
        Me.ToolStripMenuItemExit.Name = "ToolStripMenuItemExit"
        Me.ToolStripMenuItemExit.Size = New System.Drawing.Size(103, 20)
        Me.ToolStripMenuItemExit.Text = "Exit application"
        '
        'cbOnTop
        '
        Me.cbOnTop.AutoSize = True
        Me.cbOnTop.BackColor = System.Drawing.Color.SteelBlue
        Me.cbOnTop.BorderColor = System.Drawing.Color.Transparent
        Me.cbOnTop.BorderThickness = 0
        Me.cbOnTop.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbOnTop.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbOnTop.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbOnTop.ForeColor = System.Drawing.Color.Orange
        Me.cbOnTop.KnobColor = System.Drawing.Color.White
        Me.cbOnTop.Location = New System.Drawing.Point(434, 1)
        Me.cbOnTop.MinimumSize = New System.Drawing.Size(40, 20)
        Me.cbOnTop.Name = "cbOnTop"
        Me.cbOnTop.Size = New System.Drawing.Size(40, 20)
        Me.cbOnTop.TabIndex = 3
        Me.cbOnTop.TrackOffColor = System.Drawing.Color.LightGray
        Me.cbOnTop.TrackOnColor = System.Drawing.Color.SteelBlue
        Me.cbOnTop.UseVisualStyleBackColor = False
        '
        'pbPaypal
        '
        Me.pbPaypal.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbPaypal.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pbPaypal.Image = CType(resources.GetObject("pbPaypal.Image"), System.Drawing.Image)
        Me.pbPaypal.Location = New System.Drawing.Point(649, 0)
        Me.pbPaypal.Name = "pbPaypal"
        Me.pbPaypal.Size = New System.Drawing.Size(150, 23)
        Me.pbPaypal.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pbPaypal.TabIndex = 144
        Me.pbPaypal.TabStop = False
        '
        'lblCallsign
        '
        Me.lblCallsign.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCallsign.AutoSize = True
        Me.lblCallsign.BackColor = System.Drawing.Color.SteelBlue
        Me.lblCallsign.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCallsign.ForeColor = System.Drawing.Color.White
        Me.lblCallsign.Location = New System.Drawing.Point(720, 3)
        Me.lblCallsign.Name = "lblCallsign"
        Me.lblCallsign.Size = New System.Drawing.Size(57, 17)
        Me.lblCallsign.TabIndex = 0
        Me.lblCallsign.Text = "Label1"
        Me.lblCallsign.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.SteelBlue
        Me.Label1.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label1.Location = New System.Drawing.Point(482, 5)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(72, 13)
        Me.Label1.TabIndex = 145
        Me.Label1.Text = "always on top"
        '
        'VoiceKeyerForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(800, 254)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.pbPaypal)
        Me.Controls.Add(Me.lblCallsign)
        Me.Controls.Add(Me.cbOnTop)
        Me.Controls.Add(Me.lblRadioState)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "VoiceKeyerForm"
        Me.Text = "VoicekeyerForm"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        CType(Me.pbPaypal, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents lblRadioState As Label
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents ToolStripMenuItemShowMain As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemExit As ToolStripMenuItem
    Friend WithEvents cbOnTop As ToggleSwitch
    Friend WithEvents pbPaypal As PictureBox
    Friend WithEvents lblCallsign As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents ToolTip1 As ToolTip
End Class
