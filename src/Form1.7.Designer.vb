Partial Class Form1
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.rbOAuth = New System.Windows.Forms.RadioButton()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtiManagePassword = New System.Windows.Forms.TextBox()
        Me.txtiManageUserID = New System.Windows.Forms.TextBox()
        Me.rbiManage = New System.Windows.Forms.RadioButton()
        Me.txtServerURL = New System.Windows.Forms.TextBox()
        Me.btnConnect = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.tsslImage = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslServer = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslUser = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslVersion = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ctmSearch = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.AddToMyMattersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsmSearchExport = New System.Windows.Forms.ToolStripMenuItem()
        Me.CalculateExportSizeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tslSearchMark = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsmiSearchImportFolders = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiSearchImportFiles = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportFromCSVToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportFromZIPToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.ctmMarkedforExport = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.RemoveFromListToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveListToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenSavedListToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteSavedListToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditSearchToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenConfigurationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveConfigurationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.OpenCSVImportSettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveCSVImportSettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.OpenZIPImportSettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveZIPImportSettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsLicense = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmUCExportLicense = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmGarvoTraLicense = New System.Windows.Forms.ToolStripMenuItem()
        Me.EmailRequestForLicenseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiNewerVersion = New System.Windows.Forms.ToolStripMenuItem()
        Me.ItemsMarkedWithAAreOnlyAvailableWithTheProVersionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tcOptions = New System.Windows.Forms.TabControl()
        Me.tpExportOptions = New System.Windows.Forms.TabPage()
        Me.chkExportToZip = New System.Windows.Forms.CheckBox()
        Me.lblDateFormat = New System.Windows.Forms.Label()
        Me.txtExportFilenameDateFormat = New System.Windows.Forms.TextBox()
        Me.Label40 = New System.Windows.Forms.Label()
        Me.txtExportFilenameFormat = New System.Windows.Forms.TextBox()
        Me.cmsExportFilenameFormat = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.chkExportNRLs = New System.Windows.Forms.CheckBox()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.cbExportType = New System.Windows.Forms.ComboBox()
        Me.chkIgnoreDuplicateExports = New System.Windows.Forms.CheckBox()
        Me.chkSkipSearchFolders = New System.Windows.Forms.CheckBox()
        Me.chkOrphaned = New System.Windows.Forms.CheckBox()
        Me.chkLatestVersionsOnly = New System.Windows.Forms.CheckBox()
        Me.btnExportLocation = New System.Windows.Forms.Button()
        Me.chkSkipEmptyFolders = New System.Windows.Forms.CheckBox()
        Me.chkDocs = New System.Windows.Forms.CheckBox()
        Me.txtExportTo = New System.Windows.Forms.TextBox()
        Me.chkAttachments = New System.Windows.Forms.CheckBox()
        Me.chkEmails = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.tpImportOptions = New System.Windows.Forms.TabPage()
        Me.chkImportKnownOnly = New System.Windows.Forms.CheckBox()
        Me.chkExtractZipFiles = New System.Windows.Forms.CheckBox()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.cbEmailDocClass = New System.Windows.Forms.ComboBox()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.cbDocSubClass = New System.Windows.Forms.ComboBox()
        Me.lblSupervisedInfo = New System.Windows.Forms.Label()
        Me.chkSupervisedImport = New System.Windows.Forms.CheckBox()
        Me.chkDeleteDuplicates = New System.Windows.Forms.CheckBox()
        Me.chkCheckForDuplicates = New System.Windows.Forms.CheckBox()
        Me.cbAuthor = New System.Windows.Forms.ComboBox()
        Me.cbDocClass = New System.Windows.Forms.ComboBox()
        Me.rbCopy = New System.Windows.Forms.RadioButton()
        Me.rbMove = New System.Windows.Forms.RadioButton()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.tpAdvancedOptions = New System.Windows.Forms.TabPage()
        Me.Label35 = New System.Windows.Forms.Label()
        Me.rbExportUsingFolderEndpoint = New System.Windows.Forms.RadioButton()
        Me.rbExportUsingDocumentEndpoint = New System.Windows.Forms.RadioButton()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.txtNonDocItemLimit = New System.Windows.Forms.TextBox()
        Me.chkUseLongFilePaths = New System.Windows.Forms.CheckBox()
        Me.Label37 = New System.Windows.Forms.Label()
        Me.Label36 = New System.Windows.Forms.Label()
        Me.cboEmailEdited = New System.Windows.Forms.ComboBox()
        Me.cboEmailCreated = New System.Windows.Forms.ComboBox()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.txtPauseTime = New System.Windows.Forms.TextBox()
        Me.txtTimeout = New System.Windows.Forms.TextBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.txtBatchSize = New System.Windows.Forms.TextBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.chkDebug = New System.Windows.Forms.CheckBox()
        Me.tpExportReporting = New System.Windows.Forms.TabPage()
        Me.TabControl3 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.txtHTMLHeader = New System.Windows.Forms.TextBox()
        Me.chkWorkspaceReports = New System.Windows.Forms.CheckBox()
        Me.chkExportReport = New System.Windows.Forms.CheckBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.Label33 = New System.Windows.Forms.Label()
        Me.txtWidth = New System.Windows.Forms.TextBox()
        Me.btnSelectLogo = New System.Windows.Forms.Button()
        Me.txtReportLogo = New System.Windows.Forms.TextBox()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.lblFontPreview = New System.Windows.Forms.Label()
        Me.Label39 = New System.Windows.Forms.Label()
        Me.btnBrowseFonts = New System.Windows.Forms.Button()
        Me.nudFontSize = New System.Windows.Forms.NumericUpDown()
        Me.btnSelectPrimaryColour = New System.Windows.Forms.Button()
        Me.txtPrimaryColour = New System.Windows.Forms.TextBox()
        Me.lblPrimaryColour = New System.Windows.Forms.Label()
        Me.btnSelectHighlightColour = New System.Windows.Forms.Button()
        Me.txtHighlightColour = New System.Windows.Forms.TextBox()
        Me.lblHighlightColour = New System.Windows.Forms.Label()
        Me.lblExportReporting = New System.Windows.Forms.Label()
        Me.btnSaveReportSettings = New System.Windows.Forms.Button()
        Me.btnTestReport = New System.Windows.Forms.Button()
        Me.tabMetadata = New System.Windows.Forms.TabPage()
        Me.btnSaveMetadata = New System.Windows.Forms.Button()
        Me.chkHeader = New System.Windows.Forms.CheckBox()
        Me.chkQuotes = New System.Windows.Forms.CheckBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cboDelimiter = New System.Windows.Forms.ComboBox()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lvmSelected = New System.Windows.Forms.ListView()
        Me.lvAvailable = New System.Windows.Forms.ListView()
        Me.chkMetadata = New System.Windows.Forms.CheckBox()
        Me.TabMarked = New System.Windows.Forms.TabPage()
        Me.btnCalulateExportSize = New System.Windows.Forms.Button()
        Me.btnClearMarked = New System.Windows.Forms.Button()
        Me.btnExportNow = New System.Windows.Forms.Button()
        Me.lvMarkedForExport = New System.Windows.Forms.ListView()
        Me.TabBrowse = New System.Windows.Forms.TabPage()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.btnExportSearch = New System.Windows.Forms.Button()
        Me.txtCSVFile = New System.Windows.Forms.TextBox()
        Me.btnCSVFile = New System.Windows.Forms.Button()
        Me.lblSearchCount = New System.Windows.Forms.Label()
        Me.tvSearch = New System.Windows.Forms.TreeView()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txtSearchField3 = New System.Windows.Forms.TextBox()
        Me.txtSearchField2 = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cboSearchField3 = New System.Windows.Forms.ComboBox()
        Me.cboSearchField2 = New System.Windows.Forms.ComboBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtSearchField1 = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.cboSearchField1 = New System.Windows.Forms.ComboBox()
        Me.btnAddSearchToMarked = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cbxDatabases = New System.Windows.Forms.ComboBox()
        Me.btnWorkspaceSearch = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.TabMyMatters = New System.Windows.Forms.TabPage()
        Me.tvMyMatters = New System.Windows.Forms.TreeView()
        Me.ctmMyMatters = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ExportFromHereToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CalculateSizeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MarkForExportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ImportFoldersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportFoldersAddToBatchImportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportFilesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportFromCSVToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportFromZIPToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportFromPSTToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.RefreshToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tabImportCSV = New System.Windows.Forms.TabPage()
        Me.lblImportProCSV = New System.Windows.Forms.Label()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.cboDelimiterImport = New System.Windows.Forms.ComboBox()
        Me.TabControl2 = New System.Windows.Forms.TabControl()
        Me.tabCSVFieldMappings = New System.Windows.Forms.TabPage()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.lblWorkspaceID = New System.Windows.Forms.Label()
        Me.rbCSVImportIntoMetadataWorkspaces = New System.Windows.Forms.RadioButton()
        Me.lblWorkspaceName = New System.Windows.Forms.Label()
        Me.rbCSVImportIntoWorkspace = New System.Windows.Forms.RadioButton()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.lvCSVImportFieldMappings = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader6 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ctmImportCSVFieldMappings = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.IManageFieldToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SetDefaultValueToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VersionImportingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SetUniqueIdentifierFieldToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SetVersionFieldToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AddDatabaseNameToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClearMappingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClearAllMappingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tabCSVFolders = New System.Windows.Forms.TabPage()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.btnRunCSVImport = New System.Windows.Forms.Button()
        Me.btnTestCSVImport = New System.Windows.Forms.Button()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.lvCSVFolderMappings = New System.Windows.Forms.ListView()
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ctmFolderMappings = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.AssignToFolderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveFolderMappingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadFolderMappingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.rbAddDocsToSameFolder = New System.Windows.Forms.RadioButton()
        Me.rbAddDocsToFilepathFolders = New System.Windows.Forms.RadioButton()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.txtFolderPathStartNumber = New System.Windows.Forms.TextBox()
        Me.btnGetCSVMetadata = New System.Windows.Forms.Button()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.rbAddDocsBasedonMetadataMap = New System.Windows.Forms.RadioButton()
        Me.cboFolderMetadataField = New System.Windows.Forms.ComboBox()
        Me.txtWorkspaceFolder = New System.Windows.Forms.TextBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.chkFirstRowFieldNames = New System.Windows.Forms.CheckBox()
        Me.btnSelectCSVImportFile = New System.Windows.Forms.Button()
        Me.txtCSVImportFile = New System.Windows.Forms.TextBox()
        Me.TabImportFromZIP = New System.Windows.Forms.TabPage()
        Me.chkRemoveZipExtension = New System.Windows.Forms.CheckBox()
        Me.chkNestedZip = New System.Windows.Forms.CheckBox()
        Me.chkViewZipFiles = New System.Windows.Forms.CheckBox()
        Me.lvZipFiles = New System.Windows.Forms.ListView()
        Me.ImgLargeListView = New System.Windows.Forms.ImageList(Me.components)
        Me.ImgListView = New System.Windows.Forms.ImageList(Me.components)
        Me.lblImportProZIP = New System.Windows.Forms.Label()
        Me.btnReload = New System.Windows.Forms.Button()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.txtZIPPassword = New System.Windows.Forms.TextBox()
        Me.txtZipRootFolderType = New System.Windows.Forms.TextBox()
        Me.txtZipRootImportID = New System.Windows.Forms.TextBox()
        Me.lblImportZIPLocation = New System.Windows.Forms.Label()
        Me.tvZIPFolders = New System.Windows.Forms.TreeView()
        Me.cmsZIP = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ImportFromHereToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImgListTree = New System.Windows.Forms.ImageList(Me.components)
        Me.btnSelectZIPFile = New System.Windows.Forms.Button()
        Me.txtZipFile = New System.Windows.Forms.TextBox()
        Me.TabPST = New System.Windows.Forms.TabPage()
        Me.btnAddPSTToBatchImport = New System.Windows.Forms.Button()
        Me.lblImportProPST = New System.Windows.Forms.Label()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.txtPSTRootImportID = New System.Windows.Forms.TextBox()
        Me.txtPSTRootFolderType = New System.Windows.Forms.TextBox()
        Me.lblImportPSTLocation = New System.Windows.Forms.Label()
        Me.btnSelectPSTFile = New System.Windows.Forms.Button()
        Me.txtPSTFile = New System.Windows.Forms.TextBox()
        Me.trvPSTFolders = New System.Windows.Forms.TreeView()
        Me.cmsPST = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsmiImportPSTFolders = New System.Windows.Forms.ToolStripMenuItem()
        Me.imgPST = New System.Windows.Forms.ImageList(Me.components)
        Me.tabBatchImports = New System.Windows.Forms.TabPage()
        Me.btnBatchImportsClear = New System.Windows.Forms.Button()
        Me.btnBatchImportNow = New System.Windows.Forms.Button()
        Me.lvBatchImports = New System.Windows.Forms.ListView()
        Me.cmsBatchImport = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.RemoveEntryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tabProgress = New System.Windows.Forms.TabPage()
        Me.lblDocCounts = New System.Windows.Forms.Label()
        Me.lblTimeRemaining = New System.Windows.Forms.Label()
        Me.pbarImport = New System.Windows.Forms.ProgressBar()
        Me.btnStopExport = New System.Windows.Forms.Button()
        Me.lvProgress = New System.Windows.Forms.ListView()
        Me.tabExceptions = New System.Windows.Forms.TabPage()
        Me.trvExceptions = New System.Windows.Forms.TreeView()
        Me.Splitter1 = New System.Windows.Forms.Splitter()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.unused = New System.Windows.Forms.ToolStripMenuItem()
        Me.GroupBox1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.ctmSearch.SuspendLayout()
        Me.ctmMarkedforExport.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.tcOptions.SuspendLayout()
        Me.tpExportOptions.SuspendLayout()
        Me.tpImportOptions.SuspendLayout()
        Me.tpAdvancedOptions.SuspendLayout()
        Me.tpExportReporting.SuspendLayout()
        Me.TabControl3.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        CType(Me.nudFontSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabMetadata.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabMarked.SuspendLayout()
        Me.TabBrowse.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.TabMyMatters.SuspendLayout()
        Me.ctmMyMatters.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.tabImportCSV.SuspendLayout()
        Me.TabControl2.SuspendLayout()
        Me.tabCSVFieldMappings.SuspendLayout()
        Me.ctmImportCSVFieldMappings.SuspendLayout()
        Me.tabCSVFolders.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.ctmFolderMappings.SuspendLayout()
        Me.TabImportFromZIP.SuspendLayout()
        Me.cmsZIP.SuspendLayout()
        Me.TabPST.SuspendLayout()
        Me.cmsPST.SuspendLayout()
        Me.tabBatchImports.SuspendLayout()
        Me.cmsBatchImport.SuspendLayout()
        Me.tabProgress.SuspendLayout()
        Me.tabExceptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.LinkLabel1)
        Me.GroupBox1.Controls.Add(Me.rbOAuth)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.txtiManagePassword)
        Me.GroupBox1.Controls.Add(Me.txtiManageUserID)
        Me.GroupBox1.Controls.Add(Me.rbiManage)
        Me.GroupBox1.Controls.Add(Me.txtServerURL)
        Me.GroupBox1.Controls.Add(Me.btnConnect)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Location = New System.Drawing.Point(3, 23)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(697, 85)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Connection"
        '
        'LinkLabel1
        '
        Me.LinkLabel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Location = New System.Drawing.Point(654, 13)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(35, 13)
        Me.LinkLabel1.TabIndex = 14
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "About"
        '
        'rbOAuth
        '
        Me.rbOAuth.AutoSize = True
        Me.rbOAuth.Checked = True
        Me.rbOAuth.Location = New System.Drawing.Point(86, 11)
        Me.rbOAuth.Name = "rbOAuth"
        Me.rbOAuth.Size = New System.Drawing.Size(132, 17)
        Me.rbOAuth.TabIndex = 5
        Me.rbOAuth.TabStop = True
        Me.rbOAuth.Text = "Standard Login/OAuth"
        Me.rbOAuth.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(344, 37)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(96, 13)
        Me.Label5.TabIndex = 13
        Me.Label5.Text = "iManage password"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(5, 37)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(73, 13)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "User ID/Email"
        '
        'txtiManagePassword
        '
        Me.txtiManagePassword.Location = New System.Drawing.Point(446, 34)
        Me.txtiManagePassword.Name = "txtiManagePassword"
        Me.txtiManagePassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtiManagePassword.Size = New System.Drawing.Size(175, 20)
        Me.txtiManagePassword.TabIndex = 9
        Me.txtiManagePassword.UseSystemPasswordChar = True
        '
        'txtiManageUserID
        '
        Me.txtiManageUserID.Location = New System.Drawing.Point(86, 34)
        Me.txtiManageUserID.Name = "txtiManageUserID"
        Me.txtiManageUserID.Size = New System.Drawing.Size(172, 20)
        Me.txtiManageUserID.TabIndex = 8
        '
        'rbiManage
        '
        Me.rbiManage.AutoSize = True
        Me.rbiManage.Location = New System.Drawing.Point(267, 11)
        Me.rbiManage.Name = "rbiManage"
        Me.rbiManage.Size = New System.Drawing.Size(91, 17)
        Me.rbiManage.TabIndex = 6
        Me.rbiManage.Text = "iManage login"
        Me.rbiManage.UseVisualStyleBackColor = True
        '
        'txtServerURL
        '
        Me.txtServerURL.Location = New System.Drawing.Point(86, 58)
        Me.txtServerURL.Name = "txtServerURL"
        Me.txtServerURL.Size = New System.Drawing.Size(354, 20)
        Me.txtServerURL.TabIndex = 10
        '
        'btnConnect
        '
        Me.btnConnect.Location = New System.Drawing.Point(526, 58)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(95, 21)
        Me.btnConnect.TabIndex = 11
        Me.btnConnect.Text = "Connect"
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(15, 62)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(63, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Server URL"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsslImage, Me.tsslServer, Me.tsslUser, Me.tsslVersion})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 770)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(708, 29)
        Me.StatusStrip1.TabIndex = 5
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'tsslImage
        '
        Me.tsslImage.Image = My.Resources.Resources.red_cross
        Me.tsslImage.Name = "tsslImage"
        Me.tsslImage.Size = New System.Drawing.Size(24, 24)
        '
        'tsslServer
        '
        Me.tsslServer.Name = "tsslServer"
        Me.tsslServer.Size = New System.Drawing.Size(69, 24)
        Me.tsslServer.Text = "Connection"
        Me.tsslServer.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tsslUser
        '
        Me.tsslUser.Name = "tsslUser"
        Me.tsslUser.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tsslUser.Size = New System.Drawing.Size(555, 24)
        Me.tsslUser.Spring = True
        Me.tsslUser.Text = "Connected User"
        Me.tsslUser.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tsslVersion
        '
        Me.tsslVersion.Name = "tsslVersion"
        Me.tsslVersion.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.tsslVersion.Size = New System.Drawing.Size(45, 24)
        Me.tsslVersion.Text = "Version"
        Me.tsslVersion.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ctmSearch
        '
        Me.ctmSearch.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ctmSearch.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AddToMyMattersToolStripMenuItem, Me.ToolStripSeparator3, Me.tsmSearchExport, Me.CalculateExportSizeToolStripMenuItem, Me.tslSearchMark, Me.ToolStripSeparator2, Me.tsmiSearchImportFolders, Me.tsmiSearchImportFiles, Me.ImportFromCSVToolStripMenuItem1, Me.ImportFromZIPToolStripMenuItem1})
        Me.ctmSearch.Name = "ctmMyMatters"
        Me.ctmSearch.Size = New System.Drawing.Size(183, 192)
        '
        'AddToMyMattersToolStripMenuItem
        '
        Me.AddToMyMattersToolStripMenuItem.Name = "AddToMyMattersToolStripMenuItem"
        Me.AddToMyMattersToolStripMenuItem.Size = New System.Drawing.Size(182, 22)
        Me.AddToMyMattersToolStripMenuItem.Text = "Add to My Matters"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(179, 6)
        '
        'tsmSearchExport
        '
        Me.tsmSearchExport.Name = "tsmSearchExport"
        Me.tsmSearchExport.Size = New System.Drawing.Size(182, 22)
        Me.tsmSearchExport.Text = "Export now"
        '
        'CalculateExportSizeToolStripMenuItem
        '
        Me.CalculateExportSizeToolStripMenuItem.Name = "CalculateExportSizeToolStripMenuItem"
        Me.CalculateExportSizeToolStripMenuItem.Size = New System.Drawing.Size(182, 22)
        Me.CalculateExportSizeToolStripMenuItem.Text = "Calculate Export Size"
        '
        'tslSearchMark
        '
        Me.tslSearchMark.Name = "tslSearchMark"
        Me.tslSearchMark.Size = New System.Drawing.Size(182, 22)
        Me.tslSearchMark.Text = "Mark for Export"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(179, 6)
        '
        'tsmiSearchImportFolders
        '
        Me.tsmiSearchImportFolders.Name = "tsmiSearchImportFolders"
        Me.tsmiSearchImportFolders.Size = New System.Drawing.Size(182, 22)
        Me.tsmiSearchImportFolders.Text = "Import Folders"
        '
        'tsmiSearchImportFiles
        '
        Me.tsmiSearchImportFiles.Name = "tsmiSearchImportFiles"
        Me.tsmiSearchImportFiles.Size = New System.Drawing.Size(182, 22)
        Me.tsmiSearchImportFiles.Text = "Import Files"
        '
        'ImportFromCSVToolStripMenuItem1
        '
        Me.ImportFromCSVToolStripMenuItem1.Name = "ImportFromCSVToolStripMenuItem1"
        Me.ImportFromCSVToolStripMenuItem1.Size = New System.Drawing.Size(182, 22)
        Me.ImportFromCSVToolStripMenuItem1.Text = "Import from CSV"
        '
        'ImportFromZIPToolStripMenuItem1
        '
        Me.ImportFromZIPToolStripMenuItem1.Name = "ImportFromZIPToolStripMenuItem1"
        Me.ImportFromZIPToolStripMenuItem1.Size = New System.Drawing.Size(182, 22)
        Me.ImportFromZIPToolStripMenuItem1.Text = "Import From ZIP"
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "category")
        Me.ImageList1.Images.SetKeyName(1, "folder")
        Me.ImageList1.Images.SetKeyName(2, "tab")
        Me.ImageList1.Images.SetKeyName(3, "workspace")
        Me.ImageList1.Images.SetKeyName(4, "recentmatters")
        Me.ImageList1.Images.SetKeyName(5, "myfavorites")
        Me.ImageList1.Images.SetKeyName(6, "mymatters")
        Me.ImageList1.Images.SetKeyName(7, "search")
        Me.ImageList1.Images.SetKeyName(8, "searchfolder")
        Me.ImageList1.Images.SetKeyName(9, "subscriptions")
        Me.ImageList1.Images.SetKeyName(10, "subscription")
        Me.ImageList1.Images.SetKeyName(11, "zip")
        Me.ImageList1.Images.SetKeyName(12, "csv")
        '
        'ctmMarkedforExport
        '
        Me.ctmMarkedforExport.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ctmMarkedforExport.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RemoveFromListToolStripMenuItem, Me.SaveListToolStripMenuItem, Me.OpenSavedListToolStripMenuItem, Me.DeleteSavedListToolStripMenuItem, Me.EditSearchToolStripMenuItem})
        Me.ctmMarkedforExport.Name = "ctmMarkedforExport"
        Me.ctmMarkedforExport.Size = New System.Drawing.Size(165, 114)
        '
        'RemoveFromListToolStripMenuItem
        '
        Me.RemoveFromListToolStripMenuItem.Name = "RemoveFromListToolStripMenuItem"
        Me.RemoveFromListToolStripMenuItem.Size = New System.Drawing.Size(164, 22)
        Me.RemoveFromListToolStripMenuItem.Text = "Remove from list"
        '
        'SaveListToolStripMenuItem
        '
        Me.SaveListToolStripMenuItem.Name = "SaveListToolStripMenuItem"
        Me.SaveListToolStripMenuItem.Size = New System.Drawing.Size(164, 22)
        Me.SaveListToolStripMenuItem.Text = "Save list"
        '
        'OpenSavedListToolStripMenuItem
        '
        Me.OpenSavedListToolStripMenuItem.Name = "OpenSavedListToolStripMenuItem"
        Me.OpenSavedListToolStripMenuItem.Size = New System.Drawing.Size(164, 22)
        Me.OpenSavedListToolStripMenuItem.Text = "Open saved list"
        '
        'DeleteSavedListToolStripMenuItem
        '
        Me.DeleteSavedListToolStripMenuItem.Name = "DeleteSavedListToolStripMenuItem"
        Me.DeleteSavedListToolStripMenuItem.Size = New System.Drawing.Size(164, 22)
        Me.DeleteSavedListToolStripMenuItem.Text = "Delete saved list"
        '
        'EditSearchToolStripMenuItem
        '
        Me.EditSearchToolStripMenuItem.Enabled = False
        Me.EditSearchToolStripMenuItem.Name = "EditSearchToolStripMenuItem"
        Me.EditSearchToolStripMenuItem.Size = New System.Drawing.Size(164, 22)
        Me.EditSearchToolStripMenuItem.Text = "Edit Search"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.tsLicense, Me.tsmiNewerVersion, Me.ItemsMarkedWithAAreOnlyAvailableWithTheProVersionsToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(708, 24)
        Me.MenuStrip1.TabIndex = 9
        Me.MenuStrip1.Text = "mnuNewerVersion"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenConfigurationToolStripMenuItem, Me.SaveConfigurationToolStripMenuItem, Me.ToolStripSeparator5, Me.OpenCSVImportSettingsToolStripMenuItem, Me.SaveCSVImportSettingsToolStripMenuItem, Me.SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem, Me.ToolStripSeparator6, Me.OpenZIPImportSettingsToolStripMenuItem, Me.SaveZIPImportSettingsToolStripMenuItem, Me.SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem, Me.ToolStripSeparator7, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'OpenConfigurationToolStripMenuItem
        '
        Me.OpenConfigurationToolStripMenuItem.Enabled = False
        Me.OpenConfigurationToolStripMenuItem.Name = "OpenConfigurationToolStripMenuItem"
        Me.OpenConfigurationToolStripMenuItem.Size = New System.Drawing.Size(338, 22)
        Me.OpenConfigurationToolStripMenuItem.Text = "Open Configuration"
        '
        'SaveConfigurationToolStripMenuItem
        '
        Me.SaveConfigurationToolStripMenuItem.Enabled = False
        Me.SaveConfigurationToolStripMenuItem.Name = "SaveConfigurationToolStripMenuItem"
        Me.SaveConfigurationToolStripMenuItem.Size = New System.Drawing.Size(338, 22)
        Me.SaveConfigurationToolStripMenuItem.Text = "Save Configuration"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(335, 6)
        '
        'OpenCSVImportSettingsToolStripMenuItem
        '
        Me.OpenCSVImportSettingsToolStripMenuItem.Enabled = False
        Me.OpenCSVImportSettingsToolStripMenuItem.Name = "OpenCSVImportSettingsToolStripMenuItem"
        Me.OpenCSVImportSettingsToolStripMenuItem.Size = New System.Drawing.Size(338, 22)
        Me.OpenCSVImportSettingsToolStripMenuItem.Text = "Open CSV Import Settings"
        '
        'SaveCSVImportSettingsToolStripMenuItem
        '
        Me.SaveCSVImportSettingsToolStripMenuItem.Enabled = False
        Me.SaveCSVImportSettingsToolStripMenuItem.Name = "SaveCSVImportSettingsToolStripMenuItem"
        Me.SaveCSVImportSettingsToolStripMenuItem.Size = New System.Drawing.Size(338, 22)
        Me.SaveCSVImportSettingsToolStripMenuItem.Text = "Save CSV Import Settings"
        '
        'SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem
        '
        Me.SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem.Enabled = False
        Me.SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem.Name = "SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem"
        Me.SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem.Size = New System.Drawing.Size(338, 22)
        Me.SaveCSVImportSettingsAndAddToBatchImportToolStripMenuItem.Text = "Save CSV Import Settings and add to Batch Import"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(335, 6)
        '
        'OpenZIPImportSettingsToolStripMenuItem
        '
        Me.OpenZIPImportSettingsToolStripMenuItem.Enabled = False
        Me.OpenZIPImportSettingsToolStripMenuItem.Name = "OpenZIPImportSettingsToolStripMenuItem"
        Me.OpenZIPImportSettingsToolStripMenuItem.Size = New System.Drawing.Size(338, 22)
        Me.OpenZIPImportSettingsToolStripMenuItem.Text = "Open ZIP Import Settings"
        '
        'SaveZIPImportSettingsToolStripMenuItem
        '
        Me.SaveZIPImportSettingsToolStripMenuItem.Enabled = False
        Me.SaveZIPImportSettingsToolStripMenuItem.Name = "SaveZIPImportSettingsToolStripMenuItem"
        Me.SaveZIPImportSettingsToolStripMenuItem.Size = New System.Drawing.Size(338, 22)
        Me.SaveZIPImportSettingsToolStripMenuItem.Text = "Save ZIP Import Settings"
        '
        'SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem
        '
        Me.SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem.Enabled = False
        Me.SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem.Name = "SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem"
        Me.SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem.Size = New System.Drawing.Size(338, 22)
        Me.SaveZipImportSettingsAndAddtoBatchImportToolStripMenuItem.Text = "Save Zip Import Settings and add to Batch Import"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(335, 6)
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(338, 22)
        Me.ExitToolStripMenuItem.Text = "E&xit"
        '
        'tsLicense
        '
        Me.tsLicense.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmUCExportLicense, Me.tsmGarvoTraLicense, Me.EmailRequestForLicenseToolStripMenuItem})
        Me.tsLicense.ForeColor = System.Drawing.SystemColors.ControlText
        Me.tsLicense.Name = "tsLicense"
        Me.tsLicense.Size = New System.Drawing.Size(55, 20)
        Me.tsLicense.Text = "license"
        '
        'tsmUCExportLicense
        '
        Me.tsmUCExportLicense.Name = "tsmUCExportLicense"
        Me.tsmUCExportLicense.Size = New System.Drawing.Size(167, 22)
        Me.tsmUCExportLicense.Text = "UC Export Work"
        '
        'tsmGarvoTraLicense
        '
        Me.tsmGarvoTraLicense.Name = "tsmGarvoTraLicense"
        Me.tsmGarvoTraLicense.Size = New System.Drawing.Size(167, 22)
        Me.tsmGarvoTraLicense.Text = "UC Import Work"
        '
        'EmailRequestForLicenseToolStripMenuItem
        '
        Me.EmailRequestForLicenseToolStripMenuItem.Name = "EmailRequestForLicenseToolStripMenuItem"
        Me.EmailRequestForLicenseToolStripMenuItem.Size = New System.Drawing.Size(167, 22)
        Me.EmailRequestForLicenseToolStripMenuItem.Text = "Request a License"
        '
        'tsmiNewerVersion
        '
        Me.tsmiNewerVersion.ForeColor = System.Drawing.Color.Red
        Me.tsmiNewerVersion.Name = "tsmiNewerVersion"
        Me.tsmiNewerVersion.Size = New System.Drawing.Size(133, 20)
        Me.tsmiNewerVersion.Text = "New version available"
        '
        'ItemsMarkedWithAAreOnlyAvailableWithTheProVersionsToolStripMenuItem
        '
        Me.ItemsMarkedWithAAreOnlyAvailableWithTheProVersionsToolStripMenuItem.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.ItemsMarkedWithAAreOnlyAvailableWithTheProVersionsToolStripMenuItem.Name = "ItemsMarkedWithAAreOnlyAvailableWithTheProVersionsToolStripMenuItem"
        Me.ItemsMarkedWithAAreOnlyAvailableWithTheProVersionsToolStripMenuItem.Size = New System.Drawing.Size(212, 20)
        Me.ItemsMarkedWithAAreOnlyAvailableWithTheProVersionsToolStripMenuItem.Text = "* only available with the pro versions"
        '
        'tcOptions
        '
        Me.tcOptions.Controls.Add(Me.tpExportOptions)
        Me.tcOptions.Controls.Add(Me.tpImportOptions)
        Me.tcOptions.Controls.Add(Me.tpAdvancedOptions)
        Me.tcOptions.Controls.Add(Me.tpExportReporting)
        Me.tcOptions.Location = New System.Drawing.Point(3, 112)
        Me.tcOptions.Name = "tcOptions"
        Me.tcOptions.SelectedIndex = 0
        Me.tcOptions.Size = New System.Drawing.Size(697, 167)
        Me.tcOptions.TabIndex = 10
        '
        'tpExportOptions
        '
        Me.tpExportOptions.BackColor = System.Drawing.Color.White
        Me.tpExportOptions.Controls.Add(Me.chkExportToZip)
        Me.tpExportOptions.Controls.Add(Me.lblDateFormat)
        Me.tpExportOptions.Controls.Add(Me.txtExportFilenameDateFormat)
        Me.tpExportOptions.Controls.Add(Me.Label40)
        Me.tpExportOptions.Controls.Add(Me.txtExportFilenameFormat)
        Me.tpExportOptions.Controls.Add(Me.chkExportNRLs)
        Me.tpExportOptions.Controls.Add(Me.Label27)
        Me.tpExportOptions.Controls.Add(Me.cbExportType)
        Me.tpExportOptions.Controls.Add(Me.chkIgnoreDuplicateExports)
        Me.tpExportOptions.Controls.Add(Me.chkSkipSearchFolders)
        Me.tpExportOptions.Controls.Add(Me.chkOrphaned)
        Me.tpExportOptions.Controls.Add(Me.chkLatestVersionsOnly)
        Me.tpExportOptions.Controls.Add(Me.btnExportLocation)
        Me.tpExportOptions.Controls.Add(Me.chkSkipEmptyFolders)
        Me.tpExportOptions.Controls.Add(Me.chkDocs)
        Me.tpExportOptions.Controls.Add(Me.txtExportTo)
        Me.tpExportOptions.Controls.Add(Me.chkAttachments)
        Me.tpExportOptions.Controls.Add(Me.chkEmails)
        Me.tpExportOptions.Controls.Add(Me.Label4)
        Me.tpExportOptions.Location = New System.Drawing.Point(4, 22)
        Me.tpExportOptions.Name = "tpExportOptions"
        Me.tpExportOptions.Padding = New System.Windows.Forms.Padding(3)
        Me.tpExportOptions.Size = New System.Drawing.Size(689, 141)
        Me.tpExportOptions.TabIndex = 0
        Me.tpExportOptions.Text = "Export Options"
        '
        'chkExportToZip
        '
        Me.chkExportToZip.AutoSize = True
        Me.chkExportToZip.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.chkExportToZip.Location = New System.Drawing.Point(453, 35)
        Me.chkExportToZip.Name = "chkExportToZip"
        Me.chkExportToZip.Size = New System.Drawing.Size(96, 17)
        Me.chkExportToZip.TabIndex = 9
        Me.chkExportToZip.Text = "*Export To ZIP"
        Me.chkExportToZip.UseVisualStyleBackColor = True
        '
        'lblDateFormat
        '
        Me.lblDateFormat.AutoSize = True
        Me.lblDateFormat.Location = New System.Drawing.Point(503, 123)
        Me.lblDateFormat.Name = "lblDateFormat"
        Me.lblDateFormat.Size = New System.Drawing.Size(62, 13)
        Me.lblDateFormat.TabIndex = 32
        Me.lblDateFormat.Text = "Date format"
        '
        'txtExportFilenameDateFormat
        '
        Me.txtExportFilenameDateFormat.Location = New System.Drawing.Point(571, 119)
        Me.txtExportFilenameDateFormat.Name = "txtExportFilenameDateFormat"
        Me.txtExportFilenameDateFormat.Size = New System.Drawing.Size(100, 20)
        Me.txtExportFilenameDateFormat.TabIndex = 20
        '
        'Label40
        '
        Me.Label40.Location = New System.Drawing.Point(0, 123)
        Me.Label40.Name = "Label40"
        Me.Label40.Size = New System.Drawing.Size(81, 19)
        Me.Label40.TabIndex = 30
        Me.Label40.Text = "Filename format"
        '
        'txtExportFilenameFormat
        '
        Me.txtExportFilenameFormat.ContextMenuStrip = Me.cmsExportFilenameFormat
        Me.txtExportFilenameFormat.Location = New System.Drawing.Point(87, 120)
        Me.txtExportFilenameFormat.Name = "txtExportFilenameFormat"
        Me.txtExportFilenameFormat.Size = New System.Drawing.Size(412, 20)
        Me.txtExportFilenameFormat.TabIndex = 19
        '
        'cmsExportFilenameFormat
        '
        Me.cmsExportFilenameFormat.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.cmsExportFilenameFormat.Name = "cmsExportFilenameFormat"
        Me.cmsExportFilenameFormat.Size = New System.Drawing.Size(61, 4)
        '
        'chkExportNRLs
        '
        Me.chkExportNRLs.AutoSize = True
        Me.chkExportNRLs.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.chkExportNRLs.Location = New System.Drawing.Point(453, 79)
        Me.chkExportNRLs.Name = "chkExportNRLs"
        Me.chkExportNRLs.Size = New System.Drawing.Size(204, 17)
        Me.chkExportNRLs.TabIndex = 17
        Me.chkExportNRLs.Text = "*Export attached NRLs as documents"
        Me.chkExportNRLs.UseVisualStyleBackColor = True
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(2, 36)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(60, 13)
        Me.Label27.TabIndex = 21
        Me.Label27.Text = "Export type"
        '
        'cbExportType
        '
        Me.cbExportType.AutoCompleteCustomSource.AddRange(New String() {"All Folders (Default)", "Flat File (No Folders)", "Workspace Flat File (Folder for each workspace)"})
        Me.cbExportType.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.cbExportType.FormattingEnabled = True
        Me.cbExportType.Items.AddRange(New Object() {"All Folders (Default)", "Flat File (No Folders)", "Workspace Flat File (Folder for each workspace)"})
        Me.cbExportType.Location = New System.Drawing.Point(88, 33)
        Me.cbExportType.Name = "cbExportType"
        Me.cbExportType.Size = New System.Drawing.Size(348, 21)
        Me.cbExportType.TabIndex = 8
        Me.cbExportType.Text = "All Folders (Default)"
        '
        'chkIgnoreDuplicateExports
        '
        Me.chkIgnoreDuplicateExports.AutoSize = True
        Me.chkIgnoreDuplicateExports.Location = New System.Drawing.Point(250, 97)
        Me.chkIgnoreDuplicateExports.Name = "chkIgnoreDuplicateExports"
        Me.chkIgnoreDuplicateExports.Size = New System.Drawing.Size(141, 17)
        Me.chkIgnoreDuplicateExports.TabIndex = 15
        Me.chkIgnoreDuplicateExports.Text = "Do not export duplicates"
        Me.ToolTip1.SetToolTip(Me.chkIgnoreDuplicateExports, "Do not export the document if it has previously been exported to the same location" &
        " unless it has been updated in iManage")
        Me.chkIgnoreDuplicateExports.UseVisualStyleBackColor = True
        '
        'chkSkipSearchFolders
        '
        Me.chkSkipSearchFolders.AutoSize = True
        Me.chkSkipSearchFolders.Location = New System.Drawing.Point(87, 97)
        Me.chkSkipSearchFolders.Name = "chkSkipSearchFolders"
        Me.chkSkipSearchFolders.Size = New System.Drawing.Size(116, 17)
        Me.chkSkipSearchFolders.TabIndex = 12
        Me.chkSkipSearchFolders.Text = "Skip search folders"
        Me.ToolTip1.SetToolTip(Me.chkSkipSearchFolders, "Do not export any search folders encountered during the export")
        Me.chkSkipSearchFolders.UseVisualStyleBackColor = True
        '
        'chkOrphaned
        '
        Me.chkOrphaned.AutoSize = True
        Me.chkOrphaned.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.chkOrphaned.Location = New System.Drawing.Point(453, 97)
        Me.chkOrphaned.Name = "chkOrphaned"
        Me.chkOrphaned.Size = New System.Drawing.Size(163, 17)
        Me.chkOrphaned.TabIndex = 18
        Me.chkOrphaned.Text = "*Export orphaned documents"
        Me.ToolTip1.SetToolTip(Me.chkOrphaned, "Export matching documents that are not in the workspace")
        Me.chkOrphaned.UseVisualStyleBackColor = True
        '
        'chkLatestVersionsOnly
        '
        Me.chkLatestVersionsOnly.AutoSize = True
        Me.chkLatestVersionsOnly.Location = New System.Drawing.Point(250, 79)
        Me.chkLatestVersionsOnly.Name = "chkLatestVersionsOnly"
        Me.chkLatestVersionsOnly.Size = New System.Drawing.Size(119, 17)
        Me.chkLatestVersionsOnly.TabIndex = 14
        Me.chkLatestVersionsOnly.Text = "Latest versions only"
        Me.chkLatestVersionsOnly.UseVisualStyleBackColor = True
        '
        'btnExportLocation
        '
        Me.btnExportLocation.Location = New System.Drawing.Point(588, 9)
        Me.btnExportLocation.Name = "btnExportLocation"
        Me.btnExportLocation.Size = New System.Drawing.Size(95, 20)
        Me.btnExportLocation.TabIndex = 9
        Me.btnExportLocation.Text = "Select location"
        Me.btnExportLocation.UseVisualStyleBackColor = True
        '
        'chkSkipEmptyFolders
        '
        Me.chkSkipEmptyFolders.AutoSize = True
        Me.chkSkipEmptyFolders.Checked = True
        Me.chkSkipEmptyFolders.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSkipEmptyFolders.Location = New System.Drawing.Point(87, 79)
        Me.chkSkipEmptyFolders.Name = "chkSkipEmptyFolders"
        Me.chkSkipEmptyFolders.Size = New System.Drawing.Size(112, 17)
        Me.chkSkipEmptyFolders.TabIndex = 11
        Me.chkSkipEmptyFolders.Text = "Skip empty folders"
        Me.ToolTip1.SetToolTip(Me.chkSkipEmptyFolders, "Do not create empty folders in export location")
        Me.chkSkipEmptyFolders.UseVisualStyleBackColor = True
        '
        'chkDocs
        '
        Me.chkDocs.AutoSize = True
        Me.chkDocs.Checked = True
        Me.chkDocs.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDocs.Location = New System.Drawing.Point(88, 60)
        Me.chkDocs.Name = "chkDocs"
        Me.chkDocs.Size = New System.Drawing.Size(111, 17)
        Me.chkDocs.TabIndex = 10
        Me.chkDocs.Text = "Export documents"
        Me.chkDocs.UseVisualStyleBackColor = True
        '
        'txtExportTo
        '
        Me.txtExportTo.Enabled = False
        Me.txtExportTo.Location = New System.Drawing.Point(88, 10)
        Me.txtExportTo.Name = "txtExportTo"
        Me.txtExportTo.Size = New System.Drawing.Size(494, 20)
        Me.txtExportTo.TabIndex = 7
        '
        'chkAttachments
        '
        Me.chkAttachments.AutoSize = True
        Me.chkAttachments.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.chkAttachments.Location = New System.Drawing.Point(453, 60)
        Me.chkAttachments.Name = "chkAttachments"
        Me.chkAttachments.Size = New System.Drawing.Size(204, 17)
        Me.chkAttachments.TabIndex = 16
        Me.chkAttachments.Text = "*Export email attachments (inc. NRLs)"
        Me.chkAttachments.UseVisualStyleBackColor = True
        '
        'chkEmails
        '
        Me.chkEmails.AutoSize = True
        Me.chkEmails.Checked = True
        Me.chkEmails.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEmails.Location = New System.Drawing.Point(250, 60)
        Me.chkEmails.Name = "chkEmails"
        Me.chkEmails.Size = New System.Drawing.Size(88, 17)
        Me.chkEmails.TabIndex = 13
        Me.chkEmails.Text = "Export emails"
        Me.chkEmails.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(2, 13)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(80, 13)
        Me.Label4.TabIndex = 11
        Me.Label4.Text = "Export directory"
        '
        'tpImportOptions
        '
        Me.tpImportOptions.BackColor = System.Drawing.Color.White
        Me.tpImportOptions.Controls.Add(Me.chkImportKnownOnly)
        Me.tpImportOptions.Controls.Add(Me.chkExtractZipFiles)
        Me.tpImportOptions.Controls.Add(Me.Label30)
        Me.tpImportOptions.Controls.Add(Me.cbEmailDocClass)
        Me.tpImportOptions.Controls.Add(Me.Label26)
        Me.tpImportOptions.Controls.Add(Me.cbDocSubClass)
        Me.tpImportOptions.Controls.Add(Me.lblSupervisedInfo)
        Me.tpImportOptions.Controls.Add(Me.chkSupervisedImport)
        Me.tpImportOptions.Controls.Add(Me.chkDeleteDuplicates)
        Me.tpImportOptions.Controls.Add(Me.chkCheckForDuplicates)
        Me.tpImportOptions.Controls.Add(Me.cbAuthor)
        Me.tpImportOptions.Controls.Add(Me.cbDocClass)
        Me.tpImportOptions.Controls.Add(Me.rbCopy)
        Me.tpImportOptions.Controls.Add(Me.rbMove)
        Me.tpImportOptions.Controls.Add(Me.Label15)
        Me.tpImportOptions.Controls.Add(Me.Label14)
        Me.tpImportOptions.Location = New System.Drawing.Point(4, 22)
        Me.tpImportOptions.Name = "tpImportOptions"
        Me.tpImportOptions.Padding = New System.Windows.Forms.Padding(3)
        Me.tpImportOptions.Size = New System.Drawing.Size(689, 141)
        Me.tpImportOptions.TabIndex = 1
        Me.tpImportOptions.Text = "Import Options"
        '
        'chkImportKnownOnly
        '
        Me.chkImportKnownOnly.AutoSize = True
        Me.chkImportKnownOnly.Location = New System.Drawing.Point(311, 116)
        Me.chkImportKnownOnly.Name = "chkImportKnownOnly"
        Me.chkImportKnownOnly.Size = New System.Drawing.Size(165, 17)
        Me.chkImportKnownOnly.TabIndex = 15
        Me.chkImportKnownOnly.Text = "Import known extensions only"
        Me.chkImportKnownOnly.UseVisualStyleBackColor = True
        '
        'chkExtractZipFiles
        '
        Me.chkExtractZipFiles.AutoSize = True
        Me.chkExtractZipFiles.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.chkExtractZipFiles.Location = New System.Drawing.Point(311, 73)
        Me.chkExtractZipFiles.Name = "chkExtractZipFiles"
        Me.chkExtractZipFiles.Size = New System.Drawing.Size(222, 17)
        Me.chkExtractZipFiles.TabIndex = 20
        Me.chkExtractZipFiles.Text = "*Extract files from ZIP files when importing"
        Me.chkExtractZipFiles.UseVisualStyleBackColor = True
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Location = New System.Drawing.Point(6, 71)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(96, 13)
        Me.Label30.TabIndex = 19
        Me.Label30.Text = "Default Email class"
        '
        'cbEmailDocClass
        '
        Me.cbEmailDocClass.FormattingEnabled = True
        Me.cbEmailDocClass.Location = New System.Drawing.Point(105, 68)
        Me.cbEmailDocClass.Name = "cbEmailDocClass"
        Me.cbEmailDocClass.Size = New System.Drawing.Size(154, 21)
        Me.cbEmailDocClass.TabIndex = 12
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(6, 43)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(88, 13)
        Me.Label26.TabIndex = 17
        Me.Label26.Text = "Default sub class"
        '
        'cbDocSubClass
        '
        Me.cbDocSubClass.FormattingEnabled = True
        Me.cbDocSubClass.Location = New System.Drawing.Point(105, 40)
        Me.cbDocSubClass.Name = "cbDocSubClass"
        Me.cbDocSubClass.Size = New System.Drawing.Size(154, 21)
        Me.cbDocSubClass.TabIndex = 11
        '
        'lblSupervisedInfo
        '
        Me.lblSupervisedInfo.AutoSize = True
        Me.lblSupervisedInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSupervisedInfo.ForeColor = System.Drawing.Color.Blue
        Me.lblSupervisedInfo.Location = New System.Drawing.Point(458, 96)
        Me.lblSupervisedInfo.Name = "lblSupervisedInfo"
        Me.lblSupervisedInfo.Size = New System.Drawing.Size(39, 13)
        Me.lblSupervisedInfo.TabIndex = 15
        Me.lblSupervisedInfo.Text = "Details"
        Me.ToolTip1.SetToolTip(Me.lblSupervisedInfo, "Set create and edit dates to file dates. Only enabled when logged in using iManag" &
        "e login and a member of the NRTADMIN group in all databases.")
        '
        'chkSupervisedImport
        '
        Me.chkSupervisedImport.AutoSize = True
        Me.chkSupervisedImport.Enabled = False
        Me.chkSupervisedImport.Location = New System.Drawing.Point(311, 95)
        Me.chkSupervisedImport.Name = "chkSupervisedImport"
        Me.chkSupervisedImport.Size = New System.Drawing.Size(141, 17)
        Me.chkSupervisedImport.TabIndex = 14
        Me.chkSupervisedImport.Text = "Supervised Import Mode"
        Me.chkSupervisedImport.UseVisualStyleBackColor = True
        '
        'chkDeleteDuplicates
        '
        Me.chkDeleteDuplicates.AutoSize = True
        Me.chkDeleteDuplicates.Location = New System.Drawing.Point(311, 51)
        Me.chkDeleteDuplicates.Name = "chkDeleteDuplicates"
        Me.chkDeleteDuplicates.Size = New System.Drawing.Size(192, 17)
        Me.chkDeleteDuplicates.TabIndex = 13
        Me.chkDeleteDuplicates.Text = "Delete source file if duplicate found"
        Me.chkDeleteDuplicates.UseVisualStyleBackColor = True
        '
        'chkCheckForDuplicates
        '
        Me.chkCheckForDuplicates.AutoSize = True
        Me.chkCheckForDuplicates.Location = New System.Drawing.Point(311, 30)
        Me.chkCheckForDuplicates.Name = "chkCheckForDuplicates"
        Me.chkCheckForDuplicates.Size = New System.Drawing.Size(219, 17)
        Me.chkCheckForDuplicates.TabIndex = 12
        Me.chkCheckForDuplicates.Text = "Check for duplicates (in same folder only)"
        Me.chkCheckForDuplicates.UseVisualStyleBackColor = True
        '
        'cbAuthor
        '
        Me.cbAuthor.FormattingEnabled = True
        Me.cbAuthor.Location = New System.Drawing.Point(105, 97)
        Me.cbAuthor.Name = "cbAuthor"
        Me.cbAuthor.Size = New System.Drawing.Size(154, 21)
        Me.cbAuthor.TabIndex = 13
        '
        'cbDocClass
        '
        Me.cbDocClass.CausesValidation = False
        Me.cbDocClass.FormattingEnabled = True
        Me.cbDocClass.Location = New System.Drawing.Point(105, 12)
        Me.cbDocClass.Name = "cbDocClass"
        Me.cbDocClass.Size = New System.Drawing.Size(154, 21)
        Me.cbDocClass.Sorted = True
        Me.cbDocClass.TabIndex = 10
        '
        'rbCopy
        '
        Me.rbCopy.AutoSize = True
        Me.rbCopy.Checked = True
        Me.rbCopy.Location = New System.Drawing.Point(369, 9)
        Me.rbCopy.Name = "rbCopy"
        Me.rbCopy.Size = New System.Drawing.Size(49, 17)
        Me.rbCopy.TabIndex = 7
        Me.rbCopy.TabStop = True
        Me.rbCopy.Text = "Copy"
        Me.rbCopy.UseVisualStyleBackColor = True
        '
        'rbMove
        '
        Me.rbMove.AutoSize = True
        Me.rbMove.Location = New System.Drawing.Point(311, 9)
        Me.rbMove.Name = "rbMove"
        Me.rbMove.Size = New System.Drawing.Size(52, 17)
        Me.rbMove.TabIndex = 6
        Me.rbMove.Text = "Move"
        Me.rbMove.UseVisualStyleBackColor = True
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(6, 100)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(74, 13)
        Me.Label15.TabIndex = 3
        Me.Label15.Text = "Default author"
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(6, 15)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(89, 13)
        Me.Label14.TabIndex = 0
        Me.Label14.Text = "Default doc class"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'tpAdvancedOptions
        '
        Me.tpAdvancedOptions.BackColor = System.Drawing.Color.White
        Me.tpAdvancedOptions.Controls.Add(Me.Label35)
        Me.tpAdvancedOptions.Controls.Add(Me.rbExportUsingFolderEndpoint)
        Me.tpAdvancedOptions.Controls.Add(Me.rbExportUsingDocumentEndpoint)
        Me.tpAdvancedOptions.Controls.Add(Me.Label34)
        Me.tpAdvancedOptions.Controls.Add(Me.txtNonDocItemLimit)
        Me.tpAdvancedOptions.Controls.Add(Me.chkUseLongFilePaths)
        Me.tpAdvancedOptions.Controls.Add(Me.Label37)
        Me.tpAdvancedOptions.Controls.Add(Me.Label36)
        Me.tpAdvancedOptions.Controls.Add(Me.cboEmailEdited)
        Me.tpAdvancedOptions.Controls.Add(Me.cboEmailCreated)
        Me.tpAdvancedOptions.Controls.Add(Me.Label25)
        Me.tpAdvancedOptions.Controls.Add(Me.txtPauseTime)
        Me.tpAdvancedOptions.Controls.Add(Me.txtTimeout)
        Me.tpAdvancedOptions.Controls.Add(Me.Label24)
        Me.tpAdvancedOptions.Controls.Add(Me.txtBatchSize)
        Me.tpAdvancedOptions.Controls.Add(Me.Label22)
        Me.tpAdvancedOptions.Controls.Add(Me.chkDebug)
        Me.tpAdvancedOptions.Location = New System.Drawing.Point(4, 22)
        Me.tpAdvancedOptions.Name = "tpAdvancedOptions"
        Me.tpAdvancedOptions.Size = New System.Drawing.Size(689, 141)
        Me.tpAdvancedOptions.TabIndex = 2
        Me.tpAdvancedOptions.Text = "Advanced Options"
        '
        'Label35
        '
        Me.Label35.AutoSize = True
        Me.Label35.ForeColor = System.Drawing.Color.Green
        Me.Label35.Location = New System.Drawing.Point(11, 74)
        Me.Label35.Name = "Label35"
        Me.Label35.Size = New System.Drawing.Size(209, 13)
        Me.Label35.TabIndex = 17
        Me.Label35.Text = "The folder endpoint can stop timeout errors"
        '
        'rbExportUsingFolderEndpoint
        '
        Me.rbExportUsingFolderEndpoint.AutoSize = True
        Me.rbExportUsingFolderEndpoint.Location = New System.Drawing.Point(199, 53)
        Me.rbExportUsingFolderEndpoint.Name = "rbExportUsingFolderEndpoint"
        Me.rbExportUsingFolderEndpoint.Size = New System.Drawing.Size(159, 17)
        Me.rbExportUsingFolderEndpoint.TabIndex = 16
        Me.rbExportUsingFolderEndpoint.TabStop = True
        Me.rbExportUsingFolderEndpoint.Text = "Export using Folder endpoint"
        Me.rbExportUsingFolderEndpoint.UseVisualStyleBackColor = True
        '
        'rbExportUsingDocumentEndpoint
        '
        Me.rbExportUsingDocumentEndpoint.AutoSize = True
        Me.rbExportUsingDocumentEndpoint.Location = New System.Drawing.Point(14, 53)
        Me.rbExportUsingDocumentEndpoint.Name = "rbExportUsingDocumentEndpoint"
        Me.rbExportUsingDocumentEndpoint.Size = New System.Drawing.Size(179, 17)
        Me.rbExportUsingDocumentEndpoint.TabIndex = 15
        Me.rbExportUsingDocumentEndpoint.TabStop = True
        Me.rbExportUsingDocumentEndpoint.Text = "Export using Document endpoint"
        Me.rbExportUsingDocumentEndpoint.UseVisualStyleBackColor = True
        '
        'Label34
        '
        Me.Label34.AutoSize = True
        Me.Label34.Location = New System.Drawing.Point(426, 121)
        Me.Label34.Name = "Label34"
        Me.Label34.Size = New System.Drawing.Size(90, 13)
        Me.Label34.TabIndex = 14
        Me.Label34.Text = "Non doc item limit"
        '
        'txtNonDocItemLimit
        '
        Me.txtNonDocItemLimit.Location = New System.Drawing.Point(522, 118)
        Me.txtNonDocItemLimit.Name = "txtNonDocItemLimit"
        Me.txtNonDocItemLimit.Size = New System.Drawing.Size(100, 20)
        Me.txtNonDocItemLimit.TabIndex = 13
        '
        'chkUseLongFilePaths
        '
        Me.chkUseLongFilePaths.AutoSize = True
        Me.chkUseLongFilePaths.Location = New System.Drawing.Point(14, 32)
        Me.chkUseLongFilePaths.Name = "chkUseLongFilePaths"
        Me.chkUseLongFilePaths.Size = New System.Drawing.Size(162, 17)
        Me.chkUseLongFilePaths.TabIndex = 12
        Me.chkUseLongFilePaths.Text = "Export Using Long File Paths"
        Me.chkUseLongFilePaths.UseVisualStyleBackColor = True
        '
        'Label37
        '
        Me.Label37.AutoSize = True
        Me.Label37.Location = New System.Drawing.Point(380, 36)
        Me.Label37.Name = "Label37"
        Me.Label37.Size = New System.Drawing.Size(136, 13)
        Me.Label37.TabIndex = 11
        Me.Label37.Text = "Exported Email Edited Date"
        '
        'Label36
        '
        Me.Label36.AutoSize = True
        Me.Label36.Location = New System.Drawing.Point(373, 13)
        Me.Label36.Name = "Label36"
        Me.Label36.Size = New System.Drawing.Size(143, 13)
        Me.Label36.TabIndex = 10
        Me.Label36.Text = "Exported Email Created Date"
        '
        'cboEmailEdited
        '
        Me.cboEmailEdited.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboEmailEdited.FormattingEnabled = True
        Me.cboEmailEdited.Items.AddRange(New Object() {"Profile edited date/time", "Email sent date/time", "Email received date/time"})
        Me.cboEmailEdited.Location = New System.Drawing.Point(522, 28)
        Me.cboEmailEdited.Name = "cboEmailEdited"
        Me.cboEmailEdited.Size = New System.Drawing.Size(153, 21)
        Me.cboEmailEdited.TabIndex = 9
        '
        'cboEmailCreated
        '
        Me.cboEmailCreated.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboEmailCreated.Items.AddRange(New Object() {"Profile created date/time", "Email sent date/time", "Email received date/time"})
        Me.cboEmailCreated.Location = New System.Drawing.Point(522, 5)
        Me.cboEmailCreated.Name = "cboEmailCreated"
        Me.cboEmailCreated.Size = New System.Drawing.Size(153, 21)
        Me.cboEmailCreated.TabIndex = 8
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(408, 100)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(108, 13)
        Me.Label25.TabIndex = 7
        Me.Label25.Text = "Pause time (seconds)"
        '
        'txtPauseTime
        '
        Me.txtPauseTime.Location = New System.Drawing.Point(522, 97)
        Me.txtPauseTime.Name = "txtPauseTime"
        Me.txtPauseTime.Size = New System.Drawing.Size(100, 20)
        Me.txtPauseTime.TabIndex = 6
        '
        'txtTimeout
        '
        Me.txtTimeout.Location = New System.Drawing.Point(522, 74)
        Me.txtTimeout.Name = "txtTimeout"
        Me.txtTimeout.Size = New System.Drawing.Size(100, 20)
        Me.txtTimeout.TabIndex = 5
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(422, 77)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(94, 13)
        Me.Label24.TabIndex = 4
        Me.Label24.Text = "Timeout (seconds)"
        '
        'txtBatchSize
        '
        Me.txtBatchSize.Location = New System.Drawing.Point(522, 52)
        Me.txtBatchSize.Name = "txtBatchSize"
        Me.txtBatchSize.Size = New System.Drawing.Size(100, 20)
        Me.txtBatchSize.TabIndex = 2
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(458, 55)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(58, 13)
        Me.Label22.TabIndex = 1
        Me.Label22.Text = "Batch Size"
        '
        'chkDebug
        '
        Me.chkDebug.AutoSize = True
        Me.chkDebug.Location = New System.Drawing.Point(14, 9)
        Me.chkDebug.Name = "chkDebug"
        Me.chkDebug.Size = New System.Drawing.Size(99, 17)
        Me.chkDebug.TabIndex = 0
        Me.chkDebug.Text = "Debug Logging"
        Me.chkDebug.UseVisualStyleBackColor = True
        '
        'tpExportReporting
        '
        Me.tpExportReporting.Controls.Add(Me.TabControl3)
        Me.tpExportReporting.Controls.Add(Me.lblExportReporting)
        Me.tpExportReporting.Controls.Add(Me.btnSaveReportSettings)
        Me.tpExportReporting.Controls.Add(Me.btnTestReport)
        Me.tpExportReporting.Location = New System.Drawing.Point(4, 22)
        Me.tpExportReporting.Name = "tpExportReporting"
        Me.tpExportReporting.Size = New System.Drawing.Size(689, 141)
        Me.tpExportReporting.TabIndex = 3
        Me.tpExportReporting.Text = "*Export Reporting"
        Me.tpExportReporting.UseVisualStyleBackColor = True
        '
        'TabControl3
        '
        Me.TabControl3.Controls.Add(Me.TabPage1)
        Me.TabControl3.Controls.Add(Me.TabPage2)
        Me.TabControl3.Controls.Add(Me.TabPage3)
        Me.TabControl3.Location = New System.Drawing.Point(3, 3)
        Me.TabControl3.Name = "TabControl3"
        Me.TabControl3.SelectedIndex = 0
        Me.TabControl3.Size = New System.Drawing.Size(686, 112)
        Me.TabControl3.TabIndex = 17
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.txtHTMLHeader)
        Me.TabPage1.Controls.Add(Me.chkWorkspaceReports)
        Me.TabPage1.Controls.Add(Me.chkExportReport)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(678, 86)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Enable Reports"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'txtHTMLHeader
        '
        Me.txtHTMLHeader.Location = New System.Drawing.Point(473, 6)
        Me.txtHTMLHeader.Name = "txtHTMLHeader"
        Me.txtHTMLHeader.Size = New System.Drawing.Size(199, 20)
        Me.txtHTMLHeader.TabIndex = 19
        Me.txtHTMLHeader.Text = resources.GetString("txtHTMLHeader.Text")
        Me.txtHTMLHeader.Visible = False
        '
        'chkWorkspaceReports
        '
        Me.chkWorkspaceReports.AutoSize = True
        Me.chkWorkspaceReports.Location = New System.Drawing.Point(6, 29)
        Me.chkWorkspaceReports.Name = "chkWorkspaceReports"
        Me.chkWorkspaceReports.Size = New System.Drawing.Size(194, 17)
        Me.chkWorkspaceReports.TabIndex = 18
        Me.chkWorkspaceReports.Text = "Create individual workspace reports"
        Me.chkWorkspaceReports.UseVisualStyleBackColor = True
        '
        'chkExportReport
        '
        Me.chkExportReport.AutoSize = True
        Me.chkExportReport.Location = New System.Drawing.Point(7, 6)
        Me.chkExportReport.Name = "chkExportReport"
        Me.chkExportReport.Size = New System.Drawing.Size(126, 17)
        Me.chkExportReport.TabIndex = 17
        Me.chkExportReport.Text = "Enable export reports"
        Me.chkExportReport.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.Label33)
        Me.TabPage2.Controls.Add(Me.txtWidth)
        Me.TabPage2.Controls.Add(Me.btnSelectLogo)
        Me.TabPage2.Controls.Add(Me.txtReportLogo)
        Me.TabPage2.Controls.Add(Me.Label32)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(678, 86)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Logo"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'Label33
        '
        Me.Label33.AutoSize = True
        Me.Label33.Location = New System.Drawing.Point(28, 39)
        Me.Label33.Name = "Label33"
        Me.Label33.Size = New System.Drawing.Size(35, 13)
        Me.Label33.TabIndex = 18
        Me.Label33.Text = "Width"
        '
        'txtWidth
        '
        Me.txtWidth.Location = New System.Drawing.Point(72, 36)
        Me.txtWidth.Name = "txtWidth"
        Me.txtWidth.Size = New System.Drawing.Size(34, 20)
        Me.txtWidth.TabIndex = 17
        Me.txtWidth.Text = "300"
        '
        'btnSelectLogo
        '
        Me.btnSelectLogo.Location = New System.Drawing.Point(545, 7)
        Me.btnSelectLogo.Name = "btnSelectLogo"
        Me.btnSelectLogo.Size = New System.Drawing.Size(130, 23)
        Me.btnSelectLogo.TabIndex = 15
        Me.btnSelectLogo.Text = "Select Logo"
        Me.btnSelectLogo.UseVisualStyleBackColor = True
        '
        'txtReportLogo
        '
        Me.txtReportLogo.Enabled = False
        Me.txtReportLogo.Location = New System.Drawing.Point(71, 9)
        Me.txtReportLogo.Name = "txtReportLogo"
        Me.txtReportLogo.Size = New System.Drawing.Size(468, 20)
        Me.txtReportLogo.TabIndex = 14
        '
        'Label32
        '
        Me.Label32.AutoSize = True
        Me.Label32.Location = New System.Drawing.Point(3, 12)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(66, 13)
        Me.Label32.TabIndex = 13
        Me.Label32.Text = "Report Logo"
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.lblFontPreview)
        Me.TabPage3.Controls.Add(Me.Label39)
        Me.TabPage3.Controls.Add(Me.btnBrowseFonts)
        Me.TabPage3.Controls.Add(Me.nudFontSize)
        Me.TabPage3.Controls.Add(Me.btnSelectPrimaryColour)
        Me.TabPage3.Controls.Add(Me.txtPrimaryColour)
        Me.TabPage3.Controls.Add(Me.lblPrimaryColour)
        Me.TabPage3.Controls.Add(Me.btnSelectHighlightColour)
        Me.TabPage3.Controls.Add(Me.txtHighlightColour)
        Me.TabPage3.Controls.Add(Me.lblHighlightColour)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(678, 86)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Fonts"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'lblFontPreview
        '
        Me.lblFontPreview.AutoSize = True
        Me.lblFontPreview.Location = New System.Drawing.Point(328, 41)
        Me.lblFontPreview.Name = "lblFontPreview"
        Me.lblFontPreview.Size = New System.Drawing.Size(28, 13)
        Me.lblFontPreview.TabIndex = 38
        Me.lblFontPreview.Text = "Font"
        '
        'Label39
        '
        Me.Label39.AutoSize = True
        Me.Label39.Location = New System.Drawing.Point(593, 12)
        Me.Label39.Name = "Label39"
        Me.Label39.Size = New System.Drawing.Size(27, 13)
        Me.Label39.TabIndex = 36
        Me.Label39.Text = "Size"
        Me.Label39.Visible = False
        '
        'btnBrowseFonts
        '
        Me.btnBrowseFonts.Location = New System.Drawing.Point(325, 9)
        Me.btnBrowseFonts.Name = "btnBrowseFonts"
        Me.btnBrowseFonts.Size = New System.Drawing.Size(104, 20)
        Me.btnBrowseFonts.TabIndex = 32
        Me.btnBrowseFonts.Text = "Select Font"
        Me.btnBrowseFonts.UseVisualStyleBackColor = True
        '
        'nudFontSize
        '
        Me.nudFontSize.Location = New System.Drawing.Point(626, 10)
        Me.nudFontSize.Name = "nudFontSize"
        Me.nudFontSize.Size = New System.Drawing.Size(45, 20)
        Me.nudFontSize.TabIndex = 31
        Me.nudFontSize.Visible = False
        '
        'btnSelectPrimaryColour
        '
        Me.btnSelectPrimaryColour.Location = New System.Drawing.Point(186, 9)
        Me.btnSelectPrimaryColour.Name = "btnSelectPrimaryColour"
        Me.btnSelectPrimaryColour.Size = New System.Drawing.Size(96, 21)
        Me.btnSelectPrimaryColour.TabIndex = 29
        Me.btnSelectPrimaryColour.Text = "Select Colour"
        Me.btnSelectPrimaryColour.UseVisualStyleBackColor = True
        '
        'txtPrimaryColour
        '
        Me.txtPrimaryColour.Location = New System.Drawing.Point(107, 9)
        Me.txtPrimaryColour.Name = "txtPrimaryColour"
        Me.txtPrimaryColour.Size = New System.Drawing.Size(73, 20)
        Me.txtPrimaryColour.TabIndex = 28
        Me.txtPrimaryColour.Text = "6E2D91"
        '
        'lblPrimaryColour
        '
        Me.lblPrimaryColour.AutoSize = True
        Me.lblPrimaryColour.Location = New System.Drawing.Point(4, 12)
        Me.lblPrimaryColour.Name = "lblPrimaryColour"
        Me.lblPrimaryColour.Size = New System.Drawing.Size(93, 13)
        Me.lblPrimaryColour.TabIndex = 27
        Me.lblPrimaryColour.Text = "Primary text colour"
        '
        'btnSelectHighlightColour
        '
        Me.btnSelectHighlightColour.Location = New System.Drawing.Point(186, 34)
        Me.btnSelectHighlightColour.Name = "btnSelectHighlightColour"
        Me.btnSelectHighlightColour.Size = New System.Drawing.Size(96, 20)
        Me.btnSelectHighlightColour.TabIndex = 26
        Me.btnSelectHighlightColour.Text = "Select Colour"
        Me.btnSelectHighlightColour.UseVisualStyleBackColor = True
        '
        'txtHighlightColour
        '
        Me.txtHighlightColour.Location = New System.Drawing.Point(107, 34)
        Me.txtHighlightColour.Name = "txtHighlightColour"
        Me.txtHighlightColour.Size = New System.Drawing.Size(73, 20)
        Me.txtHighlightColour.TabIndex = 24
        Me.txtHighlightColour.Text = "6E2D91"
        '
        'lblHighlightColour
        '
        Me.lblHighlightColour.AutoSize = True
        Me.lblHighlightColour.Location = New System.Drawing.Point(4, 37)
        Me.lblHighlightColour.Name = "lblHighlightColour"
        Me.lblHighlightColour.Size = New System.Drawing.Size(80, 13)
        Me.lblHighlightColour.TabIndex = 23
        Me.lblHighlightColour.Text = "Highlight colour"
        '
        'lblExportReporting
        '
        Me.lblExportReporting.AutoSize = True
        Me.lblExportReporting.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.lblExportReporting.Location = New System.Drawing.Point(5, 120)
        Me.lblExportReporting.Name = "lblExportReporting"
        Me.lblExportReporting.Size = New System.Drawing.Size(191, 13)
        Me.lblExportReporting.TabIndex = 15
        Me.lblExportReporting.Text = "This is an Export Work Pro feature only"
        '
        'btnSaveReportSettings
        '
        Me.btnSaveReportSettings.Location = New System.Drawing.Point(556, 117)
        Me.btnSaveReportSettings.Name = "btnSaveReportSettings"
        Me.btnSaveReportSettings.Size = New System.Drawing.Size(130, 23)
        Me.btnSaveReportSettings.TabIndex = 13
        Me.btnSaveReportSettings.Text = "Save Report Settings"
        Me.btnSaveReportSettings.UseVisualStyleBackColor = True
        '
        'btnTestReport
        '
        Me.btnTestReport.Enabled = False
        Me.btnTestReport.Location = New System.Drawing.Point(444, 117)
        Me.btnTestReport.Name = "btnTestReport"
        Me.btnTestReport.Size = New System.Drawing.Size(106, 23)
        Me.btnTestReport.TabIndex = 3
        Me.btnTestReport.Text = "Test Report"
        Me.btnTestReport.UseVisualStyleBackColor = True
        '
        'tabMetadata
        '
        Me.tabMetadata.BackColor = System.Drawing.Color.White
        Me.tabMetadata.Controls.Add(Me.btnSaveMetadata)
        Me.tabMetadata.Controls.Add(Me.chkHeader)
        Me.tabMetadata.Controls.Add(Me.chkQuotes)
        Me.tabMetadata.Controls.Add(Me.Label6)
        Me.tabMetadata.Controls.Add(Me.cboDelimiter)
        Me.tabMetadata.Controls.Add(Me.PictureBox2)
        Me.tabMetadata.Controls.Add(Me.PictureBox1)
        Me.tabMetadata.Controls.Add(Me.lvmSelected)
        Me.tabMetadata.Controls.Add(Me.lvAvailable)
        Me.tabMetadata.Controls.Add(Me.chkMetadata)
        Me.tabMetadata.Location = New System.Drawing.Point(4, 22)
        Me.tabMetadata.Name = "tabMetadata"
        Me.tabMetadata.Size = New System.Drawing.Size(689, 459)
        Me.tabMetadata.TabIndex = 3
        Me.tabMetadata.Text = "Metadata"
        '
        'btnSaveMetadata
        '
        Me.btnSaveMetadata.Location = New System.Drawing.Point(295, 428)
        Me.btnSaveMetadata.Name = "btnSaveMetadata"
        Me.btnSaveMetadata.Size = New System.Drawing.Size(75, 23)
        Me.btnSaveMetadata.TabIndex = 13
        Me.btnSaveMetadata.Text = "Save"
        Me.btnSaveMetadata.UseVisualStyleBackColor = True
        '
        'chkHeader
        '
        Me.chkHeader.AutoSize = True
        Me.chkHeader.Location = New System.Drawing.Point(289, 12)
        Me.chkHeader.Name = "chkHeader"
        Me.chkHeader.Size = New System.Drawing.Size(81, 17)
        Me.chkHeader.TabIndex = 12
        Me.chkHeader.Text = "Header row"
        Me.chkHeader.UseVisualStyleBackColor = True
        '
        'chkQuotes
        '
        Me.chkQuotes.AutoSize = True
        Me.chkQuotes.Location = New System.Drawing.Point(174, 12)
        Me.chkQuotes.Name = "chkQuotes"
        Me.chkQuotes.Size = New System.Drawing.Size(82, 17)
        Me.chkQuotes.TabIndex = 11
        Me.chkQuotes.Text = "Add Quotes"
        Me.chkQuotes.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(439, 12)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(47, 13)
        Me.Label6.TabIndex = 10
        Me.Label6.Text = "Delimiter"
        '
        'cboDelimiter
        '
        Me.cboDelimiter.FormattingEnabled = True
        Me.cboDelimiter.Items.AddRange(New Object() {",", "|", "~", "Tab"})
        Me.cboDelimiter.Location = New System.Drawing.Point(513, 8)
        Me.cboDelimiter.Name = "cboDelimiter"
        Me.cboDelimiter.Size = New System.Drawing.Size(95, 21)
        Me.cboDelimiter.TabIndex = 9
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = My.Resources.Resources.arrowleft
        Me.PictureBox2.Location = New System.Drawing.Point(309, 186)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(59, 55)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox2.TabIndex = 8
        Me.PictureBox2.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.arrowright
        Me.PictureBox1.Location = New System.Drawing.Point(309, 101)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(59, 55)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 7
        Me.PictureBox1.TabStop = False
        '
        'lvmSelected
        '
        Me.lvmSelected.AllowDrop = True
        Me.lvmSelected.HideSelection = False
        Me.lvmSelected.Location = New System.Drawing.Point(432, 35)
        Me.lvmSelected.Name = "lvmSelected"
        Me.lvmSelected.Size = New System.Drawing.Size(229, 421)
        Me.lvmSelected.TabIndex = 6
        Me.lvmSelected.UseCompatibleStateImageBehavior = False
        '
        'lvAvailable
        '
        Me.lvAvailable.HideSelection = False
        Me.lvAvailable.Location = New System.Drawing.Point(19, 35)
        Me.lvAvailable.Name = "lvAvailable"
        Me.lvAvailable.Size = New System.Drawing.Size(222, 421)
        Me.lvAvailable.TabIndex = 5
        Me.lvAvailable.UseCompatibleStateImageBehavior = False
        '
        'chkMetadata
        '
        Me.chkMetadata.AutoSize = True
        Me.chkMetadata.Location = New System.Drawing.Point(28, 12)
        Me.chkMetadata.Name = "chkMetadata"
        Me.chkMetadata.Size = New System.Drawing.Size(103, 17)
        Me.chkMetadata.TabIndex = 4
        Me.chkMetadata.Text = "Export metadata"
        Me.chkMetadata.UseVisualStyleBackColor = True
        '
        'TabMarked
        '
        Me.TabMarked.Controls.Add(Me.btnCalulateExportSize)
        Me.TabMarked.Controls.Add(Me.btnClearMarked)
        Me.TabMarked.Controls.Add(Me.btnExportNow)
        Me.TabMarked.Controls.Add(Me.lvMarkedForExport)
        Me.TabMarked.Location = New System.Drawing.Point(4, 22)
        Me.TabMarked.Name = "TabMarked"
        Me.TabMarked.Size = New System.Drawing.Size(689, 459)
        Me.TabMarked.TabIndex = 4
        Me.TabMarked.Text = "Marked for export"
        Me.TabMarked.UseVisualStyleBackColor = True
        '
        'btnCalulateExportSize
        '
        Me.btnCalulateExportSize.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCalulateExportSize.Location = New System.Drawing.Point(463, 431)
        Me.btnCalulateExportSize.Name = "btnCalulateExportSize"
        Me.btnCalulateExportSize.Size = New System.Drawing.Size(115, 25)
        Me.btnCalulateExportSize.TabIndex = 5
        Me.btnCalulateExportSize.Text = "Calculate Export Size"
        Me.btnCalulateExportSize.UseVisualStyleBackColor = True
        '
        'btnClearMarked
        '
        Me.btnClearMarked.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnClearMarked.Location = New System.Drawing.Point(7, 430)
        Me.btnClearMarked.Name = "btnClearMarked"
        Me.btnClearMarked.Size = New System.Drawing.Size(86, 26)
        Me.btnClearMarked.TabIndex = 4
        Me.btnClearMarked.Text = "Clear all"
        Me.btnClearMarked.UseVisualStyleBackColor = True
        '
        'btnExportNow
        '
        Me.btnExportNow.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExportNow.Location = New System.Drawing.Point(587, 430)
        Me.btnExportNow.Name = "btnExportNow"
        Me.btnExportNow.Size = New System.Drawing.Size(94, 26)
        Me.btnExportNow.TabIndex = 3
        Me.btnExportNow.Text = "Export Now"
        Me.btnExportNow.UseVisualStyleBackColor = True
        '
        'lvMarkedForExport
        '
        Me.lvMarkedForExport.ContextMenuStrip = Me.ctmMarkedforExport
        Me.lvMarkedForExport.Dock = System.Windows.Forms.DockStyle.Top
        Me.lvMarkedForExport.HideSelection = False
        Me.lvMarkedForExport.LargeImageList = Me.ImageList1
        Me.lvMarkedForExport.Location = New System.Drawing.Point(0, 0)
        Me.lvMarkedForExport.Name = "lvMarkedForExport"
        Me.lvMarkedForExport.ShowItemToolTips = True
        Me.lvMarkedForExport.Size = New System.Drawing.Size(689, 425)
        Me.lvMarkedForExport.SmallImageList = Me.ImageList1
        Me.lvMarkedForExport.TabIndex = 2
        Me.lvMarkedForExport.UseCompatibleStateImageBehavior = False
        Me.lvMarkedForExport.View = System.Windows.Forms.View.List
        '
        'TabBrowse
        '
        Me.TabBrowse.Controls.Add(Me.GroupBox2)
        Me.TabBrowse.Location = New System.Drawing.Point(4, 22)
        Me.TabBrowse.Name = "TabBrowse"
        Me.TabBrowse.Padding = New System.Windows.Forms.Padding(3)
        Me.TabBrowse.Size = New System.Drawing.Size(689, 459)
        Me.TabBrowse.TabIndex = 1
        Me.TabBrowse.Text = "Search"
        Me.TabBrowse.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.BackColor = System.Drawing.Color.White
        Me.GroupBox2.Controls.Add(Me.btnExportSearch)
        Me.GroupBox2.Controls.Add(Me.txtCSVFile)
        Me.GroupBox2.Controls.Add(Me.btnCSVFile)
        Me.GroupBox2.Controls.Add(Me.lblSearchCount)
        Me.GroupBox2.Controls.Add(Me.tvSearch)
        Me.GroupBox2.Controls.Add(Me.Label13)
        Me.GroupBox2.Controls.Add(Me.Label12)
        Me.GroupBox2.Controls.Add(Me.txtSearchField3)
        Me.GroupBox2.Controls.Add(Me.txtSearchField2)
        Me.GroupBox2.Controls.Add(Me.Label11)
        Me.GroupBox2.Controls.Add(Me.Label10)
        Me.GroupBox2.Controls.Add(Me.cboSearchField3)
        Me.GroupBox2.Controls.Add(Me.cboSearchField2)
        Me.GroupBox2.Controls.Add(Me.Label9)
        Me.GroupBox2.Controls.Add(Me.txtSearchField1)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.cboSearchField1)
        Me.GroupBox2.Controls.Add(Me.btnAddSearchToMarked)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.cbxDatabases)
        Me.GroupBox2.Controls.Add(Me.btnWorkspaceSearch)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.txtSearch)
        Me.GroupBox2.Location = New System.Drawing.Point(14, 3)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(661, 453)
        Me.GroupBox2.TabIndex = 7
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Search for workspaces"
        '
        'btnExportSearch
        '
        Me.btnExportSearch.Location = New System.Drawing.Point(518, 431)
        Me.btnExportSearch.Name = "btnExportSearch"
        Me.btnExportSearch.Size = New System.Drawing.Size(137, 23)
        Me.btnExportSearch.TabIndex = 21
        Me.btnExportSearch.Text = "Export Search Results"
        Me.btnExportSearch.UseVisualStyleBackColor = True
        '
        'txtCSVFile
        '
        Me.txtCSVFile.Location = New System.Drawing.Point(126, 141)
        Me.txtCSVFile.Name = "txtCSVFile"
        Me.txtCSVFile.Size = New System.Drawing.Size(529, 20)
        Me.txtCSVFile.TabIndex = 20
        '
        'btnCSVFile
        '
        Me.btnCSVFile.Location = New System.Drawing.Point(5, 140)
        Me.btnCSVFile.Name = "btnCSVFile"
        Me.btnCSVFile.Size = New System.Drawing.Size(115, 21)
        Me.btnCSVFile.TabIndex = 19
        Me.btnCSVFile.Text = "Select CSV data file"
        Me.btnCSVFile.UseVisualStyleBackColor = True
        '
        'lblSearchCount
        '
        Me.lblSearchCount.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSearchCount.ForeColor = System.Drawing.Color.DarkRed
        Me.lblSearchCount.Location = New System.Drawing.Point(6, 432)
        Me.lblSearchCount.Name = "lblSearchCount"
        Me.lblSearchCount.Size = New System.Drawing.Size(100, 20)
        Me.lblSearchCount.TabIndex = 9
        Me.lblSearchCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tvSearch
        '
        Me.tvSearch.ContextMenuStrip = Me.ctmSearch
        Me.tvSearch.ImageIndex = 0
        Me.tvSearch.ImageList = Me.ImageList1
        Me.tvSearch.Indent = 20
        Me.tvSearch.ItemHeight = 22
        Me.tvSearch.Location = New System.Drawing.Point(5, 167)
        Me.tvSearch.Name = "tvSearch"
        Me.tvSearch.SelectedImageIndex = 0
        Me.tvSearch.ShowNodeToolTips = True
        Me.tvSearch.ShowRootLines = False
        Me.tvSearch.Size = New System.Drawing.Size(650, 261)
        Me.tvSearch.TabIndex = 18
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(9, 94)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(29, 13)
        Me.Label13.TabIndex = 17
        Me.Label13.Text = "Field"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(9, 70)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(29, 13)
        Me.Label12.TabIndex = 16
        Me.Label12.Text = "Field"
        '
        'txtSearchField3
        '
        Me.txtSearchField3.Location = New System.Drawing.Point(409, 86)
        Me.txtSearchField3.Name = "txtSearchField3"
        Me.txtSearchField3.Size = New System.Drawing.Size(245, 20)
        Me.txtSearchField3.TabIndex = 15
        Me.ToolTip1.SetToolTip(Me.txtSearchField3, "For CSV fields enter %csv1 %csv2 etc")
        '
        'txtSearchField2
        '
        Me.txtSearchField2.Location = New System.Drawing.Point(409, 64)
        Me.txtSearchField2.Name = "txtSearchField2"
        Me.txtSearchField2.Size = New System.Drawing.Size(245, 20)
        Me.txtSearchField2.TabIndex = 14
        Me.ToolTip1.SetToolTip(Me.txtSearchField2, "For CSV fields enter %csv1 %csv2 etc")
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(314, 89)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(56, 13)
        Me.Label11.TabIndex = 13
        Me.Label11.Text = "Search for"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(314, 67)
        Me.Label10.Name = "Label10"
        Me.Label10.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label10.Size = New System.Drawing.Size(56, 13)
        Me.Label10.TabIndex = 12
        Me.Label10.Text = "Search for"
        '
        'cboSearchField3
        '
        Me.cboSearchField3.FormattingEnabled = True
        Me.cboSearchField3.Location = New System.Drawing.Point(65, 89)
        Me.cboSearchField3.Name = "cboSearchField3"
        Me.cboSearchField3.Size = New System.Drawing.Size(193, 21)
        Me.cboSearchField3.TabIndex = 11
        '
        'cboSearchField2
        '
        Me.cboSearchField2.FormattingEnabled = True
        Me.cboSearchField2.Location = New System.Drawing.Point(65, 66)
        Me.cboSearchField2.Name = "cboSearchField2"
        Me.cboSearchField2.Size = New System.Drawing.Size(193, 21)
        Me.cboSearchField2.TabIndex = 10
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(314, 45)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(56, 13)
        Me.Label9.TabIndex = 9
        Me.Label9.Text = "Search for"
        '
        'txtSearchField1
        '
        Me.txtSearchField1.Location = New System.Drawing.Point(409, 42)
        Me.txtSearchField1.Name = "txtSearchField1"
        Me.txtSearchField1.Size = New System.Drawing.Size(245, 20)
        Me.txtSearchField1.TabIndex = 8
        Me.ToolTip1.SetToolTip(Me.txtSearchField1, "For CSV fields enter %csv1 %csv2 etc")
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(9, 46)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(29, 13)
        Me.Label8.TabIndex = 7
        Me.Label8.Text = "Field"
        '
        'cboSearchField1
        '
        Me.cboSearchField1.FormattingEnabled = True
        Me.cboSearchField1.Location = New System.Drawing.Point(65, 42)
        Me.cboSearchField1.Name = "cboSearchField1"
        Me.cboSearchField1.Size = New System.Drawing.Size(193, 21)
        Me.cboSearchField1.TabIndex = 6
        '
        'btnAddSearchToMarked
        '
        Me.btnAddSearchToMarked.Location = New System.Drawing.Point(409, 110)
        Me.btnAddSearchToMarked.Name = "btnAddSearchToMarked"
        Me.btnAddSearchToMarked.Size = New System.Drawing.Size(141, 21)
        Me.btnAddSearchToMarked.TabIndex = 5
        Me.btnAddSearchToMarked.Text = "Add search to marked list"
        Me.btnAddSearchToMarked.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(9, 23)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(53, 13)
        Me.Label7.TabIndex = 4
        Me.Label7.Text = "Database"
        '
        'cbxDatabases
        '
        Me.cbxDatabases.FormattingEnabled = True
        Me.cbxDatabases.Location = New System.Drawing.Point(65, 19)
        Me.cbxDatabases.Name = "cbxDatabases"
        Me.cbxDatabases.Size = New System.Drawing.Size(193, 21)
        Me.cbxDatabases.TabIndex = 3
        '
        'btnWorkspaceSearch
        '
        Me.btnWorkspaceSearch.Location = New System.Drawing.Point(592, 110)
        Me.btnWorkspaceSearch.Name = "btnWorkspaceSearch"
        Me.btnWorkspaceSearch.Size = New System.Drawing.Size(62, 21)
        Me.btnWorkspaceSearch.TabIndex = 2
        Me.btnWorkspaceSearch.Text = "Search"
        Me.btnWorkspaceSearch.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(314, 23)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(35, 13)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Name"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtSearch
        '
        Me.txtSearch.Location = New System.Drawing.Point(409, 20)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(245, 20)
        Me.txtSearch.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.txtSearch, "For CSV fields enter %csv1 %csv2 etc")
        '
        'TabMyMatters
        '
        Me.TabMyMatters.Controls.Add(Me.tvMyMatters)
        Me.TabMyMatters.Location = New System.Drawing.Point(4, 22)
        Me.TabMyMatters.Name = "TabMyMatters"
        Me.TabMyMatters.Padding = New System.Windows.Forms.Padding(3)
        Me.TabMyMatters.Size = New System.Drawing.Size(689, 459)
        Me.TabMyMatters.TabIndex = 0
        Me.TabMyMatters.Text = "My Workspaces"
        Me.TabMyMatters.UseVisualStyleBackColor = True
        '
        'tvMyMatters
        '
        Me.tvMyMatters.ContextMenuStrip = Me.ctmMyMatters
        Me.tvMyMatters.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvMyMatters.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvMyMatters.ImageIndex = 0
        Me.tvMyMatters.ImageList = Me.ImageList1
        Me.tvMyMatters.ItemHeight = 22
        Me.tvMyMatters.Location = New System.Drawing.Point(3, 3)
        Me.tvMyMatters.Name = "tvMyMatters"
        Me.tvMyMatters.SelectedImageIndex = 0
        Me.tvMyMatters.Size = New System.Drawing.Size(683, 453)
        Me.tvMyMatters.TabIndex = 0
        '
        'ctmMyMatters
        '
        Me.ctmMyMatters.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ctmMyMatters.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExportFromHereToolStripMenuItem, Me.CalculateSizeToolStripMenuItem, Me.MarkForExportToolStripMenuItem, Me.ToolStripSeparator1, Me.ImportFoldersToolStripMenuItem, Me.ImportFoldersAddToBatchImportToolStripMenuItem, Me.ImportFilesToolStripMenuItem, Me.ImportFromCSVToolStripMenuItem, Me.ImportFromZIPToolStripMenuItem, Me.ImportFromPSTToolStripMenuItem, Me.ToolStripSeparator4, Me.RefreshToolStripMenuItem})
        Me.ctmMyMatters.Name = "ctmMyMatters"
        Me.ctmMyMatters.Size = New System.Drawing.Size(271, 236)
        '
        'ExportFromHereToolStripMenuItem
        '
        Me.ExportFromHereToolStripMenuItem.Name = "ExportFromHereToolStripMenuItem"
        Me.ExportFromHereToolStripMenuItem.Size = New System.Drawing.Size(270, 22)
        Me.ExportFromHereToolStripMenuItem.Text = "Export Now"
        '
        'CalculateSizeToolStripMenuItem
        '
        Me.CalculateSizeToolStripMenuItem.Name = "CalculateSizeToolStripMenuItem"
        Me.CalculateSizeToolStripMenuItem.Size = New System.Drawing.Size(270, 22)
        Me.CalculateSizeToolStripMenuItem.Text = "Calculate Export Size"
        '
        'MarkForExportToolStripMenuItem
        '
        Me.MarkForExportToolStripMenuItem.Name = "MarkForExportToolStripMenuItem"
        Me.MarkForExportToolStripMenuItem.Size = New System.Drawing.Size(270, 22)
        Me.MarkForExportToolStripMenuItem.Text = "Mark for Export"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(267, 6)
        '
        'ImportFoldersToolStripMenuItem
        '
        Me.ImportFoldersToolStripMenuItem.Name = "ImportFoldersToolStripMenuItem"
        Me.ImportFoldersToolStripMenuItem.Size = New System.Drawing.Size(270, 22)
        Me.ImportFoldersToolStripMenuItem.Text = "Import Folders"
        '
        'ImportFoldersAddToBatchImportToolStripMenuItem
        '
        Me.ImportFoldersAddToBatchImportToolStripMenuItem.Name = "ImportFoldersAddToBatchImportToolStripMenuItem"
        Me.ImportFoldersAddToBatchImportToolStripMenuItem.Size = New System.Drawing.Size(270, 22)
        Me.ImportFoldersAddToBatchImportToolStripMenuItem.Text = "Import Folders (Add to Batch Import)"
        '
        'ImportFilesToolStripMenuItem
        '
        Me.ImportFilesToolStripMenuItem.Name = "ImportFilesToolStripMenuItem"
        Me.ImportFilesToolStripMenuItem.Size = New System.Drawing.Size(270, 22)
        Me.ImportFilesToolStripMenuItem.Text = "Import Files"
        '
        'ImportFromCSVToolStripMenuItem
        '
        Me.ImportFromCSVToolStripMenuItem.Name = "ImportFromCSVToolStripMenuItem"
        Me.ImportFromCSVToolStripMenuItem.Size = New System.Drawing.Size(270, 22)
        Me.ImportFromCSVToolStripMenuItem.Text = "Import from CSV"
        '
        'ImportFromZIPToolStripMenuItem
        '
        Me.ImportFromZIPToolStripMenuItem.Name = "ImportFromZIPToolStripMenuItem"
        Me.ImportFromZIPToolStripMenuItem.Size = New System.Drawing.Size(270, 22)
        Me.ImportFromZIPToolStripMenuItem.Text = "Import from ZIP"
        '
        'ImportFromPSTToolStripMenuItem
        '
        Me.ImportFromPSTToolStripMenuItem.Name = "ImportFromPSTToolStripMenuItem"
        Me.ImportFromPSTToolStripMenuItem.Size = New System.Drawing.Size(270, 22)
        Me.ImportFromPSTToolStripMenuItem.Text = "Import from PST"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(267, 6)
        '
        'RefreshToolStripMenuItem
        '
        Me.RefreshToolStripMenuItem.Name = "RefreshToolStripMenuItem"
        Me.RefreshToolStripMenuItem.Size = New System.Drawing.Size(270, 22)
        Me.RefreshToolStripMenuItem.Text = "Refresh"
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.TabMyMatters)
        Me.TabControl1.Controls.Add(Me.TabBrowse)
        Me.TabControl1.Controls.Add(Me.TabMarked)
        Me.TabControl1.Controls.Add(Me.tabMetadata)
        Me.TabControl1.Controls.Add(Me.tabImportCSV)
        Me.TabControl1.Controls.Add(Me.TabImportFromZIP)
        Me.TabControl1.Controls.Add(Me.TabPST)
        Me.TabControl1.Controls.Add(Me.tabBatchImports)
        Me.TabControl1.Controls.Add(Me.tabProgress)
        Me.TabControl1.Controls.Add(Me.tabExceptions)
        Me.TabControl1.Location = New System.Drawing.Point(3, 285)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(697, 485)
        Me.TabControl1.TabIndex = 2
        '
        'tabImportCSV
        '
        Me.tabImportCSV.BackColor = System.Drawing.Color.LightSteelBlue
        Me.tabImportCSV.Controls.Add(Me.lblImportProCSV)
        Me.tabImportCSV.Controls.Add(Me.Label28)
        Me.tabImportCSV.Controls.Add(Me.cboDelimiterImport)
        Me.tabImportCSV.Controls.Add(Me.TabControl2)
        Me.tabImportCSV.Controls.Add(Me.chkFirstRowFieldNames)
        Me.tabImportCSV.Controls.Add(Me.btnSelectCSVImportFile)
        Me.tabImportCSV.Controls.Add(Me.txtCSVImportFile)
        Me.tabImportCSV.Location = New System.Drawing.Point(4, 22)
        Me.tabImportCSV.Name = "tabImportCSV"
        Me.tabImportCSV.Size = New System.Drawing.Size(689, 459)
        Me.tabImportCSV.TabIndex = 6
        Me.tabImportCSV.Text = "*CSV Import"
        '
        'lblImportProCSV
        '
        Me.lblImportProCSV.AutoSize = True
        Me.lblImportProCSV.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.lblImportProCSV.Location = New System.Drawing.Point(15, 8)
        Me.lblImportProCSV.Name = "lblImportProCSV"
        Me.lblImportProCSV.Size = New System.Drawing.Size(487, 13)
        Me.lblImportProCSV.TabIndex = 13
        Me.lblImportProCSV.Text = "This is an Import Work Pro feature. You can test this, but the import will be lim" &
    "ited to 10 docs per folder"
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(556, 32)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(47, 13)
        Me.Label28.TabIndex = 12
        Me.Label28.Text = "Delimiter"
        '
        'cboDelimiterImport
        '
        Me.cboDelimiterImport.FormattingEnabled = True
        Me.cboDelimiterImport.Items.AddRange(New Object() {",", "|", "~", "Tab"})
        Me.cboDelimiterImport.Location = New System.Drawing.Point(609, 29)
        Me.cboDelimiterImport.Name = "cboDelimiterImport"
        Me.cboDelimiterImport.Size = New System.Drawing.Size(68, 21)
        Me.cboDelimiterImport.TabIndex = 11
        '
        'TabControl2
        '
        Me.TabControl2.Controls.Add(Me.tabCSVFieldMappings)
        Me.TabControl2.Controls.Add(Me.tabCSVFolders)
        Me.TabControl2.Location = New System.Drawing.Point(18, 76)
        Me.TabControl2.Name = "TabControl2"
        Me.TabControl2.SelectedIndex = 0
        Me.TabControl2.Size = New System.Drawing.Size(659, 387)
        Me.TabControl2.TabIndex = 7
        '
        'tabCSVFieldMappings
        '
        Me.tabCSVFieldMappings.BackColor = System.Drawing.Color.White
        Me.tabCSVFieldMappings.Controls.Add(Me.Label18)
        Me.tabCSVFieldMappings.Controls.Add(Me.lblWorkspaceID)
        Me.tabCSVFieldMappings.Controls.Add(Me.rbCSVImportIntoMetadataWorkspaces)
        Me.tabCSVFieldMappings.Controls.Add(Me.lblWorkspaceName)
        Me.tabCSVFieldMappings.Controls.Add(Me.rbCSVImportIntoWorkspace)
        Me.tabCSVFieldMappings.Controls.Add(Me.Label16)
        Me.tabCSVFieldMappings.Controls.Add(Me.lvCSVImportFieldMappings)
        Me.tabCSVFieldMappings.ForeColor = System.Drawing.Color.Green
        Me.tabCSVFieldMappings.Location = New System.Drawing.Point(4, 22)
        Me.tabCSVFieldMappings.Name = "tabCSVFieldMappings"
        Me.tabCSVFieldMappings.Padding = New System.Windows.Forms.Padding(3)
        Me.tabCSVFieldMappings.Size = New System.Drawing.Size(651, 361)
        Me.tabCSVFieldMappings.TabIndex = 0
        Me.tabCSVFieldMappings.Text = "Field Mappings"
        '
        'Label18
        '
        Me.Label18.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label18.Location = New System.Drawing.Point(6, 45)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(630, 2)
        Me.Label18.TabIndex = 14
        '
        'lblWorkspaceID
        '
        Me.lblWorkspaceID.AutoSize = True
        Me.lblWorkspaceID.ForeColor = System.Drawing.Color.DarkGreen
        Me.lblWorkspaceID.Location = New System.Drawing.Point(138, 10)
        Me.lblWorkspaceID.Name = "lblWorkspaceID"
        Me.lblWorkspaceID.Size = New System.Drawing.Size(76, 13)
        Me.lblWorkspaceID.TabIndex = 13
        Me.lblWorkspaceID.Text = "Workspace ID"
        '
        'rbCSVImportIntoMetadataWorkspaces
        '
        Me.rbCSVImportIntoMetadataWorkspaces.AutoSize = True
        Me.rbCSVImportIntoMetadataWorkspaces.Checked = True
        Me.rbCSVImportIntoMetadataWorkspaces.Location = New System.Drawing.Point(7, 50)
        Me.rbCSVImportIntoMetadataWorkspaces.Name = "rbCSVImportIntoMetadataWorkspaces"
        Me.rbCSVImportIntoMetadataWorkspaces.Size = New System.Drawing.Size(277, 17)
        Me.rbCSVImportIntoMetadataWorkspaces.TabIndex = 12
        Me.rbCSVImportIntoMetadataWorkspaces.TabStop = True
        Me.rbCSVImportIntoMetadataWorkspaces.Text = "Import into Workspaces located using metadata fields"
        Me.rbCSVImportIntoMetadataWorkspaces.UseVisualStyleBackColor = True
        '
        'lblWorkspaceName
        '
        Me.lblWorkspaceName.ForeColor = System.Drawing.Color.DarkGreen
        Me.lblWorkspaceName.Location = New System.Drawing.Point(24, 27)
        Me.lblWorkspaceName.Name = "lblWorkspaceName"
        Me.lblWorkspaceName.Size = New System.Drawing.Size(612, 20)
        Me.lblWorkspaceName.TabIndex = 11
        Me.lblWorkspaceName.Text = "Workspace name"
        '
        'rbCSVImportIntoWorkspace
        '
        Me.rbCSVImportIntoWorkspace.AutoSize = True
        Me.rbCSVImportIntoWorkspace.Location = New System.Drawing.Point(7, 8)
        Me.rbCSVImportIntoWorkspace.Name = "rbCSVImportIntoWorkspace"
        Me.rbCSVImportIntoWorkspace.Size = New System.Drawing.Size(135, 17)
        Me.rbCSVImportIntoWorkspace.TabIndex = 10
        Me.rbCSVImportIntoWorkspace.Text = "Import into Workspace:"
        Me.rbCSVImportIntoWorkspace.UseVisualStyleBackColor = True
        '
        'Label16
        '
        Me.Label16.Location = New System.Drawing.Point(6, 346)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(226, 20)
        Me.Label16.TabIndex = 9
        Me.Label16.Text = "Use checkbox to select workspace search fields"
        '
        'lvCSVImportFieldMappings
        '
        Me.lvCSVImportFieldMappings.CheckBoxes = True
        Me.lvCSVImportFieldMappings.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader6})
        Me.lvCSVImportFieldMappings.ContextMenuStrip = Me.ctmImportCSVFieldMappings
        Me.lvCSVImportFieldMappings.FullRowSelect = True
        Me.lvCSVImportFieldMappings.GridLines = True
        Me.lvCSVImportFieldMappings.HideSelection = False
        Me.lvCSVImportFieldMappings.Location = New System.Drawing.Point(6, 73)
        Me.lvCSVImportFieldMappings.Name = "lvCSVImportFieldMappings"
        Me.lvCSVImportFieldMappings.Size = New System.Drawing.Size(630, 270)
        Me.lvCSVImportFieldMappings.TabIndex = 7
        Me.lvCSVImportFieldMappings.UseCompatibleStateImageBehavior = False
        Me.lvCSVImportFieldMappings.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "CSV Field"
        Me.ColumnHeader1.Width = 160
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "iManage Field"
        Me.ColumnHeader2.Width = 160
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Default"
        Me.ColumnHeader3.Width = 180
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Text = "Version Import"
        Me.ColumnHeader6.Width = 140
        '
        'ctmImportCSVFieldMappings
        '
        Me.ctmImportCSVFieldMappings.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ctmImportCSVFieldMappings.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.IManageFieldToolStripMenuItem, Me.SetDefaultValueToolStripMenuItem, Me.VersionImportingToolStripMenuItem, Me.AddDatabaseNameToolStripMenuItem, Me.ClearMappingToolStripMenuItem, Me.ClearAllMappingsToolStripMenuItem, Me.SaveToolStripMenuItem, Me.LoadToolStripMenuItem})
        Me.ctmImportCSVFieldMappings.Name = "ctmImportCSVFieldMappings"
        Me.ctmImportCSVFieldMappings.Size = New System.Drawing.Size(200, 180)
        '
        'IManageFieldToolStripMenuItem
        '
        Me.IManageFieldToolStripMenuItem.Name = "IManageFieldToolStripMenuItem"
        Me.IManageFieldToolStripMenuItem.Size = New System.Drawing.Size(199, 22)
        Me.IManageFieldToolStripMenuItem.Text = "Set iManage Field"
        '
        'SetDefaultValueToolStripMenuItem
        '
        Me.SetDefaultValueToolStripMenuItem.Name = "SetDefaultValueToolStripMenuItem"
        Me.SetDefaultValueToolStripMenuItem.Size = New System.Drawing.Size(199, 22)
        Me.SetDefaultValueToolStripMenuItem.Text = "Set Default Value"
        '
        'VersionImportingToolStripMenuItem
        '
        Me.VersionImportingToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SetUniqueIdentifierFieldToolStripMenuItem, Me.SetVersionFieldToolStripMenuItem})
        Me.VersionImportingToolStripMenuItem.Name = "VersionImportingToolStripMenuItem"
        Me.VersionImportingToolStripMenuItem.Size = New System.Drawing.Size(199, 22)
        Me.VersionImportingToolStripMenuItem.Text = "Version Importing"
        '
        'SetUniqueIdentifierFieldToolStripMenuItem
        '
        Me.SetUniqueIdentifierFieldToolStripMenuItem.Name = "SetUniqueIdentifierFieldToolStripMenuItem"
        Me.SetUniqueIdentifierFieldToolStripMenuItem.Size = New System.Drawing.Size(209, 22)
        Me.SetUniqueIdentifierFieldToolStripMenuItem.Text = "Set Unique Identifier Field"
        '
        'SetVersionFieldToolStripMenuItem
        '
        Me.SetVersionFieldToolStripMenuItem.Name = "SetVersionFieldToolStripMenuItem"
        Me.SetVersionFieldToolStripMenuItem.Size = New System.Drawing.Size(209, 22)
        Me.SetVersionFieldToolStripMenuItem.Text = "Set Version Field"
        '
        'AddDatabaseNameToolStripMenuItem
        '
        Me.AddDatabaseNameToolStripMenuItem.Name = "AddDatabaseNameToolStripMenuItem"
        Me.AddDatabaseNameToolStripMenuItem.Size = New System.Drawing.Size(199, 22)
        Me.AddDatabaseNameToolStripMenuItem.Text = "Add Database Name"
        '
        'ClearMappingToolStripMenuItem
        '
        Me.ClearMappingToolStripMenuItem.Name = "ClearMappingToolStripMenuItem"
        Me.ClearMappingToolStripMenuItem.Size = New System.Drawing.Size(199, 22)
        Me.ClearMappingToolStripMenuItem.Text = "Clear Selected Mapping"
        '
        'ClearAllMappingsToolStripMenuItem
        '
        Me.ClearAllMappingsToolStripMenuItem.Name = "ClearAllMappingsToolStripMenuItem"
        Me.ClearAllMappingsToolStripMenuItem.Size = New System.Drawing.Size(199, 22)
        Me.ClearAllMappingsToolStripMenuItem.Text = "Clear All Mappings"
        '
        'SaveToolStripMenuItem
        '
        Me.SaveToolStripMenuItem.Name = "SaveToolStripMenuItem"
        Me.SaveToolStripMenuItem.Size = New System.Drawing.Size(199, 22)
        Me.SaveToolStripMenuItem.Text = "Save"
        '
        'LoadToolStripMenuItem
        '
        Me.LoadToolStripMenuItem.Name = "LoadToolStripMenuItem"
        Me.LoadToolStripMenuItem.Size = New System.Drawing.Size(199, 22)
        Me.LoadToolStripMenuItem.Text = "Load"
        '
        'tabCSVFolders
        '
        Me.tabCSVFolders.BackColor = System.Drawing.Color.White
        Me.tabCSVFolders.Controls.Add(Me.GroupBox3)
        Me.tabCSVFolders.Controls.Add(Me.txtWorkspaceFolder)
        Me.tabCSVFolders.Controls.Add(Me.Label17)
        Me.tabCSVFolders.Location = New System.Drawing.Point(4, 22)
        Me.tabCSVFolders.Name = "tabCSVFolders"
        Me.tabCSVFolders.Padding = New System.Windows.Forms.Padding(3)
        Me.tabCSVFolders.Size = New System.Drawing.Size(651, 361)
        Me.tabCSVFolders.TabIndex = 1
        Me.tabCSVFolders.Text = "Folder Filing"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.btnRunCSVImport)
        Me.GroupBox3.Controls.Add(Me.btnTestCSVImport)
        Me.GroupBox3.Controls.Add(Me.Label23)
        Me.GroupBox3.Controls.Add(Me.Label21)
        Me.GroupBox3.Controls.Add(Me.lvCSVFolderMappings)
        Me.GroupBox3.Controls.Add(Me.rbAddDocsToSameFolder)
        Me.GroupBox3.Controls.Add(Me.rbAddDocsToFilepathFolders)
        Me.GroupBox3.Controls.Add(Me.Label20)
        Me.GroupBox3.Controls.Add(Me.txtFolderPathStartNumber)
        Me.GroupBox3.Controls.Add(Me.btnGetCSVMetadata)
        Me.GroupBox3.Controls.Add(Me.Label19)
        Me.GroupBox3.Controls.Add(Me.rbAddDocsBasedonMetadataMap)
        Me.GroupBox3.Controls.Add(Me.cboFolderMetadataField)
        Me.GroupBox3.Location = New System.Drawing.Point(1, 36)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(534, 339)
        Me.GroupBox3.TabIndex = 8
        Me.GroupBox3.TabStop = False
        '
        'btnRunCSVImport
        '
        Me.btnRunCSVImport.Location = New System.Drawing.Point(10, 293)
        Me.btnRunCSVImport.Name = "btnRunCSVImport"
        Me.btnRunCSVImport.Size = New System.Drawing.Size(147, 23)
        Me.btnRunCSVImport.TabIndex = 17
        Me.btnRunCSVImport.Text = "Run Import"
        Me.btnRunCSVImport.UseVisualStyleBackColor = True
        '
        'btnTestCSVImport
        '
        Me.btnTestCSVImport.Location = New System.Drawing.Point(10, 264)
        Me.btnTestCSVImport.Name = "btnTestCSVImport"
        Me.btnTestCSVImport.Size = New System.Drawing.Size(147, 23)
        Me.btnTestCSVImport.TabIndex = 16
        Me.btnTestCSVImport.Text = "Check CSV Data"
        Me.btnTestCSVImport.UseVisualStyleBackColor = True
        '
        'Label23
        '
        Me.Label23.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label23.Location = New System.Drawing.Point(6, 65)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(520, 2)
        Me.Label23.TabIndex = 15
        '
        'Label21
        '
        Me.Label21.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label21.Location = New System.Drawing.Point(7, 34)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(520, 2)
        Me.Label21.TabIndex = 13
        '
        'lvCSVFolderMappings
        '
        Me.lvCSVFolderMappings.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader4, Me.ColumnHeader5})
        Me.lvCSVFolderMappings.ContextMenuStrip = Me.ctmFolderMappings
        Me.lvCSVFolderMappings.FullRowSelect = True
        Me.lvCSVFolderMappings.GridLines = True
        Me.lvCSVFolderMappings.HideSelection = False
        Me.lvCSVFolderMappings.Location = New System.Drawing.Point(168, 117)
        Me.lvCSVFolderMappings.Name = "lvCSVFolderMappings"
        Me.lvCSVFolderMappings.Size = New System.Drawing.Size(360, 199)
        Me.lvCSVFolderMappings.TabIndex = 10
        Me.lvCSVFolderMappings.UseCompatibleStateImageBehavior = False
        Me.lvCSVFolderMappings.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "CSV Data"
        Me.ColumnHeader4.Width = 150
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = "Folder"
        Me.ColumnHeader5.Width = 200
        '
        'ctmFolderMappings
        '
        Me.ctmFolderMappings.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.ctmFolderMappings.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AssignToFolderToolStripMenuItem, Me.SaveFolderMappingsToolStripMenuItem, Me.LoadFolderMappingsToolStripMenuItem})
        Me.ctmFolderMappings.Name = "ctmFolderMappings"
        Me.ctmFolderMappings.Size = New System.Drawing.Size(193, 70)
        '
        'AssignToFolderToolStripMenuItem
        '
        Me.AssignToFolderToolStripMenuItem.Name = "AssignToFolderToolStripMenuItem"
        Me.AssignToFolderToolStripMenuItem.Size = New System.Drawing.Size(192, 22)
        Me.AssignToFolderToolStripMenuItem.Text = "Assign to Folder..."
        '
        'SaveFolderMappingsToolStripMenuItem
        '
        Me.SaveFolderMappingsToolStripMenuItem.Name = "SaveFolderMappingsToolStripMenuItem"
        Me.SaveFolderMappingsToolStripMenuItem.Size = New System.Drawing.Size(192, 22)
        Me.SaveFolderMappingsToolStripMenuItem.Text = "Save Folder Mappings"
        '
        'LoadFolderMappingsToolStripMenuItem
        '
        Me.LoadFolderMappingsToolStripMenuItem.Name = "LoadFolderMappingsToolStripMenuItem"
        Me.LoadFolderMappingsToolStripMenuItem.Size = New System.Drawing.Size(192, 22)
        Me.LoadFolderMappingsToolStripMenuItem.Text = "Load Folder Mappings"
        '
        'rbAddDocsToSameFolder
        '
        Me.rbAddDocsToSameFolder.AutoSize = True
        Me.rbAddDocsToSameFolder.Checked = True
        Me.rbAddDocsToSameFolder.Location = New System.Drawing.Point(10, 14)
        Me.rbAddDocsToSameFolder.Name = "rbAddDocsToSameFolder"
        Me.rbAddDocsToSameFolder.Size = New System.Drawing.Size(296, 17)
        Me.rbAddDocsToSameFolder.TabIndex = 12
        Me.rbAddDocsToSameFolder.TabStop = True
        Me.rbAddDocsToSameFolder.Text = "Import all docs into the Workspace folder identified above"
        Me.rbAddDocsToSameFolder.UseVisualStyleBackColor = True
        '
        'rbAddDocsToFilepathFolders
        '
        Me.rbAddDocsToFilepathFolders.AutoSize = True
        Me.rbAddDocsToFilepathFolders.Location = New System.Drawing.Point(10, 40)
        Me.rbAddDocsToFilepathFolders.Name = "rbAddDocsToFilepathFolders"
        Me.rbAddDocsToFilepathFolders.Size = New System.Drawing.Size(314, 17)
        Me.rbAddDocsToFilepathFolders.TabIndex = 0
        Me.rbAddDocsToFilepathFolders.Text = "Use directories in file path as folders, starting at directory level"
        Me.rbAddDocsToFilepathFolders.UseVisualStyleBackColor = True
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(104, 118)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(53, 13)
        Me.Label20.TabIndex = 11
        Me.Label20.Text = "Mappings"
        '
        'txtFolderPathStartNumber
        '
        Me.txtFolderPathStartNumber.Location = New System.Drawing.Point(327, 39)
        Me.txtFolderPathStartNumber.Name = "txtFolderPathStartNumber"
        Me.txtFolderPathStartNumber.Size = New System.Drawing.Size(50, 20)
        Me.txtFolderPathStartNumber.TabIndex = 1
        '
        'btnGetCSVMetadata
        '
        Me.btnGetCSVMetadata.Location = New System.Drawing.Point(330, 88)
        Me.btnGetCSVMetadata.Name = "btnGetCSVMetadata"
        Me.btnGetCSVMetadata.Size = New System.Drawing.Size(75, 23)
        Me.btnGetCSVMetadata.TabIndex = 9
        Me.btnGetCSVMetadata.Text = "Get Values"
        Me.btnGetCSVMetadata.UseVisualStyleBackColor = True
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(104, 94)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(53, 13)
        Me.Label19.TabIndex = 8
        Me.Label19.Text = "CSV Field"
        '
        'rbAddDocsBasedonMetadataMap
        '
        Me.rbAddDocsBasedonMetadataMap.AutoSize = True
        Me.rbAddDocsBasedonMetadataMap.Location = New System.Drawing.Point(10, 70)
        Me.rbAddDocsBasedonMetadataMap.Name = "rbAddDocsBasedonMetadataMap"
        Me.rbAddDocsBasedonMetadataMap.Size = New System.Drawing.Size(163, 17)
        Me.rbAddDocsBasedonMetadataMap.TabIndex = 6
        Me.rbAddDocsBasedonMetadataMap.Text = "Based on CSV metadata field"
        Me.rbAddDocsBasedonMetadataMap.UseVisualStyleBackColor = True
        '
        'cboFolderMetadataField
        '
        Me.cboFolderMetadataField.FormattingEnabled = True
        Me.cboFolderMetadataField.Location = New System.Drawing.Point(168, 90)
        Me.cboFolderMetadataField.Name = "cboFolderMetadataField"
        Me.cboFolderMetadataField.Size = New System.Drawing.Size(156, 21)
        Me.cboFolderMetadataField.TabIndex = 7
        '
        'txtWorkspaceFolder
        '
        Me.txtWorkspaceFolder.Location = New System.Drawing.Point(169, 10)
        Me.txtWorkspaceFolder.Name = "txtWorkspaceFolder"
        Me.txtWorkspaceFolder.Size = New System.Drawing.Size(360, 20)
        Me.txtWorkspaceFolder.TabIndex = 4
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(3, 13)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(160, 13)
        Me.Label17.TabIndex = 3
        Me.Label17.Text = "Start Import at Workspace folder"
        '
        'chkFirstRowFieldNames
        '
        Me.chkFirstRowFieldNames.AutoSize = True
        Me.chkFirstRowFieldNames.Checked = True
        Me.chkFirstRowFieldNames.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkFirstRowFieldNames.Enabled = False
        Me.chkFirstRowFieldNames.Location = New System.Drawing.Point(124, 53)
        Me.chkFirstRowFieldNames.Name = "chkFirstRowFieldNames"
        Me.chkFirstRowFieldNames.Size = New System.Drawing.Size(164, 17)
        Me.chkFirstRowFieldNames.TabIndex = 3
        Me.chkFirstRowFieldNames.Text = "First row contains field names"
        Me.chkFirstRowFieldNames.UseVisualStyleBackColor = True
        '
        'btnSelectCSVImportFile
        '
        Me.btnSelectCSVImportFile.Location = New System.Drawing.Point(18, 27)
        Me.btnSelectCSVImportFile.Name = "btnSelectCSVImportFile"
        Me.btnSelectCSVImportFile.Size = New System.Drawing.Size(102, 23)
        Me.btnSelectCSVImportFile.TabIndex = 2
        Me.btnSelectCSVImportFile.Text = "Select CSV File"
        Me.btnSelectCSVImportFile.UseVisualStyleBackColor = True
        '
        'txtCSVImportFile
        '
        Me.txtCSVImportFile.Location = New System.Drawing.Point(124, 29)
        Me.txtCSVImportFile.Name = "txtCSVImportFile"
        Me.txtCSVImportFile.Size = New System.Drawing.Size(426, 20)
        Me.txtCSVImportFile.TabIndex = 1
        '
        'TabImportFromZIP
        '
        Me.TabImportFromZIP.BackColor = System.Drawing.Color.LightSteelBlue
        Me.TabImportFromZIP.Controls.Add(Me.chkRemoveZipExtension)
        Me.TabImportFromZIP.Controls.Add(Me.chkNestedZip)
        Me.TabImportFromZIP.Controls.Add(Me.chkViewZipFiles)
        Me.TabImportFromZIP.Controls.Add(Me.lvZipFiles)
        Me.TabImportFromZIP.Controls.Add(Me.lblImportProZIP)
        Me.TabImportFromZIP.Controls.Add(Me.btnReload)
        Me.TabImportFromZIP.Controls.Add(Me.Label29)
        Me.TabImportFromZIP.Controls.Add(Me.txtZIPPassword)
        Me.TabImportFromZIP.Controls.Add(Me.txtZipRootFolderType)
        Me.TabImportFromZIP.Controls.Add(Me.txtZipRootImportID)
        Me.TabImportFromZIP.Controls.Add(Me.lblImportZIPLocation)
        Me.TabImportFromZIP.Controls.Add(Me.tvZIPFolders)
        Me.TabImportFromZIP.Controls.Add(Me.btnSelectZIPFile)
        Me.TabImportFromZIP.Controls.Add(Me.txtZipFile)
        Me.TabImportFromZIP.Location = New System.Drawing.Point(4, 22)
        Me.TabImportFromZIP.Name = "TabImportFromZIP"
        Me.TabImportFromZIP.Size = New System.Drawing.Size(689, 459)
        Me.TabImportFromZIP.TabIndex = 8
        Me.TabImportFromZIP.Text = "*ZIP Import"
        '
        'chkRemoveZipExtension
        '
        Me.chkRemoveZipExtension.AutoSize = True
        Me.chkRemoveZipExtension.Location = New System.Drawing.Point(380, 78)
        Me.chkRemoveZipExtension.Name = "chkRemoveZipExtension"
        Me.chkRemoveZipExtension.Size = New System.Drawing.Size(220, 17)
        Me.chkRemoveZipExtension.TabIndex = 18
        Me.chkRemoveZipExtension.Text = "Remove ZIP extension from folder names"
        Me.chkRemoveZipExtension.UseVisualStyleBackColor = True
        '
        'chkNestedZip
        '
        Me.chkNestedZip.AutoSize = True
        Me.chkNestedZip.Location = New System.Drawing.Point(481, 60)
        Me.chkNestedZip.Name = "chkNestedZip"
        Me.chkNestedZip.Size = New System.Drawing.Size(133, 17)
        Me.chkNestedZip.TabIndex = 17
        Me.chkNestedZip.Text = "Extract nested Zip files"
        Me.chkNestedZip.UseVisualStyleBackColor = True
        '
        'chkViewZipFiles
        '
        Me.chkViewZipFiles.AutoSize = True
        Me.chkViewZipFiles.Location = New System.Drawing.Point(380, 60)
        Me.chkViewZipFiles.Name = "chkViewZipFiles"
        Me.chkViewZipFiles.Size = New System.Drawing.Size(88, 17)
        Me.chkViewZipFiles.TabIndex = 16
        Me.chkViewZipFiles.Text = "View Zip files"
        Me.chkViewZipFiles.UseVisualStyleBackColor = True
        '
        'lvZipFiles
        '
        Me.lvZipFiles.HideSelection = False
        Me.lvZipFiles.LargeImageList = Me.ImgLargeListView
        Me.lvZipFiles.Location = New System.Drawing.Point(380, 109)
        Me.lvZipFiles.Name = "lvZipFiles"
        Me.lvZipFiles.Size = New System.Drawing.Size(300, 347)
        Me.lvZipFiles.SmallImageList = Me.ImgListView
        Me.lvZipFiles.TabIndex = 15
        Me.lvZipFiles.UseCompatibleStateImageBehavior = False
        Me.lvZipFiles.Visible = False
        '
        'ImgLargeListView
        '
        Me.ImgLargeListView.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ImgLargeListView.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImgLargeListView.TransparentColor = System.Drawing.Color.Transparent
        '
        'ImgListView
        '
        Me.ImgListView.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ImgListView.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImgListView.TransparentColor = System.Drawing.Color.Transparent
        '
        'lblImportProZIP
        '
        Me.lblImportProZIP.AutoSize = True
        Me.lblImportProZIP.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.lblImportProZIP.Location = New System.Drawing.Point(15, 8)
        Me.lblImportProZIP.Name = "lblImportProZIP"
        Me.lblImportProZIP.Size = New System.Drawing.Size(513, 13)
        Me.lblImportProZIP.TabIndex = 14
        Me.lblImportProZIP.Text = "This is an Import Work Pro feature. You can test this, but the import will be lim" &
    "ited to 10 docs from the zip file"
        '
        'btnReload
        '
        Me.btnReload.Location = New System.Drawing.Point(620, 27)
        Me.btnReload.Name = "btnReload"
        Me.btnReload.Size = New System.Drawing.Size(54, 23)
        Me.btnReload.TabIndex = 11
        Me.btnReload.Text = "Reload"
        Me.btnReload.UseVisualStyleBackColor = True
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(18, 60)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(73, 13)
        Me.Label29.TabIndex = 10
        Me.Label29.Text = "ZIP Password"
        '
        'txtZIPPassword
        '
        Me.txtZIPPassword.Location = New System.Drawing.Point(121, 56)
        Me.txtZIPPassword.Name = "txtZIPPassword"
        Me.txtZIPPassword.Size = New System.Drawing.Size(217, 20)
        Me.txtZIPPassword.TabIndex = 9
        Me.txtZIPPassword.UseSystemPasswordChar = True
        '
        'txtZipRootFolderType
        '
        Me.txtZipRootFolderType.Location = New System.Drawing.Point(640, 58)
        Me.txtZipRootFolderType.Name = "txtZipRootFolderType"
        Me.txtZipRootFolderType.Size = New System.Drawing.Size(13, 20)
        Me.txtZipRootFolderType.TabIndex = 8
        Me.txtZipRootFolderType.Visible = False
        '
        'txtZipRootImportID
        '
        Me.txtZipRootImportID.Location = New System.Drawing.Point(659, 57)
        Me.txtZipRootImportID.Name = "txtZipRootImportID"
        Me.txtZipRootImportID.Size = New System.Drawing.Size(15, 20)
        Me.txtZipRootImportID.TabIndex = 7
        Me.txtZipRootImportID.Visible = False
        '
        'lblImportZIPLocation
        '
        Me.lblImportZIPLocation.AutoSize = True
        Me.lblImportZIPLocation.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblImportZIPLocation.Location = New System.Drawing.Point(17, 93)
        Me.lblImportZIPLocation.Name = "lblImportZIPLocation"
        Me.lblImportZIPLocation.Size = New System.Drawing.Size(65, 13)
        Me.lblImportZIPLocation.TabIndex = 6
        Me.lblImportZIPLocation.Text = "Import into..."
        '
        'tvZIPFolders
        '
        Me.tvZIPFolders.ContextMenuStrip = Me.cmsZIP
        Me.tvZIPFolders.ImageIndex = 0
        Me.tvZIPFolders.ImageList = Me.ImgListTree
        Me.tvZIPFolders.Location = New System.Drawing.Point(12, 109)
        Me.tvZIPFolders.Name = "tvZIPFolders"
        Me.tvZIPFolders.SelectedImageIndex = 0
        Me.tvZIPFolders.Size = New System.Drawing.Size(668, 347)
        Me.tvZIPFolders.TabIndex = 5
        '
        'cmsZIP
        '
        Me.cmsZIP.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ImportFromHereToolStripMenuItem})
        Me.cmsZIP.Name = "cmsZIP"
        Me.cmsZIP.Size = New System.Drawing.Size(166, 26)
        '
        'ImportFromHereToolStripMenuItem
        '
        Me.ImportFromHereToolStripMenuItem.Name = "ImportFromHereToolStripMenuItem"
        Me.ImportFromHereToolStripMenuItem.Size = New System.Drawing.Size(165, 22)
        Me.ImportFromHereToolStripMenuItem.Text = "Import from here"
        '
        'ImgListTree
        '
        Me.ImgListTree.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.ImgListTree.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImgListTree.TransparentColor = System.Drawing.Color.Transparent
        '
        'btnSelectZIPFile
        '
        Me.btnSelectZIPFile.Location = New System.Drawing.Point(15, 27)
        Me.btnSelectZIPFile.Name = "btnSelectZIPFile"
        Me.btnSelectZIPFile.Size = New System.Drawing.Size(102, 23)
        Me.btnSelectZIPFile.TabIndex = 4
        Me.btnSelectZIPFile.Text = "Select ZIP File"
        Me.btnSelectZIPFile.UseVisualStyleBackColor = True
        '
        'txtZipFile
        '
        Me.txtZipFile.Location = New System.Drawing.Point(121, 29)
        Me.txtZipFile.Name = "txtZipFile"
        Me.txtZipFile.ReadOnly = True
        Me.txtZipFile.Size = New System.Drawing.Size(493, 20)
        Me.txtZipFile.TabIndex = 3
        '
        'TabPST
        '
        Me.TabPST.BackColor = System.Drawing.Color.LightSteelBlue
        Me.TabPST.Controls.Add(Me.btnAddPSTToBatchImport)
        Me.TabPST.Controls.Add(Me.lblImportProPST)
        Me.TabPST.Controls.Add(Me.Label31)
        Me.TabPST.Controls.Add(Me.txtPSTRootImportID)
        Me.TabPST.Controls.Add(Me.txtPSTRootFolderType)
        Me.TabPST.Controls.Add(Me.lblImportPSTLocation)
        Me.TabPST.Controls.Add(Me.btnSelectPSTFile)
        Me.TabPST.Controls.Add(Me.txtPSTFile)
        Me.TabPST.Controls.Add(Me.trvPSTFolders)
        Me.TabPST.Location = New System.Drawing.Point(4, 22)
        Me.TabPST.Name = "TabPST"
        Me.TabPST.Size = New System.Drawing.Size(689, 459)
        Me.TabPST.TabIndex = 9
        Me.TabPST.Text = "*PST Import"
        '
        'btnAddPSTToBatchImport
        '
        Me.btnAddPSTToBatchImport.Location = New System.Drawing.Point(547, 74)
        Me.btnAddPSTToBatchImport.Name = "btnAddPSTToBatchImport"
        Me.btnAddPSTToBatchImport.Size = New System.Drawing.Size(127, 23)
        Me.btnAddPSTToBatchImport.TabIndex = 23
        Me.btnAddPSTToBatchImport.Text = "Add to Batch Import"
        Me.btnAddPSTToBatchImport.UseVisualStyleBackColor = True
        '
        'lblImportProPST
        '
        Me.lblImportProPST.AutoSize = True
        Me.lblImportProPST.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.lblImportProPST.Location = New System.Drawing.Point(15, 8)
        Me.lblImportProPST.Name = "lblImportProPST"
        Me.lblImportProPST.Size = New System.Drawing.Size(527, 13)
        Me.lblImportProPST.TabIndex = 22
        Me.lblImportProPST.Text = "This is an Import Work Pro feature. You can test this, but the import will be lim" &
    "ited to 10 emails from the PST file"
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.ForeColor = System.Drawing.Color.Maroon
        Me.Label31.Location = New System.Drawing.Point(17, 28)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(523, 13)
        Me.Label31.TabIndex = 21
        Me.Label31.Text = "You must have Outlook x64 client installed and have a valid email profile set up " &
    "to use the PST import feature."
        '
        'txtPSTRootImportID
        '
        Me.txtPSTRootImportID.Location = New System.Drawing.Point(630, 63)
        Me.txtPSTRootImportID.Name = "txtPSTRootImportID"
        Me.txtPSTRootImportID.Size = New System.Drawing.Size(13, 20)
        Me.txtPSTRootImportID.TabIndex = 20
        Me.txtPSTRootImportID.Visible = False
        '
        'txtPSTRootFolderType
        '
        Me.txtPSTRootFolderType.Location = New System.Drawing.Point(649, 64)
        Me.txtPSTRootFolderType.Name = "txtPSTRootFolderType"
        Me.txtPSTRootFolderType.Size = New System.Drawing.Size(15, 20)
        Me.txtPSTRootFolderType.TabIndex = 19
        Me.txtPSTRootFolderType.Visible = False
        '
        'lblImportPSTLocation
        '
        Me.lblImportPSTLocation.AutoSize = True
        Me.lblImportPSTLocation.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblImportPSTLocation.Location = New System.Drawing.Point(17, 87)
        Me.lblImportPSTLocation.Name = "lblImportPSTLocation"
        Me.lblImportPSTLocation.Size = New System.Drawing.Size(65, 13)
        Me.lblImportPSTLocation.TabIndex = 18
        Me.lblImportPSTLocation.Text = "Import into..."
        '
        'btnSelectPSTFile
        '
        Me.btnSelectPSTFile.Location = New System.Drawing.Point(15, 47)
        Me.btnSelectPSTFile.Name = "btnSelectPSTFile"
        Me.btnSelectPSTFile.Size = New System.Drawing.Size(102, 23)
        Me.btnSelectPSTFile.TabIndex = 17
        Me.btnSelectPSTFile.Text = "Select PST File"
        Me.btnSelectPSTFile.UseVisualStyleBackColor = True
        '
        'txtPSTFile
        '
        Me.txtPSTFile.Location = New System.Drawing.Point(121, 49)
        Me.txtPSTFile.Name = "txtPSTFile"
        Me.txtPSTFile.ReadOnly = True
        Me.txtPSTFile.Size = New System.Drawing.Size(553, 20)
        Me.txtPSTFile.TabIndex = 16
        '
        'trvPSTFolders
        '
        Me.trvPSTFolders.ContextMenuStrip = Me.cmsPST
        Me.trvPSTFolders.ImageIndex = 0
        Me.trvPSTFolders.ImageList = Me.imgPST
        Me.trvPSTFolders.Location = New System.Drawing.Point(18, 103)
        Me.trvPSTFolders.Name = "trvPSTFolders"
        Me.trvPSTFolders.SelectedImageIndex = 0
        Me.trvPSTFolders.Size = New System.Drawing.Size(656, 353)
        Me.trvPSTFolders.TabIndex = 15
        '
        'cmsPST
        '
        Me.cmsPST.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiImportPSTFolders})
        Me.cmsPST.Name = "cmsZIP"
        Me.cmsPST.Size = New System.Drawing.Size(166, 26)
        '
        'tsmiImportPSTFolders
        '
        Me.tsmiImportPSTFolders.Name = "tsmiImportPSTFolders"
        Me.tsmiImportPSTFolders.Size = New System.Drawing.Size(165, 22)
        Me.tsmiImportPSTFolders.Text = "Import from here"
        '
        'imgPST
        '
        Me.imgPST.ImageStream = CType(resources.GetObject("imgPST.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgPST.TransparentColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.imgPST.Images.SetKeyName(0, "Folder")
        Me.imgPST.Images.SetKeyName(1, "Max")
        Me.imgPST.Images.SetKeyName(2, "Personal Folders")
        '
        'tabBatchImports
        '
        Me.tabBatchImports.Controls.Add(Me.btnBatchImportsClear)
        Me.tabBatchImports.Controls.Add(Me.btnBatchImportNow)
        Me.tabBatchImports.Controls.Add(Me.lvBatchImports)
        Me.tabBatchImports.Location = New System.Drawing.Point(4, 22)
        Me.tabBatchImports.Name = "tabBatchImports"
        Me.tabBatchImports.Size = New System.Drawing.Size(689, 459)
        Me.tabBatchImports.TabIndex = 10
        Me.tabBatchImports.Text = "Batch Imports"
        Me.tabBatchImports.UseVisualStyleBackColor = True
        '
        'btnBatchImportsClear
        '
        Me.btnBatchImportsClear.Location = New System.Drawing.Point(3, 432)
        Me.btnBatchImportsClear.Name = "btnBatchImportsClear"
        Me.btnBatchImportsClear.Size = New System.Drawing.Size(75, 23)
        Me.btnBatchImportsClear.TabIndex = 2
        Me.btnBatchImportsClear.Text = "Clear"
        Me.btnBatchImportsClear.UseVisualStyleBackColor = True
        '
        'btnBatchImportNow
        '
        Me.btnBatchImportNow.Location = New System.Drawing.Point(608, 432)
        Me.btnBatchImportNow.Name = "btnBatchImportNow"
        Me.btnBatchImportNow.Size = New System.Drawing.Size(75, 23)
        Me.btnBatchImportNow.TabIndex = 1
        Me.btnBatchImportNow.Text = "Import Now"
        Me.btnBatchImportNow.UseVisualStyleBackColor = True
        '
        'lvBatchImports
        '
        Me.lvBatchImports.AllowDrop = True
        Me.lvBatchImports.ContextMenuStrip = Me.cmsBatchImport
        Me.lvBatchImports.HideSelection = False
        Me.lvBatchImports.LargeImageList = Me.ImageList1
        Me.lvBatchImports.Location = New System.Drawing.Point(3, 5)
        Me.lvBatchImports.Name = "lvBatchImports"
        Me.lvBatchImports.Size = New System.Drawing.Size(681, 421)
        Me.lvBatchImports.SmallImageList = Me.ImageList1
        Me.lvBatchImports.TabIndex = 0
        Me.lvBatchImports.UseCompatibleStateImageBehavior = False
        '
        'cmsBatchImport
        '
        Me.cmsBatchImport.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RemoveEntryToolStripMenuItem})
        Me.cmsBatchImport.Name = "cmsBatchImport"
        Me.cmsBatchImport.Size = New System.Drawing.Size(148, 26)
        '
        'RemoveEntryToolStripMenuItem
        '
        Me.RemoveEntryToolStripMenuItem.Name = "RemoveEntryToolStripMenuItem"
        Me.RemoveEntryToolStripMenuItem.Size = New System.Drawing.Size(147, 22)
        Me.RemoveEntryToolStripMenuItem.Text = "Remove entry"
        '
        'tabProgress
        '
        Me.tabProgress.Controls.Add(Me.lblDocCounts)
        Me.tabProgress.Controls.Add(Me.lblTimeRemaining)
        Me.tabProgress.Controls.Add(Me.pbarImport)
        Me.tabProgress.Controls.Add(Me.btnStopExport)
        Me.tabProgress.Controls.Add(Me.lvProgress)
        Me.tabProgress.Location = New System.Drawing.Point(4, 22)
        Me.tabProgress.Name = "tabProgress"
        Me.tabProgress.Size = New System.Drawing.Size(689, 459)
        Me.tabProgress.TabIndex = 2
        Me.tabProgress.Text = "Progress"
        Me.tabProgress.UseVisualStyleBackColor = True
        '
        'lblDocCounts
        '
        Me.lblDocCounts.AutoSize = True
        Me.lblDocCounts.ForeColor = System.Drawing.Color.Green
        Me.lblDocCounts.Location = New System.Drawing.Point(3, 430)
        Me.lblDocCounts.Name = "lblDocCounts"
        Me.lblDocCounts.Size = New System.Drawing.Size(0, 13)
        Me.lblDocCounts.TabIndex = 5
        '
        'lblTimeRemaining
        '
        Me.lblTimeRemaining.AutoSize = True
        Me.lblTimeRemaining.ForeColor = System.Drawing.Color.Green
        Me.lblTimeRemaining.Location = New System.Drawing.Point(3, 445)
        Me.lblTimeRemaining.Name = "lblTimeRemaining"
        Me.lblTimeRemaining.Size = New System.Drawing.Size(0, 13)
        Me.lblTimeRemaining.TabIndex = 4
        '
        'pbarImport
        '
        Me.pbarImport.BackColor = System.Drawing.SystemColors.Window
        Me.pbarImport.Location = New System.Drawing.Point(-4, 417)
        Me.pbarImport.Name = "pbarImport"
        Me.pbarImport.Size = New System.Drawing.Size(693, 10)
        Me.pbarImport.Step = 1
        Me.pbarImport.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pbarImport.TabIndex = 3
        '
        'btnStopExport
        '
        Me.btnStopExport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnStopExport.Location = New System.Drawing.Point(577, 430)
        Me.btnStopExport.Name = "btnStopExport"
        Me.btnStopExport.Size = New System.Drawing.Size(109, 22)
        Me.btnStopExport.TabIndex = 1
        Me.btnStopExport.Text = "Stop"
        Me.btnStopExport.UseVisualStyleBackColor = True
        '
        'lvProgress
        '
        Me.lvProgress.Dock = System.Windows.Forms.DockStyle.Top
        Me.lvProgress.HideSelection = False
        Me.lvProgress.Location = New System.Drawing.Point(0, 0)
        Me.lvProgress.Name = "lvProgress"
        Me.lvProgress.ShowItemToolTips = True
        Me.lvProgress.Size = New System.Drawing.Size(689, 414)
        Me.lvProgress.TabIndex = 0
        Me.lvProgress.UseCompatibleStateImageBehavior = False
        '
        'tabExceptions
        '
        Me.tabExceptions.Controls.Add(Me.trvExceptions)
        Me.tabExceptions.ForeColor = System.Drawing.Color.DarkRed
        Me.tabExceptions.Location = New System.Drawing.Point(4, 22)
        Me.tabExceptions.Name = "tabExceptions"
        Me.tabExceptions.Size = New System.Drawing.Size(689, 459)
        Me.tabExceptions.TabIndex = 7
        Me.tabExceptions.Text = "Exceptions"
        Me.tabExceptions.UseVisualStyleBackColor = True
        '
        'trvExceptions
        '
        Me.trvExceptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.trvExceptions.Location = New System.Drawing.Point(0, 0)
        Me.trvExceptions.Name = "trvExceptions"
        Me.trvExceptions.Size = New System.Drawing.Size(689, 459)
        Me.trvExceptions.TabIndex = 0
        '
        'Splitter1
        '
        Me.Splitter1.Location = New System.Drawing.Point(0, 24)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(3, 746)
        Me.Splitter1.TabIndex = 11
        Me.Splitter1.TabStop = False
        '
        'unused
        '
        Me.unused.Name = "unused"
        Me.unused.Size = New System.Drawing.Size(213, 22)
        Me.unused.Text = "zzzImport From Sysero Cloud"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(708, 799)
        Me.Controls.Add(Me.Splitter1)
        Me.Controls.Add(Me.tcOptions)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximumSize = New System.Drawing.Size(724, 838)
        Me.MinimumSize = New System.Drawing.Size(724, 838)
        Me.Name = "Form1"
        Me.Text = "UC Import/Export Work"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ctmSearch.ResumeLayout(False)
        Me.ctmMarkedforExport.ResumeLayout(False)
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.tcOptions.ResumeLayout(False)
        Me.tpExportOptions.ResumeLayout(False)
        Me.tpExportOptions.PerformLayout()
        Me.tpImportOptions.ResumeLayout(False)
        Me.tpImportOptions.PerformLayout()
        Me.tpAdvancedOptions.ResumeLayout(False)
        Me.tpAdvancedOptions.PerformLayout()
        Me.tpExportReporting.ResumeLayout(False)
        Me.tpExportReporting.PerformLayout()
        Me.TabControl3.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        CType(Me.nudFontSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabMetadata.ResumeLayout(False)
        Me.tabMetadata.PerformLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabMarked.ResumeLayout(False)
        Me.TabBrowse.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.TabMyMatters.ResumeLayout(False)
        Me.ctmMyMatters.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.tabImportCSV.ResumeLayout(False)
        Me.tabImportCSV.PerformLayout()
        Me.TabControl2.ResumeLayout(False)
        Me.tabCSVFieldMappings.ResumeLayout(False)
        Me.tabCSVFieldMappings.PerformLayout()
        Me.ctmImportCSVFieldMappings.ResumeLayout(False)
        Me.tabCSVFolders.ResumeLayout(False)
        Me.tabCSVFolders.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ctmFolderMappings.ResumeLayout(False)
        Me.TabImportFromZIP.ResumeLayout(False)
        Me.TabImportFromZIP.PerformLayout()
        Me.cmsZIP.ResumeLayout(False)
        Me.TabPST.ResumeLayout(False)
        Me.TabPST.PerformLayout()
        Me.cmsPST.ResumeLayout(False)
        Me.tabBatchImports.ResumeLayout(False)
        Me.cmsBatchImport.ResumeLayout(False)
        Me.tabProgress.ResumeLayout(False)
        Me.tabProgress.PerformLayout()
        Me.tabExceptions.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
