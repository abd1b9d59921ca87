Partial Class MainForm
    Inherits System.Windows.Forms.Form

    Private LstRecords As ListView
    Friend WithEvents MenuStrip As MenuStrip
    Friend WithEvents FileMenu As ToolStripMenuItem
    Friend WithEvents OpenItem As ToolStripMenuItem
    Friend WithEvents ExitItem As ToolStripMenuItem
    Friend WithEvents ViewMenu As ToolStripMenuItem
    Friend WithEvents RefreshItem As ToolStripMenuItem
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents StatusLabel As ToolStripStatusLabel
    Friend WithEvents MagicLabel As ToolStripStatusLabel
    Friend WithEvents RecordCountLabel As ToolStripStatusLabel
    Friend WithEvents LockedLabel As ToolStripStatusLabel
    Friend WithEvents StatsUnitsLabel As ToolStripStatusLabel

    Private Sub InitializeComponent()
        LstRecords = New ListView()
        MenuStrip = New MenuStrip()
        FileMenu = New ToolStripMenuItem()
        OpenItem = New ToolStripMenuItem()
        ExitItem = New ToolStripMenuItem()
        ViewMenu = New ToolStripMenuItem()
        RefreshItem = New ToolStripMenuItem()
        StatusStrip1 = New StatusStrip()
        StatusLabel = New ToolStripStatusLabel()
        MagicLabel = New ToolStripStatusLabel()
        RecordCountLabel = New ToolStripStatusLabel()
        LockedLabel = New ToolStripStatusLabel()
        StatsUnitsLabel = New ToolStripStatusLabel()
        MenuStrip.SuspendLayout()
        StatusStrip1.SuspendLayout()
        SuspendLayout()
        ' 
        ' lstRecords
        ' 
        LstRecords.Dock = DockStyle.Fill
        LstRecords.FullRowSelect = True
        LstRecords.GridLines = True
        LstRecords.Location = New Point(0, 28)
        LstRecords.MultiSelect = False
        LstRecords.Name = "lstRecords"
        LstRecords.Size = New Size(982, 525)
        LstRecords.TabIndex = 2
        LstRecords.UseCompatibleStateImageBehavior = False
        LstRecords.View = View.Details
        ' 
        ' menuStrip
        ' 
        MenuStrip.ImageScalingSize = New Size(20, 20)
        MenuStrip.Items.AddRange(New ToolStripItem() {FileMenu, ViewMenu})
        MenuStrip.Location = New Point(0, 0)
        MenuStrip.Name = "menuStrip"
        MenuStrip.Size = New Size(982, 28)
        MenuStrip.TabIndex = 3
        ' 
        ' fileMenu
        ' 
        FileMenu.DropDownItems.AddRange(New ToolStripItem() {OpenItem, ExitItem})
        FileMenu.Name = "fileMenu"
        FileMenu.Size = New Size(46, 24)
        FileMenu.Text = "File"
        ' 
        ' openItem
        ' 
        OpenItem.Name = "openItem"
        OpenItem.ShortcutKeys = Keys.Control Or Keys.O
        OpenItem.Size = New Size(190, 26)
        OpenItem.Text = "&Open..."
        ' 
        ' exitItem
        ' 
        ExitItem.Name = "exitItem"
        ExitItem.Size = New Size(190, 26)
        ExitItem.Text = "Exit"
        ' 
        ' viewMenu
        ' 
        ViewMenu.DropDownItems.AddRange(New ToolStripItem() {RefreshItem})
        ViewMenu.Name = "viewMenu"
        ViewMenu.Size = New Size(55, 24)
        ViewMenu.Text = "View"
        ' 
        ' refreshItem
        ' 
        RefreshItem.Name = "refreshItem"
        RefreshItem.ShortcutKeys = Keys.F5
        RefreshItem.Size = New Size(165, 26)
        RefreshItem.Text = "Refresh"
        ' 
        ' StatusStrip1
        ' 
        StatusStrip1.ImageScalingSize = New Size(20, 20)
        StatusStrip1.Items.AddRange(New ToolStripItem() {StatusLabel, MagicLabel, RecordCountLabel, LockedLabel, StatsUnitsLabel})
        StatusStrip1.Location = New Point(0, 527)
        StatusStrip1.Name = "StatusStrip1"
        StatusStrip1.Size = New Size(982, 26)
        StatusStrip1.TabIndex = 4
        StatusStrip1.Text = "StatusStrip1"
        ' 
        ' StatusLabel
        ' 
        StatusLabel.Name = "StatusLabel"
        StatusLabel.Size = New Size(0, 20)
        ' 
        ' MagicLabel
        ' 
        MagicLabel.Name = "MagicLabel"
        MagicLabel.Size = New Size(153, 20)
        MagicLabel.Text = "ToolStripStatusLabel2"
        ' 
        ' RecordCountLabel
        ' 
        RecordCountLabel.Name = "RecordCountLabel"
        RecordCountLabel.Size = New Size(153, 20)
        RecordCountLabel.Text = "ToolStripStatusLabel3"
        ' 
        ' LockedLabel
        ' 
        LockedLabel.Name = "LockedLabel"
        LockedLabel.Size = New Size(153, 20)
        LockedLabel.Text = "ToolStripStatusLabel1"
        ' 
        ' StatsUnitsLabel
        ' 
        StatsUnitsLabel.Name = "StatsUnitsLabel"
        StatsUnitsLabel.Size = New Size(153, 20)
        StatsUnitsLabel.Text = "ToolStripStatusLabel4"
        ' 
        ' MainForm
        ' 
        AllowDrop = True
        ClientSize = New Size(982, 553)
        Controls.Add(StatusStrip1)
        Controls.Add(LstRecords)
        Controls.Add(MenuStrip)
        MainMenuStrip = MenuStrip
        Name = "MainForm"
        StartPosition = FormStartPosition.CenterScreen
        Text = "distributed.net Buffer Viewer"
        MenuStrip.ResumeLayout(False)
        MenuStrip.PerformLayout()
        StatusStrip1.ResumeLayout(False)
        StatusStrip1.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
