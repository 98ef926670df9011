Partial Class Form1
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.lvwEListe = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader6 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader7 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader8 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.mnuEinsatzliste = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mniLoeschen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mniEinsatzExport = New System.Windows.Forms.ToolStripMenuItem()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.lvwClients = New System.Windows.Forms.ListView()
        Me.colClID = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colClEinsatz = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colZeitConn = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colZeitUpd = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colIPPort = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.TimerKeepalive = New System.Windows.Forms.Timer(Me.components)
        Me.TimerCheckConnect = New System.Windows.Forms.Timer(Me.components)
        Me.lblStatus1 = New System.Windows.Forms.Label()
        Me.TimerUpstreamConn = New System.Windows.Forms.Timer(Me.components)
        Me.lblFMSServer = New System.Windows.Forms.Label()
        Me.TimerAutoFileCheck = New System.Windows.Forms.Timer(Me.components)
        Me.lblConnectionCount = New System.Windows.Forms.Label()
        Me.lblEMonitorStatus = New System.Windows.Forms.Label()
        Me.lblEMonitor = New System.Windows.Forms.Label()
        Me.TimerMaintenance10min = New System.Windows.Forms.Timer(Me.components)
        Me.lblStatusUpstreamAAF = New System.Windows.Forms.Label()
        Me.lblUpstream = New System.Windows.Forms.Label()
        Me.lblMaster = New System.Windows.Forms.Label()
        Me.lblMasterStatus = New System.Windows.Forms.Label()
        Me.TimerSSLclient = New System.Windows.Forms.Timer(Me.components)
        Me.TimerUpdateListView = New System.Windows.Forms.Timer(Me.components)
        Me.lblFehler = New System.Windows.Forms.Label()
        Me.TimerWDX3Client = New System.Windows.Forms.Timer(Me.components)
        Me.mnuEinsatzliste.SuspendLayout()
        Me.SuspendLayout()
        '
        'lvwEListe
        '
        Me.lvwEListe.AllowColumnReorder = True
        Me.lvwEListe.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lvwEListe.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4, Me.ColumnHeader5, Me.ColumnHeader6, Me.ColumnHeader7, Me.ColumnHeader8})
        Me.lvwEListe.ContextMenuStrip = Me.mnuEinsatzliste
        Me.lvwEListe.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvwEListe.FullRowSelect = True
        Me.lvwEListe.GridLines = True
        Me.lvwEListe.HideSelection = False
        Me.lvwEListe.Location = New System.Drawing.Point(0, 291)
        Me.lvwEListe.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.lvwEListe.MultiSelect = False
        Me.lvwEListe.Name = "lvwEListe"
        Me.lvwEListe.Size = New System.Drawing.Size(1069, 310)
        Me.lvwEListe.TabIndex = 2
        Me.lvwEListe.UseCompatibleStateImageBehavior = False
        Me.lvwEListe.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Stichwort"
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Ort"
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Straße"
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Info"
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = "Einsatzbeginn"
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Text = "Einsatzende"
        '
        'ColumnHeader7
        '
        Me.ColumnHeader7.Text = "ID"
        '
        'ColumnHeader8
        '
        Me.ColumnHeader8.Text = "Berechtigungen"
        '
        'mnuEinsatzliste
        '
        Me.mnuEinsatzliste.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuEinsatzliste.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mniLoeschen, Me.mniEinsatzExport})
        Me.mnuEinsatzliste.Name = "mnuEinsatzliste"
        Me.mnuEinsatzliste.Size = New System.Drawing.Size(249, 68)
        '
        'mniLoeschen
        '
        Me.mniLoeschen.Image = CType(resources.GetObject("mniLoeschen.Image"), System.Drawing.Image)
        Me.mniLoeschen.Name = "mniLoeschen"
        Me.mniLoeschen.Size = New System.Drawing.Size(248, 32)
        Me.mniLoeschen.Text = "Einsatz Löschen"
        '
        'mniEinsatzExport
        '
        Me.mniEinsatzExport.Image = CType(resources.GetObject("mniEinsatzExport.Image"), System.Drawing.Image)
        Me.mniEinsatzExport.Name = "mniEinsatzExport"
        Me.mniEinsatzExport.Size = New System.Drawing.Size(248, 32)
        Me.mniEinsatzExport.Text = "Einsatz Exportieren..."
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 10000
        '
        'lvwClients
        '
        Me.lvwClients.AllowColumnReorder = True
        Me.lvwClients.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwClients.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colClID, Me.colClEinsatz, Me.colZeitConn, Me.colZeitUpd, Me.colIPPort})
        Me.lvwClients.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvwClients.FullRowSelect = True
        Me.lvwClients.GridLines = True
        Me.lvwClients.HideSelection = False
        Me.lvwClients.Location = New System.Drawing.Point(0, 86)
        Me.lvwClients.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.lvwClients.MultiSelect = False
        Me.lvwClients.Name = "lvwClients"
        Me.lvwClients.Size = New System.Drawing.Size(1069, 193)
        Me.lvwClients.TabIndex = 3
        Me.lvwClients.UseCompatibleStateImageBehavior = False
        Me.lvwClients.View = System.Windows.Forms.View.Details
        '
        'colClID
        '
        Me.colClID.Text = "ID"
        '
        'colClEinsatz
        '
        Me.colClEinsatz.Text = "Einsatz"
        Me.colClEinsatz.Width = 150
        '
        'colZeitConn
        '
        Me.colZeitConn.Text = "Verbunden seit"
        Me.colZeitConn.Width = 110
        '
        'colZeitUpd
        '
        Me.colZeitUpd.Text = "Letztes Update"
        Me.colZeitUpd.Width = 110
        '
        'colIPPort
        '
        Me.colIPPort.Text = "IP:Port"
        Me.colIPPort.Width = 110
        '
        'TimerKeepalive
        '
        Me.TimerKeepalive.Enabled = True
        Me.TimerKeepalive.Interval = 55000
        '
        'TimerCheckConnect
        '
        Me.TimerCheckConnect.Enabled = True
        Me.TimerCheckConnect.Interval = 10000
        '
        'lblStatus1
        '
        Me.lblStatus1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus1.Location = New System.Drawing.Point(135, 11)
        Me.lblStatus1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblStatus1.Name = "lblStatus1"
        Me.lblStatus1.Size = New System.Drawing.Size(406, 29)
        Me.lblStatus1.TabIndex = 4
        '
        'TimerUpstreamConn
        '
        Me.TimerUpstreamConn.Interval = 9000
        '
        'lblFMSServer
        '
        Me.lblFMSServer.AutoSize = True
        Me.lblFMSServer.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFMSServer.Location = New System.Drawing.Point(4, 12)
        Me.lblFMSServer.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblFMSServer.Name = "lblFMSServer"
        Me.lblFMSServer.Size = New System.Drawing.Size(122, 22)
        Me.lblFMSServer.TabIndex = 5
        Me.lblFMSServer.Text = "FMS-Server:"
        '
        'TimerAutoFileCheck
        '
        Me.TimerAutoFileCheck.Interval = 3333
        '
        'lblConnectionCount
        '
        Me.lblConnectionCount.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblConnectionCount.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblConnectionCount.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblConnectionCount.Location = New System.Drawing.Point(986, 9)
        Me.lblConnectionCount.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblConnectionCount.Name = "lblConnectionCount"
        Me.lblConnectionCount.Size = New System.Drawing.Size(71, 31)
        Me.lblConnectionCount.TabIndex = 6
        Me.lblConnectionCount.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblEMonitorStatus
        '
        Me.lblEMonitorStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblEMonitorStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEMonitorStatus.Location = New System.Drawing.Point(652, 11)
        Me.lblEMonitorStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblEMonitorStatus.Name = "lblEMonitorStatus"
        Me.lblEMonitorStatus.Size = New System.Drawing.Size(328, 29)
        Me.lblEMonitorStatus.TabIndex = 7
        Me.lblEMonitorStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblEMonitorStatus.Visible = False
        '
        'lblEMonitor
        '
        Me.lblEMonitor.AutoSize = True
        Me.lblEMonitor.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEMonitor.Location = New System.Drawing.Point(550, 12)
        Me.lblEMonitor.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblEMonitor.Name = "lblEMonitor"
        Me.lblEMonitor.Size = New System.Drawing.Size(93, 22)
        Me.lblEMonitor.TabIndex = 8
        Me.lblEMonitor.Text = "eMonitor:"
        Me.lblEMonitor.Visible = False
        '
        'TimerMaintenance10min
        '
        Me.TimerMaintenance10min.Enabled = True
        Me.TimerMaintenance10min.Interval = 600000
        '
        'lblStatusUpstreamAAF
        '
        Me.lblStatusUpstreamAAF.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatusUpstreamAAF.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatusUpstreamAAF.Location = New System.Drawing.Point(135, 49)
        Me.lblStatusUpstreamAAF.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblStatusUpstreamAAF.Name = "lblStatusUpstreamAAF"
        Me.lblStatusUpstreamAAF.Size = New System.Drawing.Size(406, 29)
        Me.lblStatusUpstreamAAF.TabIndex = 9
        Me.lblStatusUpstreamAAF.Visible = False
        '
        'lblUpstream
        '
        Me.lblUpstream.AutoSize = True
        Me.lblUpstream.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUpstream.Location = New System.Drawing.Point(4, 51)
        Me.lblUpstream.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblUpstream.Name = "lblUpstream"
        Me.lblUpstream.Size = New System.Drawing.Size(116, 22)
        Me.lblUpstream.TabIndex = 10
        Me.lblUpstream.Text = "Upstr. FMS:"
        Me.lblUpstream.Visible = False
        '
        'lblMaster
        '
        Me.lblMaster.AutoSize = True
        Me.lblMaster.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMaster.Location = New System.Drawing.Point(550, 51)
        Me.lblMaster.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblMaster.Name = "lblMaster"
        Me.lblMaster.Size = New System.Drawing.Size(76, 22)
        Me.lblMaster.TabIndex = 12
        Me.lblMaster.Text = "Master:"
        Me.lblMaster.Visible = False
        '
        'lblMasterStatus
        '
        Me.lblMasterStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMasterStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblMasterStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMasterStatus.Location = New System.Drawing.Point(652, 49)
        Me.lblMasterStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblMasterStatus.Name = "lblMasterStatus"
        Me.lblMasterStatus.Size = New System.Drawing.Size(309, 29)
        Me.lblMasterStatus.TabIndex = 11
        Me.lblMasterStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblMasterStatus.Visible = False
        '
        'TimerSSLclient
        '
        Me.TimerSSLclient.Interval = 25000
        '
        'TimerUpdateListView
        '
        Me.TimerUpdateListView.Enabled = True
        Me.TimerUpdateListView.Interval = 5000
        '
        'lblFehler
        '
        Me.lblFehler.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFehler.BackColor = System.Drawing.Color.Red
        Me.lblFehler.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblFehler.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFehler.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblFehler.Location = New System.Drawing.Point(638, 7)
        Me.lblFehler.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblFehler.Name = "lblFehler"
        Me.lblFehler.Size = New System.Drawing.Size(342, 71)
        Me.lblFehler.TabIndex = 13
        Me.lblFehler.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblFehler.Visible = False
        '
        'TimerWDX3Client
        '
        Me.TimerWDX3Client.Interval = 10000
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1070, 605)
        Me.Controls.Add(Me.lblFehler)
        Me.Controls.Add(Me.lblMaster)
        Me.Controls.Add(Me.lblMasterStatus)
        Me.Controls.Add(Me.lblUpstream)
        Me.Controls.Add(Me.lblStatusUpstreamAAF)
        Me.Controls.Add(Me.lblEMonitor)
        Me.Controls.Add(Me.lblEMonitorStatus)
        Me.Controls.Add(Me.lblConnectionCount)
        Me.Controls.Add(Me.lblFMSServer)
        Me.Controls.Add(Me.lblStatus1)
        Me.Controls.Add(Me.lvwEListe)
        Me.Controls.Add(Me.lvwClients)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.MinimumSize = New System.Drawing.Size(1083, 56)
        Me.Name = "Form1"
        Me.Text = "Server"
        Me.mnuEinsatzliste.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lvwEListe As ListView
    Friend WithEvents ColumnHeader1 As ColumnHeader
    Friend WithEvents ColumnHeader2 As ColumnHeader
    Friend WithEvents ColumnHeader3 As ColumnHeader
    Friend WithEvents ColumnHeader4 As ColumnHeader
    Friend WithEvents ColumnHeader5 As ColumnHeader
    Friend WithEvents ColumnHeader6 As ColumnHeader
    Friend WithEvents ColumnHeader7 As ColumnHeader
    Friend WithEvents Timer1 As Timer
    Friend WithEvents lvwClients As ListView
    Friend WithEvents colClID As ColumnHeader
    Friend WithEvents colClEinsatz As ColumnHeader
    Friend WithEvents colZeitConn As ColumnHeader
    Friend WithEvents colZeitUpd As ColumnHeader
    Friend WithEvents colIPPort As ColumnHeader
    Friend WithEvents TimerKeepalive As Timer
    Friend WithEvents mnuEinsatzliste As ContextMenuStrip
    Friend WithEvents mniLoeschen As ToolStripMenuItem
    Friend WithEvents mniEinsatzExport As ToolStripMenuItem
    Friend WithEvents TimerCheckConnect As Timer
    Friend WithEvents lblStatus1 As Label
    Friend WithEvents TimerUpstreamConn As Timer
    Friend WithEvents lblFMSServer As Label
    Friend WithEvents TimerAutoFileCheck As Timer
    Friend WithEvents lblConnectionCount As Label
    Friend WithEvents lblEMonitorStatus As Label
    Friend WithEvents lblEMonitor As Label
End Class
