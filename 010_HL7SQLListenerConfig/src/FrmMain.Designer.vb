<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim TreeNode1 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Service Instance 1")
        Dim TreeNode2 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Service Instance 2")
        Dim TreeNode3 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Service Instance 3")
        Dim TreeNode4 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Service Instance 4")
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.LicenseFolderLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ListenerFolderLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuActivate = New System.Windows.Forms.ToolStripMenuItem()
        Me.NewListenerProfileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GlobalSettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenListenerMonitorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MultiProfileToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.DownloadTheUltraPortRouterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Router32BitInstallationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Router64BitInstallationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DownloadTheFreeRouterSimulatorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Simulator32BitInstallationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Simulator64BitInstallationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.OpenTheInstallationFolderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenTheSystemLogsFolderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.OpenMSWindowsServicesToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenComputerManagementToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.OpenTheTaskManagerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenOnlineHelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EULAEndUserLicenseAgreementToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblNoProfiles = New System.Windows.Forms.TextBox()
        Me.DG1 = New System.Windows.Forms.DataGridView()
        Me.btnEdit = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.colProfileName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colShortName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPortNumber = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colIsEnabled = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colThrottle = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colServiceInstance = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDataFolder = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnDelete = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.colFileExtension = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colProfileID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.btnRemoveServices = New System.Windows.Forms.Button()
        Me.btnInstallServices = New System.Windows.Forms.Button()
        Me.btnRefreshServices = New System.Windows.Forms.Button()
        Me.TVServices = New System.Windows.Forms.TreeView()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.btnStartService = New System.Windows.Forms.Button()
        Me.btnStopService = New System.Windows.Forms.Button()
        Me.btnRunlocally = New System.Windows.Forms.Button()
        Me.btnOpenServices = New System.Windows.Forms.Button()
        Me.btnOpenComputerManager = New System.Windows.Forms.Button()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripButtonGlobalSettings = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton5 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripDropDownButton1 = New System.Windows.Forms.ToolStripDropDownButton()
        Me.StartServicesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StopServicesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RunLocallyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripButton2 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripLabel1 = New System.Windows.Forms.ToolStripLabel()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripLabel2 = New System.Windows.Forms.ToolStripLabel()
        Me.ToolStripLblDEMO = New System.Windows.Forms.ToolStripLabel()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripButton4 = New System.Windows.Forms.ToolStripButton()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.StatusStrip1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.DG1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage2.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LicenseFolderLabel, Me.ListenerFolderLabel})
        Me.StatusStrip1.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 488)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Padding = New System.Windows.Forms.Padding(1, 0, 16, 0)
        Me.StatusStrip1.Size = New System.Drawing.Size(714, 18)
        Me.StatusStrip1.TabIndex = 4
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'LicenseFolderLabel
        '
        Me.LicenseFolderLabel.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LicenseFolderLabel.ForeColor = System.Drawing.Color.Black
        Me.LicenseFolderLabel.Name = "LicenseFolderLabel"
        Me.LicenseFolderLabel.Size = New System.Drawing.Size(101, 13)
        Me.LicenseFolderLabel.Text = "Installation Folder"
        '
        'ListenerFolderLabel
        '
        Me.ListenerFolderLabel.AutoToolTip = True
        Me.ListenerFolderLabel.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ListenerFolderLabel.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListenerFolderLabel.ForeColor = System.Drawing.Color.Blue
        Me.ListenerFolderLabel.Name = "ListenerFolderLabel"
        Me.ListenerFolderLabel.Size = New System.Drawing.Size(79, 13)
        Me.ListenerFolderLabel.Text = "<Not Found>"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.ToolsToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(714, 24)
        Me.MenuStrip1.TabIndex = 6
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuActivate, Me.NewListenerProfileToolStripMenuItem, Me.GlobalSettingsToolStripMenuItem, Me.ToolStripSeparator2, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "&File"
        '
        'ToolStripMenuActivate
        '
        Me.ToolStripMenuActivate.Image = My.Resources.Resources.IMAGELIST_FOLDERPLUS
        Me.ToolStripMenuActivate.Name = "ToolStripMenuActivate"
        Me.ToolStripMenuActivate.Size = New System.Drawing.Size(189, 22)
        Me.ToolStripMenuActivate.Text = "Activate Your Product"
        Me.ToolStripMenuActivate.Visible = False
        '
        'NewListenerProfileToolStripMenuItem
        '
        Me.NewListenerProfileToolStripMenuItem.Image = My.Resources.Resources.IMAGELIST_FOLDERPLUS
        Me.NewListenerProfileToolStripMenuItem.Name = "NewListenerProfileToolStripMenuItem"
        Me.NewListenerProfileToolStripMenuItem.Size = New System.Drawing.Size(189, 22)
        Me.NewListenerProfileToolStripMenuItem.Text = "New Listener Profile"
        '
        'GlobalSettingsToolStripMenuItem
        '
        Me.GlobalSettingsToolStripMenuItem.Image = My.Resources.Resources.BlueGlobe32
        Me.GlobalSettingsToolStripMenuItem.Name = "GlobalSettingsToolStripMenuItem"
        Me.GlobalSettingsToolStripMenuItem.Size = New System.Drawing.Size(189, 22)
        Me.GlobalSettingsToolStripMenuItem.Text = "Global Settings"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(186, 6)
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Image = My.Resources.Resources.Exit32
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(189, 22)
        Me.ExitToolStripMenuItem.Text = "E&xit"
        '
        'ToolsToolStripMenuItem
        '
        Me.ToolsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenListenerMonitorToolStripMenuItem, Me.MultiProfileToolsToolStripMenuItem, Me.ToolStripSeparator5, Me.DownloadTheUltraPortRouterToolStripMenuItem, Me.DownloadTheFreeRouterSimulatorToolStripMenuItem, Me.ToolStripSeparator8, Me.OpenTheInstallationFolderToolStripMenuItem, Me.OpenTheSystemLogsFolderToolStripMenuItem, Me.ToolStripSeparator3, Me.OpenMSWindowsServicesToolStripMenuItem1, Me.OpenComputerManagementToolStripMenuItem, Me.ToolStripSeparator9, Me.OpenTheTaskManagerToolStripMenuItem})
        Me.ToolsToolStripMenuItem.Name = "ToolsToolStripMenuItem"
        Me.ToolsToolStripMenuItem.Size = New System.Drawing.Size(46, 20)
        Me.ToolsToolStripMenuItem.Text = "&Tools"
        '
        'OpenListenerMonitorToolStripMenuItem
        '
        Me.OpenListenerMonitorToolStripMenuItem.Image = My.Resources.Resources.Monitor1C32
        Me.OpenListenerMonitorToolStripMenuItem.Name = "OpenListenerMonitorToolStripMenuItem"
        Me.OpenListenerMonitorToolStripMenuItem.Size = New System.Drawing.Size(327, 22)
        Me.OpenListenerMonitorToolStripMenuItem.Text = "Open Listener Monitor"
        '
        'MultiProfileToolsToolStripMenuItem
        '
        Me.MultiProfileToolsToolStripMenuItem.Image = My.Resources.Resources.IMAGELIST_MAGICWAND
        Me.MultiProfileToolsToolStripMenuItem.Name = "MultiProfileToolsToolStripMenuItem"
        Me.MultiProfileToolsToolStripMenuItem.Size = New System.Drawing.Size(327, 22)
        Me.MultiProfileToolsToolStripMenuItem.Text = "Multi-Profile Tools"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(324, 6)
        '
        'DownloadTheUltraPortRouterToolStripMenuItem
        '
        Me.DownloadTheUltraPortRouterToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Router32BitInstallationToolStripMenuItem, Me.Router64BitInstallationToolStripMenuItem})
        Me.DownloadTheUltraPortRouterToolStripMenuItem.Image = My.Resources.Resources.Antenna132
        Me.DownloadTheUltraPortRouterToolStripMenuItem.Name = "DownloadTheUltraPortRouterToolStripMenuItem"
        Me.DownloadTheUltraPortRouterToolStripMenuItem.Size = New System.Drawing.Size(327, 22)
        Me.DownloadTheUltraPortRouterToolStripMenuItem.Text = "Download the UltraPort HL7 TCP/IP Router"
        Me.DownloadTheUltraPortRouterToolStripMenuItem.Visible = False
        '
        'Router32BitInstallationToolStripMenuItem
        '
        Me.Router32BitInstallationToolStripMenuItem.Image = My.Resources.Resources.DownloadGreen48
        Me.Router32BitInstallationToolStripMenuItem.Name = "Router32BitInstallationToolStripMenuItem"
        Me.Router32BitInstallationToolStripMenuItem.Size = New System.Drawing.Size(166, 22)
        Me.Router32BitInstallationToolStripMenuItem.Text = "32-Bit Installation"
        '
        'Router64BitInstallationToolStripMenuItem
        '
        Me.Router64BitInstallationToolStripMenuItem.Image = My.Resources.Resources.DownloadBlue48
        Me.Router64BitInstallationToolStripMenuItem.Name = "Router64BitInstallationToolStripMenuItem"
        Me.Router64BitInstallationToolStripMenuItem.Size = New System.Drawing.Size(166, 22)
        Me.Router64BitInstallationToolStripMenuItem.Text = "64-Bit Installation"
        '
        'DownloadTheFreeRouterSimulatorToolStripMenuItem
        '
        Me.DownloadTheFreeRouterSimulatorToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Simulator32BitInstallationToolStripMenuItem, Me.Simulator64BitInstallationToolStripMenuItem})
        Me.DownloadTheFreeRouterSimulatorToolStripMenuItem.Image = My.Resources.Resources.RouterSim48
        Me.DownloadTheFreeRouterSimulatorToolStripMenuItem.Name = "DownloadTheFreeRouterSimulatorToolStripMenuItem"
        Me.DownloadTheFreeRouterSimulatorToolStripMenuItem.Size = New System.Drawing.Size(327, 22)
        Me.DownloadTheFreeRouterSimulatorToolStripMenuItem.Text = "Download the Free HL7 TCP/IP Router Simulator"
        '
        'Simulator32BitInstallationToolStripMenuItem
        '
        Me.Simulator32BitInstallationToolStripMenuItem.Image = My.Resources.Resources.DownloadGreen48
        Me.Simulator32BitInstallationToolStripMenuItem.Name = "Simulator32BitInstallationToolStripMenuItem"
        Me.Simulator32BitInstallationToolStripMenuItem.Size = New System.Drawing.Size(166, 22)
        Me.Simulator32BitInstallationToolStripMenuItem.Text = "32-Bit Installation"
        '
        'Simulator64BitInstallationToolStripMenuItem
        '
        Me.Simulator64BitInstallationToolStripMenuItem.Image = My.Resources.Resources.DownloadBlue48
        Me.Simulator64BitInstallationToolStripMenuItem.Name = "Simulator64BitInstallationToolStripMenuItem"
        Me.Simulator64BitInstallationToolStripMenuItem.Size = New System.Drawing.Size(166, 22)
        Me.Simulator64BitInstallationToolStripMenuItem.Text = "64-Bit Installation"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(324, 6)
        '
        'OpenTheInstallationFolderToolStripMenuItem
        '
        Me.OpenTheInstallationFolderToolStripMenuItem.Image = My.Resources.Resources.IMAGELIST_OPENFOLDER
        Me.OpenTheInstallationFolderToolStripMenuItem.Name = "OpenTheInstallationFolderToolStripMenuItem"
        Me.OpenTheInstallationFolderToolStripMenuItem.Size = New System.Drawing.Size(327, 22)
        Me.OpenTheInstallationFolderToolStripMenuItem.Text = "Open the Installation Folder"
        '
        'OpenTheSystemLogsFolderToolStripMenuItem
        '
        Me.OpenTheSystemLogsFolderToolStripMenuItem.Image = My.Resources.Resources.IMAGELIST_OPENFOLDER
        Me.OpenTheSystemLogsFolderToolStripMenuItem.Name = "OpenTheSystemLogsFolderToolStripMenuItem"
        Me.OpenTheSystemLogsFolderToolStripMenuItem.Size = New System.Drawing.Size(327, 22)
        Me.OpenTheSystemLogsFolderToolStripMenuItem.Text = "Open the System Logs Folder"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(324, 6)
        '
        'OpenMSWindowsServicesToolStripMenuItem1
        '
        Me.OpenMSWindowsServicesToolStripMenuItem1.Image = My.Resources.Resources.IMAGELIST_UTILITYDOC
        Me.OpenMSWindowsServicesToolStripMenuItem1.Name = "OpenMSWindowsServicesToolStripMenuItem1"
        Me.OpenMSWindowsServicesToolStripMenuItem1.Size = New System.Drawing.Size(327, 22)
        Me.OpenMSWindowsServicesToolStripMenuItem1.Text = "Open MS Windows Services"
        '
        'OpenComputerManagementToolStripMenuItem
        '
        Me.OpenComputerManagementToolStripMenuItem.Image = My.Resources.Resources.IMAGELIST_UTILITYDOC
        Me.OpenComputerManagementToolStripMenuItem.Name = "OpenComputerManagementToolStripMenuItem"
        Me.OpenComputerManagementToolStripMenuItem.Size = New System.Drawing.Size(327, 22)
        Me.OpenComputerManagementToolStripMenuItem.Text = "Open Computer Management"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(324, 6)
        '
        'OpenTheTaskManagerToolStripMenuItem
        '
        Me.OpenTheTaskManagerToolStripMenuItem.Image = My.Resources.Resources.IMAGELIST_UTILITYDOC
        Me.OpenTheTaskManagerToolStripMenuItem.Name = "OpenTheTaskManagerToolStripMenuItem"
        Me.OpenTheTaskManagerToolStripMenuItem.Size = New System.Drawing.Size(327, 22)
        Me.OpenTheTaskManagerToolStripMenuItem.Text = "Open the Task Manager"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenOnlineHelpToolStripMenuItem, Me.ToolStripSeparator11, Me.AboutToolStripMenuItem, Me.EULAEndUserLicenseAgreementToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem.Text = "&Help"
        '
        'OpenOnlineHelpToolStripMenuItem
        '
        Me.OpenOnlineHelpToolStripMenuItem.Image = My.Resources.Resources.IMAGELIST_HELP
        Me.OpenOnlineHelpToolStripMenuItem.Name = "OpenOnlineHelpToolStripMenuItem"
        Me.OpenOnlineHelpToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.OpenOnlineHelpToolStripMenuItem.Text = "Open Online Help"
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        Me.ToolStripSeparator11.Size = New System.Drawing.Size(260, 6)
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Image = My.Resources.Resources.IMAGELIST_INFO
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'EULAEndUserLicenseAgreementToolStripMenuItem
        '
        Me.EULAEndUserLicenseAgreementToolStripMenuItem.Image = My.Resources.Resources.IMAGELIST_UTILITYDOC
        Me.EULAEndUserLicenseAgreementToolStripMenuItem.Name = "EULAEndUserLicenseAgreementToolStripMenuItem"
        Me.EULAEndUserLicenseAgreementToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.EULAEndUserLicenseAgreementToolStripMenuItem.Text = "EULA (End User License Agreement)"
        Me.EULAEndUserLicenseAgreementToolStripMenuItem.Visible = False
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Font = New System.Drawing.Font("Segoe UI Semibold", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabControl1.Location = New System.Drawing.Point(0, 49)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(714, 439)
        Me.TabControl1.TabIndex = 7
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Panel1)
        Me.TabPage1.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabPage1.ImageIndex = 3
        Me.TabPage1.Location = New System.Drawing.Point(4, 30)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(706, 405)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "SQL Engine Listener Profiles"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.lblNoProfiles)
        Me.Panel1.Controls.Add(Me.DG1)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(3, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(700, 399)
        Me.Panel1.TabIndex = 1
        '
        'lblNoProfiles
        '
        Me.lblNoProfiles.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblNoProfiles.Font = New System.Drawing.Font("Tahoma", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNoProfiles.Location = New System.Drawing.Point(40, 287)
        Me.lblNoProfiles.Multiline = True
        Me.lblNoProfiles.Name = "lblNoProfiles"
        Me.lblNoProfiles.ReadOnly = True
        Me.lblNoProfiles.Size = New System.Drawing.Size(557, 36)
        Me.lblNoProfiles.TabIndex = 4
        Me.lblNoProfiles.TabStop = False
        Me.lblNoProfiles.Text = "You have no UltraPort SQL Schema Engine TCP/IP Listener profiles created. Click t" &
    "he 'New' button on the toolbar OR select 'File -> New Listener Profile' from the" &
    " Menu."
        Me.lblNoProfiles.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.lblNoProfiles.Visible = False
        '
        'DG1
        '
        Me.DG1.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DG1.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.DG1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DG1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.btnEdit, Me.colProfileName, Me.colShortName, Me.colPortNumber, Me.colIsEnabled, Me.colThrottle, Me.colServiceInstance, Me.colDataFolder, Me.btnDelete, Me.colFileExtension, Me.colProfileID})
        Me.DG1.Location = New System.Drawing.Point(0, 0)
        Me.DG1.MultiSelect = False
        Me.DG1.Name = "DG1"
        Me.DG1.ReadOnly = True
        Me.DG1.RowHeadersVisible = False
        Me.DG1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DG1.Size = New System.Drawing.Size(690, 254)
        Me.DG1.TabIndex = 0
        Me.DG1.Visible = False
        '
        'btnEdit
        '
        Me.btnEdit.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.btnEdit.Frozen = True
        Me.btnEdit.HeaderText = "Edit"
        Me.btnEdit.MinimumWidth = 55
        Me.btnEdit.Name = "btnEdit"
        Me.btnEdit.ReadOnly = True
        Me.btnEdit.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.btnEdit.Text = "Edit"
        Me.btnEdit.ToolTipText = "Edit the Listener Profile"
        Me.btnEdit.UseColumnTextForButtonValue = True
        Me.btnEdit.Width = 55
        '
        'colProfileName
        '
        Me.colProfileName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colProfileName.DataPropertyName = "PROFILENAME"
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colProfileName.DefaultCellStyle = DataGridViewCellStyle2
        Me.colProfileName.Frozen = True
        Me.colProfileName.HeaderText = "Profile Name"
        Me.colProfileName.MinimumWidth = 55
        Me.colProfileName.Name = "colProfileName"
        Me.colProfileName.ReadOnly = True
        Me.colProfileName.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colProfileName.ToolTipText = "Profile Name"
        Me.colProfileName.Width = 109
        '
        'colShortName
        '
        Me.colShortName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colShortName.DataPropertyName = "SHORTNAME"
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colShortName.DefaultCellStyle = DataGridViewCellStyle3
        Me.colShortName.Frozen = True
        Me.colShortName.HeaderText = "ID"
        Me.colShortName.MinimumWidth = 40
        Me.colShortName.Name = "colShortName"
        Me.colShortName.ReadOnly = True
        Me.colShortName.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colShortName.ToolTipText = "Profile ID (Short Name)"
        Me.colShortName.Width = 45
        '
        'colPortNumber
        '
        Me.colPortNumber.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colPortNumber.DataPropertyName = "PORTNUMBER"
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colPortNumber.DefaultCellStyle = DataGridViewCellStyle4
        Me.colPortNumber.Frozen = True
        Me.colPortNumber.HeaderText = "Port#"
        Me.colPortNumber.Name = "colPortNumber"
        Me.colPortNumber.ReadOnly = True
        Me.colPortNumber.Width = 65
        '
        'colIsEnabled
        '
        Me.colIsEnabled.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.colIsEnabled.DataPropertyName = "ISENABLED"
        Me.colIsEnabled.HeaderText = "Enabled"
        Me.colIsEnabled.Name = "colIsEnabled"
        Me.colIsEnabled.ReadOnly = True
        Me.colIsEnabled.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colIsEnabled.Width = 61
        '
        'colThrottle
        '
        Me.colThrottle.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.colThrottle.DataPropertyName = "THROTTLE"
        Me.colThrottle.HeaderText = "Throttle"
        Me.colThrottle.Name = "colThrottle"
        Me.colThrottle.ReadOnly = True
        Me.colThrottle.ToolTipText = "Profile uses a message throttle"
        Me.colThrottle.Width = 59
        '
        'colServiceInstance
        '
        Me.colServiceInstance.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colServiceInstance.DataPropertyName = "SERVICEINSTANCE"
        Me.colServiceInstance.HeaderText = "Svc"
        Me.colServiceInstance.MinimumWidth = 35
        Me.colServiceInstance.Name = "colServiceInstance"
        Me.colServiceInstance.ReadOnly = True
        Me.colServiceInstance.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colServiceInstance.ToolTipText = "Which Service Instance the Profile Runs In"
        Me.colServiceInstance.Width = 52
        '
        'colDataFolder
        '
        Me.colDataFolder.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colDataFolder.DataPropertyName = "DATAFOLDER"
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colDataFolder.DefaultCellStyle = DataGridViewCellStyle5
        Me.colDataFolder.HeaderText = "API Key File"
        Me.colDataFolder.MinimumWidth = 65
        Me.colDataFolder.Name = "colDataFolder"
        Me.colDataFolder.ReadOnly = True
        Me.colDataFolder.ToolTipText = "API Key File"
        '
        'btnDelete
        '
        Me.btnDelete.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.btnDelete.HeaderText = "Delete"
        Me.btnDelete.MinimumWidth = 55
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.ReadOnly = True
        Me.btnDelete.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.btnDelete.Text = "Delete"
        Me.btnDelete.ToolTipText = "Delete the selected profile"
        Me.btnDelete.UseColumnTextForButtonValue = True
        Me.btnDelete.Width = 55
        '
        'colFileExtension
        '
        Me.colFileExtension.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colFileExtension.DataPropertyName = "FILEEXTENSION"
        Me.colFileExtension.HeaderText = "Ext"
        Me.colFileExtension.MinimumWidth = 40
        Me.colFileExtension.Name = "colFileExtension"
        Me.colFileExtension.ReadOnly = True
        Me.colFileExtension.ToolTipText = "File Extension created by the listener"
        Me.colFileExtension.Visible = False
        '
        'colProfileID
        '
        Me.colProfileID.DataPropertyName = "PROFILEID"
        Me.colProfileID.HeaderText = "Profile GUID"
        Me.colProfileID.Name = "colProfileID"
        Me.colProfileID.ReadOnly = True
        Me.colProfileID.Visible = False
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.SplitContainer1)
        Me.TabPage2.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabPage2.ImageIndex = 4
        Me.TabPage2.Location = New System.Drawing.Point(4, 30)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(706, 405)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Windows Service Status"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.BackColor = System.Drawing.Color.Blue
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.SplitContainer2)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.BackColor = System.Drawing.Color.White
        Me.SplitContainer1.Panel2.Controls.Add(Me.TableLayoutPanel1)
        Me.SplitContainer1.Size = New System.Drawing.Size(700, 399)
        Me.SplitContainer1.SplitterDistance = 282
        Me.SplitContainer1.TabIndex = 0
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.IsSplitterFixed = True
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.BackColor = System.Drawing.Color.White
        Me.SplitContainer2.Panel1.Controls.Add(Me.btnRemoveServices)
        Me.SplitContainer2.Panel1.Controls.Add(Me.btnInstallServices)
        Me.SplitContainer2.Panel1.Controls.Add(Me.btnRefreshServices)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.TVServices)
        Me.SplitContainer2.Size = New System.Drawing.Size(700, 282)
        Me.SplitContainer2.SplitterDistance = 227
        Me.SplitContainer2.TabIndex = 0
        '
        'btnRemoveServices
        '
        Me.btnRemoveServices.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRemoveServices.AutoEllipsis = True
        Me.btnRemoveServices.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRemoveServices.Location = New System.Drawing.Point(5, 171)
        Me.btnRemoveServices.Name = "btnRemoveServices"
        Me.btnRemoveServices.Size = New System.Drawing.Size(217, 58)
        Me.btnRemoveServices.TabIndex = 2
        Me.btnRemoveServices.Text = "Remove All Windows Services"
        Me.btnRemoveServices.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.ToolTip1.SetToolTip(Me.btnRemoveServices, "Uninstalls All Listener Services")
        Me.btnRemoveServices.UseVisualStyleBackColor = True
        '
        'btnInstallServices
        '
        Me.btnInstallServices.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnInstallServices.AutoEllipsis = True
        Me.btnInstallServices.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnInstallServices.Location = New System.Drawing.Point(5, 90)
        Me.btnInstallServices.Name = "btnInstallServices"
        Me.btnInstallServices.Size = New System.Drawing.Size(217, 58)
        Me.btnInstallServices.TabIndex = 1
        Me.btnInstallServices.Text = "Install Windows Services"
        Me.btnInstallServices.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.ToolTip1.SetToolTip(Me.btnInstallServices, "Install Applicable Windows Services ")
        Me.btnInstallServices.UseVisualStyleBackColor = True
        '
        'btnRefreshServices
        '
        Me.btnRefreshServices.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRefreshServices.AutoEllipsis = True
        Me.btnRefreshServices.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRefreshServices.Image = My.Resources.Resources.IMAGELIST_RELOAD
        Me.btnRefreshServices.Location = New System.Drawing.Point(5, 13)
        Me.btnRefreshServices.Name = "btnRefreshServices"
        Me.btnRefreshServices.Size = New System.Drawing.Size(217, 58)
        Me.btnRefreshServices.TabIndex = 0
        Me.btnRefreshServices.Text = "Refresh Services Status"
        Me.btnRefreshServices.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.ToolTip1.SetToolTip(Me.btnRefreshServices, "Refresh the status of Listener Windows Service(s)")
        Me.btnRefreshServices.UseVisualStyleBackColor = True
        '
        'TVServices
        '
        Me.TVServices.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(239, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.TVServices.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TVServices.ImageKey = "SERVICE"
        Me.TVServices.Location = New System.Drawing.Point(0, 0)
        Me.TVServices.Name = "TVServices"
        TreeNode1.ImageKey = "SERVICE"
        TreeNode1.Name = "SERVICE1"
        TreeNode1.SelectedImageKey = "SERVICE"
        TreeNode1.Text = "Service Instance 1"
        TreeNode2.ImageKey = "SERVICE"
        TreeNode2.Name = "SERVICE2"
        TreeNode2.SelectedImageKey = "SERVICE"
        TreeNode2.Text = "Service Instance 2"
        TreeNode3.ImageKey = "SERVICE"
        TreeNode3.Name = "SERVICE3"
        TreeNode3.SelectedImageKey = "SERVICE"
        TreeNode3.Text = "Service Instance 3"
        TreeNode4.ImageKey = "SERVICE"
        TreeNode4.Name = "SERVICE4"
        TreeNode4.SelectedImageKey = "SERVICE"
        TreeNode4.Text = "Service Instance 4"
        Me.TVServices.Nodes.AddRange(New System.Windows.Forms.TreeNode() {TreeNode1, TreeNode2, TreeNode3, TreeNode4})
        Me.TVServices.Size = New System.Drawing.Size(469, 282)
        Me.TVServices.TabIndex = 0
        Me.TVServices.TabStop = False
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.btnStartService, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnStopService, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnRunlocally, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnOpenServices, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.btnOpenComputerManager, 2, 1)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(11, 17)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(678, 78)
        Me.TableLayoutPanel1.TabIndex = 30
        '
        'btnStartService
        '
        Me.btnStartService.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnStartService.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnStartService.Image = My.Resources.Resources.PlayHS
        Me.btnStartService.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnStartService.Location = New System.Drawing.Point(3, 3)
        Me.btnStartService.Name = "btnStartService"
        Me.btnStartService.Size = New System.Drawing.Size(163, 30)
        Me.btnStartService.TabIndex = 9
        Me.btnStartService.TabStop = False
        Me.btnStartService.Text = "Start Service(s)"
        Me.btnStartService.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnStartService.UseVisualStyleBackColor = True
        '
        'btnStopService
        '
        Me.btnStopService.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnStopService.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnStopService.Image = My.Resources.Resources.StopHS
        Me.btnStopService.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnStopService.Location = New System.Drawing.Point(172, 3)
        Me.btnStopService.Name = "btnStopService"
        Me.btnStopService.Size = New System.Drawing.Size(163, 30)
        Me.btnStopService.TabIndex = 19
        Me.btnStopService.TabStop = False
        Me.btnStopService.Text = "Stop Service(s)"
        Me.btnStopService.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnStopService.UseVisualStyleBackColor = True
        '
        'btnRunlocally
        '
        Me.btnRunlocally.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRunlocally.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRunlocally.Image = My.Resources.Resources.IMAGELIST_LIGHTNING
        Me.btnRunlocally.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnRunlocally.Location = New System.Drawing.Point(341, 3)
        Me.btnRunlocally.Name = "btnRunlocally"
        Me.btnRunlocally.Size = New System.Drawing.Size(334, 30)
        Me.btnRunlocally.TabIndex = 20
        Me.btnRunlocally.TabStop = False
        Me.btnRunlocally.Text = "Run Listener Profiles Locally"
        Me.btnRunlocally.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnRunlocally.UseVisualStyleBackColor = True
        '
        'btnOpenServices
        '
        Me.btnOpenServices.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.SetColumnSpan(Me.btnOpenServices, 2)
        Me.btnOpenServices.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOpenServices.Image = My.Resources.Resources.IMAGELIST_UTILITYDOC
        Me.btnOpenServices.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnOpenServices.Location = New System.Drawing.Point(3, 39)
        Me.btnOpenServices.Name = "btnOpenServices"
        Me.btnOpenServices.Size = New System.Drawing.Size(332, 30)
        Me.btnOpenServices.TabIndex = 21
        Me.btnOpenServices.TabStop = False
        Me.btnOpenServices.Text = "Open Windows Services"
        Me.btnOpenServices.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnOpenServices.UseVisualStyleBackColor = True
        '
        'btnOpenComputerManager
        '
        Me.btnOpenComputerManager.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOpenComputerManager.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOpenComputerManager.Image = My.Resources.Resources.IMAGELIST_UTILITYDOC
        Me.btnOpenComputerManager.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnOpenComputerManager.Location = New System.Drawing.Point(341, 39)
        Me.btnOpenComputerManager.Name = "btnOpenComputerManager"
        Me.btnOpenComputerManager.Size = New System.Drawing.Size(334, 30)
        Me.btnOpenComputerManager.TabIndex = 22
        Me.btnOpenComputerManager.TabStop = False
        Me.btnOpenComputerManager.Text = "Open Computer Management"
        Me.btnOpenComputerManager.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnOpenComputerManager.UseVisualStyleBackColor = True
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButton1, Me.ToolStripSeparator4, Me.ToolStripButtonGlobalSettings, Me.ToolStripButton5, Me.ToolStripSeparator10, Me.ToolStripDropDownButton1, Me.ToolStripSeparator1, Me.ToolStripButton2, Me.ToolStripLabel1, Me.ToolStripSeparator6, Me.ToolStripLabel2, Me.ToolStripLblDEMO, Me.ToolStripSeparator7, Me.ToolStripButton4})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(714, 25)
        Me.ToolStrip1.TabIndex = 8
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton1.Image = My.Resources.Resources.IMAGELIST_FOLDERPLUS
        Me.ToolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Size = New System.Drawing.Size(23, 22)
        Me.ToolStripButton1.Text = "ToolStripButton1"
        Me.ToolStripButton1.ToolTipText = "New Listener Profile"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStripButtonGlobalSettings
        '
        Me.ToolStripButtonGlobalSettings.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonGlobalSettings.Image = My.Resources.Resources.BlueGlobe32
        Me.ToolStripButtonGlobalSettings.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonGlobalSettings.Name = "ToolStripButtonGlobalSettings"
        Me.ToolStripButtonGlobalSettings.Size = New System.Drawing.Size(23, 22)
        Me.ToolStripButtonGlobalSettings.Text = "ToolStripButton5"
        Me.ToolStripButtonGlobalSettings.ToolTipText = "View / Edit Global Settings"
        '
        'ToolStripButton5
        '
        Me.ToolStripButton5.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton5.Image = My.Resources.Resources.IMAGELIST_PRINT
        Me.ToolStripButton5.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton5.Name = "ToolStripButton5"
        Me.ToolStripButton5.Size = New System.Drawing.Size(23, 22)
        Me.ToolStripButton5.Text = "ToolStripButton5"
        Me.ToolStripButton5.ToolTipText = "View / Print System Report"
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStripDropDownButton1
        '
        Me.ToolStripDropDownButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripDropDownButton1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StartServicesToolStripMenuItem, Me.StopServicesToolStripMenuItem, Me.RunLocallyToolStripMenuItem})
        Me.ToolStripDropDownButton1.Image = My.Resources.Resources.IMAGELIST_SERVICE
        Me.ToolStripDropDownButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripDropDownButton1.Name = "ToolStripDropDownButton1"
        Me.ToolStripDropDownButton1.Size = New System.Drawing.Size(29, 22)
        '
        'StartServicesToolStripMenuItem
        '
        Me.StartServicesToolStripMenuItem.Image = My.Resources.Resources.PlayHS
        Me.StartServicesToolStripMenuItem.Name = "StartServicesToolStripMenuItem"
        Me.StartServicesToolStripMenuItem.Size = New System.Drawing.Size(143, 22)
        Me.StartServicesToolStripMenuItem.Text = "Start Services"
        '
        'StopServicesToolStripMenuItem
        '
        Me.StopServicesToolStripMenuItem.Image = My.Resources.Resources.StopHS
        Me.StopServicesToolStripMenuItem.Name = "StopServicesToolStripMenuItem"
        Me.StopServicesToolStripMenuItem.Size = New System.Drawing.Size(143, 22)
        Me.StopServicesToolStripMenuItem.Text = "Stop Services"
        '
        'RunLocallyToolStripMenuItem
        '
        Me.RunLocallyToolStripMenuItem.Image = My.Resources.Resources.IMAGELIST_LIGHTNING
        Me.RunLocallyToolStripMenuItem.Name = "RunLocallyToolStripMenuItem"
        Me.RunLocallyToolStripMenuItem.Size = New System.Drawing.Size(143, 22)
        Me.RunLocallyToolStripMenuItem.Text = "Run Locally"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStripButton2
        '
        Me.ToolStripButton2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton2.Image = My.Resources.Resources.Help
        Me.ToolStripButton2.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton2.Name = "ToolStripButton2"
        Me.ToolStripButton2.Size = New System.Drawing.Size(23, 22)
        Me.ToolStripButton2.Text = "ToolStripButton2"
        Me.ToolStripButton2.ToolTipText = "Open the Online Help"
        '
        'ToolStripLabel1
        '
        Me.ToolStripLabel1.Name = "ToolStripLabel1"
        Me.ToolStripLabel1.Size = New System.Drawing.Size(109, 22)
        Me.ToolStripLabel1.Text = "No Listener Profiles"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStripLabel2
        '
        Me.ToolStripLabel2.Name = "ToolStripLabel2"
        Me.ToolStripLabel2.Size = New System.Drawing.Size(70, 22)
        Me.ToolStripLabel2.Text = "Registration"
        '
        'ToolStripLblDEMO
        '
        Me.ToolStripLblDEMO.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.ToolStripLblDEMO.ForeColor = System.Drawing.Color.Blue
        Me.ToolStripLblDEMO.Name = "ToolStripLblDEMO"
        Me.ToolStripLblDEMO.Size = New System.Drawing.Size(94, 22)
        Me.ToolStripLblDEMO.Text = "Live: Enterprise"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStripButton4
        '
        Me.ToolStripButton4.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton4.Image = My.Resources.Resources.Exit32
        Me.ToolStripButton4.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton4.Name = "ToolStripButton4"
        Me.ToolStripButton4.Size = New System.Drawing.Size(23, 22)
        Me.ToolStripButton4.Text = "Exit Listener Extender"
        '
        'FrmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(714, 506)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "FrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "UltraPort SQL Engine HL7 TCP/IP Listener Configuration"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.DG1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage2.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents LicenseFolderLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ListenerFolderLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NewListenerProfileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenOnlineHelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents DG1 As System.Windows.Forms.DataGridView
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton2 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton4 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripDropDownButton1 As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents StartServicesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StopServicesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RunLocallyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenMSWindowsServicesToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenComputerManagementToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents btnRefreshServices As System.Windows.Forms.Button
    Friend WithEvents TVServices As System.Windows.Forms.TreeView
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents btnRemoveServices As System.Windows.Forms.Button
    Friend WithEvents btnInstallServices As System.Windows.Forms.Button
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents btnStartService As System.Windows.Forms.Button
    Friend WithEvents btnStopService As System.Windows.Forms.Button
    Friend WithEvents btnRunlocally As System.Windows.Forms.Button
    Friend WithEvents btnOpenServices As System.Windows.Forms.Button
    Friend WithEvents btnOpenComputerManager As System.Windows.Forms.Button
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents OpenListenerMonitorToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripButtonGlobalSettings As System.Windows.Forms.ToolStripButton
    Friend WithEvents GlobalSettingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuActivate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripLabel1 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripLabel2 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolStripLblDEMO As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents lblNoProfiles As TextBox
    Friend WithEvents DownloadTheUltraPortRouterToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Router32BitInstallationToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Router64BitInstallationToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DownloadTheFreeRouterSimulatorToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator9 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator8 As ToolStripSeparator
    Friend WithEvents Simulator32BitInstallationToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Simulator64BitInstallationToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OpenTheTaskManagerToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripButton5 As ToolStripButton
    Friend WithEvents ToolStripSeparator10 As ToolStripSeparator
    Friend WithEvents AboutToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator11 As ToolStripSeparator
    Friend WithEvents EULAEndUserLicenseAgreementToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OpenTheInstallationFolderToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OpenTheSystemLogsFolderToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MultiProfileToolsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents btnEdit As DataGridViewButtonColumn
    Friend WithEvents colProfileName As DataGridViewTextBoxColumn
    Friend WithEvents colShortName As DataGridViewTextBoxColumn
    Friend WithEvents colPortNumber As DataGridViewTextBoxColumn
    Friend WithEvents colIsEnabled As DataGridViewCheckBoxColumn
    Friend WithEvents colThrottle As DataGridViewCheckBoxColumn
    Friend WithEvents colServiceInstance As DataGridViewTextBoxColumn
    Friend WithEvents colDataFolder As DataGridViewTextBoxColumn
    Friend WithEvents btnDelete As DataGridViewButtonColumn
    Friend WithEvents colFileExtension As DataGridViewTextBoxColumn
    Friend WithEvents colProfileID As DataGridViewTextBoxColumn
End Class
