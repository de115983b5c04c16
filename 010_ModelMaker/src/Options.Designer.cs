namespace ModelMaker
{
    partial class Options
    {
        /// <summary>
        /// Creates the dialog's controls, all declared in Options.cs, and lays them out on their tab pages.
        /// The OK, Cancel, Help, Manage and browse buttons close or act through the handlers of Options itself.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.TabControl1 = new System.Windows.Forms.TabControl();
            this.TabFile = new System.Windows.Forms.TabPage();
            this.GroupBox2 = new System.Windows.Forms.GroupBox();
            this.Label3 = new System.Windows.Forms.Label();
            this.cmbExcelFileType = new System.Windows.Forms.ComboBox();
            this.Label5 = new System.Windows.Forms.Label();
            this.txtTemplate = new System.Windows.Forms.TextBox();
            this._btnBrowseTemplate = new System.Windows.Forms.Button();
            this.Label1 = new System.Windows.Forms.Label();
            this.txtLibraryLocation = new System.Windows.Forms.TextBox();
            this._btnBrowseLibraryLocation = new System.Windows.Forms.Button();
            this.chkRecoveryBackup = new System.Windows.Forms.CheckBox();
            this.NumericUpDownRecoveryBackup = new System.Windows.Forms.NumericUpDown();
            this.Label8 = new System.Windows.Forms.Label();
            this.grpInfo = new System.Windows.Forms.GroupBox();
            this.label11 = new System.Windows.Forms.Label();
            this.chkIncludeUserName = new System.Windows.Forms.CheckBox();
            this.chkIncludeTemplateName = new System.Windows.Forms.CheckBox();
            this.chkIncludeOBXFileName = new System.Windows.Forms.CheckBox();
            this.chkIncludeOBXVersion = new System.Windows.Forms.CheckBox();
            this.TabLayout = new System.Windows.Forms.TabPage();
            this.GroupBox3 = new System.Windows.Forms.GroupBox();
            this.Label13 = new System.Windows.Forms.Label();
            this.txtSpacingBlocks = new System.Windows.Forms.TextBox();
            this.Label14 = new System.Windows.Forms.Label();
            this.txtSpacingFormulas = new System.Windows.Forms.TextBox();
            this.Label16 = new System.Windows.Forms.Label();
            this.txtSpacingInput = new System.Windows.Forms.TextBox();
            this.label12 = new System.Windows.Forms.Label();
            this.txtSpacingSections = new System.Windows.Forms.TextBox();
            this._chkSpacingRowsSmall = new System.Windows.Forms.CheckBox();
            this.txtSpacingRowSize = new System.Windows.Forms.TextBox();
            this.GroupBox5 = new System.Windows.Forms.GroupBox();
            this.chkFormulaNameAllRows = new System.Windows.Forms.CheckBox();
            this.chkGroupCalculationAndResultBlocks = new System.Windows.Forms.CheckBox();
            this.chkHideGridlines = new System.Windows.Forms.CheckBox();
            this.chkFreezeFrames = new System.Windows.Forms.CheckBox();
            this.chkSubscriptsSeparateColumn = new System.Windows.Forms.CheckBox();
            this.chkGroupSections = new System.Windows.Forms.CheckBox();
            this.chkIngredientSpace = new System.Windows.Forms.CheckBox();
            this.chkAfterIngredientsSpace = new System.Windows.Forms.CheckBox();
            this.chkHideUnusedRows = new System.Windows.Forms.CheckBox();
            this.chkHideUnusedColumns = new System.Windows.Forms.CheckBox();
            this.chkAutoFitColumns = new System.Windows.Forms.CheckBox();
            this.chkNavigation = new System.Windows.Forms.CheckBox();
            this.chkReportsAtFront = new System.Windows.Forms.CheckBox();
            this.chkCalcsOneSheet = new System.Windows.Forms.CheckBox();
            this.chkBlockTitles = new System.Windows.Forms.CheckBox();
            this.GroupBox7 = new System.Windows.Forms.GroupBox();
            this.optResultGroup = new System.Windows.Forms.RadioButton();
            this.optResultBasic = new System.Windows.Forms.RadioButton();
            this.optOneInputSheet = new System.Windows.Forms.RadioButton();
            this._optInputConstSeparate = new System.Windows.Forms.RadioButton();
            this.groupBox9 = new System.Windows.Forms.GroupBox();
            this.txtSectionGroup = new System.Windows.Forms.TextBox();
            this.TabText = new System.Windows.Forms.TabPage();
            this.Label21 = new System.Windows.Forms.Label();
            this.txtOpeningBalancePre = new System.Windows.Forms.TextBox();
            this.Label4 = new System.Windows.Forms.Label();
            this.txtOpeningBalanceSuff = new System.Windows.Forms.TextBox();
            this.Label19 = new System.Windows.Forms.Label();
            this.txtClosingBalancePre = new System.Windows.Forms.TextBox();
            this.Label2 = new System.Windows.Forms.Label();
            this.txtClosingBalanceSuff = new System.Windows.Forms.TextBox();
            this.groupBox4 = new System.Windows.Forms.GroupBox();
            this.label18 = new System.Windows.Forms.Label();
            this.txtReportAnn = new System.Windows.Forms.TextBox();
            this.label17 = new System.Windows.Forms.Label();
            this.txtReportSemi = new System.Windows.Forms.TextBox();
            this.label15 = new System.Windows.Forms.Label();
            this.txtReportQly = new System.Windows.Forms.TextBox();
            this.groupBox10 = new System.Windows.Forms.GroupBox();
            this.textBox1 = new System.Windows.Forms.TextBox();
            this.textBox2 = new System.Windows.Forms.TextBox();
            this.TabFAST = new System.Windows.Forms.TabPage();
            this.chkFASTColorExportedFormulas = new System.Windows.Forms.CheckBox();
            this.chkFASTColorExportedFormulas_label = new System.Windows.Forms.Label();
            this.chkFASTColorImporting = new System.Windows.Forms.CheckBox();
            this.chkFASTColorImporting_label = new System.Windows.Forms.Label();
            this.chkFASTSpacesBetweenArguments = new System.Windows.Forms.CheckBox();
            this._chkFASTBlockStructure = new System.Windows.Forms.CheckBox();
            this.chkFASTColourCounterflows = new System.Windows.Forms.CheckBox();
            this.chkFASTTotalsColumn = new System.Windows.Forms.CheckBox();
            this.chkFASTLiveLabels = new System.Windows.Forms.CheckBox();
            this.chkFASTPyramidStructure = new System.Windows.Forms.CheckBox();
            this.chkFASTRowAnchorAllLinks = new System.Windows.Forms.CheckBox();
            this.chkEnforceSingleFormulaPerBlock = new System.Windows.Forms.CheckBox();
            this.chkFASTFormatOverride = new System.Windows.Forms.CheckBox();
            this.chk7LineBalance = new System.Windows.Forms.CheckBox();
            this._btnUseDefaultColors = new System.Windows.Forms.Button();
            this.TabMonteCarlo = new System.Windows.Forms.TabPage();
            this.GroupBox8 = new System.Windows.Forms.GroupBox();
            this.Label25 = new System.Windows.Forms.Label();
            this.txtMCFile = new System.Windows.Forms.TextBox();
            this._btnMCFile = new System.Windows.Forms.Button();
            this._chkAddVBA = new System.Windows.Forms.CheckBox();
            this.lblNumberOfScenarios = new System.Windows.Forms.Label();
            this.txtNumberOfScenarios = new System.Windows.Forms.TextBox();
            this.label7 = new System.Windows.Forms.Label();
            this.txtNumberOfCases = new System.Windows.Forms.TextBox();
            this.chkScenarioSelector = new System.Windows.Forms.CheckBox();
            this.chkScenariosAll = new System.Windows.Forms.CheckBox();
            this.label10 = new System.Windows.Forms.Label();
            this.txtTolerance = new System.Windows.Forms.TextBox();
            this.label6 = new System.Windows.Forms.Label();
            this.txtCopyPasteIterations = new System.Windows.Forms.TextBox();
            this.TabPowerBI = new System.Windows.Forms.TabPage();
            this._chkCreateFlatFile = new System.Windows.Forms.CheckBox();
            this.chkFlatFileReportsOnly = new System.Windows.Forms.CheckBox();
            this.chkFlatFileSeparatedTables = new System.Windows.Forms.CheckBox();
            this.chkOneColPerItemPBI = new System.Windows.Forms.CheckBox();
            this.chkBoxSingleVariesByColumn = new System.Windows.Forms.CheckBox();
            this.chkSingleValueColumn = new System.Windows.Forms.CheckBox();
            this.chkIncludeAllTimelinesPowerBI = new System.Windows.Forms.CheckBox();
            this.TabOther = new System.Windows.Forms.TabPage();
            this.chkInputsNA = new System.Windows.Forms.CheckBox();
            this.chkFlagAllChanges = new System.Windows.Forms.CheckBox();
            this.Label9 = new System.Windows.Forms.Label();
            this.chkUsePreviewWindow = new System.Windows.Forms.CheckBox();
            this.chkAutoPreview = new System.Windows.Forms.CheckBox();
            this.chkHideOnReportClick = new System.Windows.Forms.CheckBox();
            this.chkUseManualCalculation = new System.Windows.Forms.CheckBox();
            this.chkAllowExceptionless = new System.Windows.Forms.CheckBox();
            this.chkBalancesStartPeriod0 = new System.Windows.Forms.CheckBox();
            this.chkOpeningBalancesTogether = new System.Windows.Forms.CheckBox();
            this.chkSignSwitchOutsideForBalances = new System.Windows.Forms.CheckBox();
            this.chkMultiTimelineReports = new System.Windows.Forms.CheckBox();
            this.chk2Dconstants = new System.Windows.Forms.CheckBox();
            this.chkUseOpenAIForAmy = new System.Windows.Forms.CheckBox();
            this.chkActualsReport = new System.Windows.Forms.CheckBox();
            this.chkProtectReports = new System.Windows.Forms.CheckBox();
            this.chkImportColoursOnReports = new System.Windows.Forms.CheckBox();
            this.chkRemoveUnnecessarySheetRefs = new System.Windows.Forms.CheckBox();
            this.TabExpert = new System.Windows.Forms.TabPage();
            this.checkBox3 = new System.Windows.Forms.CheckBox();
            this.chkTimeDuplication = new System.Windows.Forms.CheckBox();
            this.chkSimpleCalcsInputs = new System.Windows.Forms.CheckBox();
            this.chkSimpleCalcsReports = new System.Windows.Forms.CheckBox();
            this.chkUseNamedRangesInsteadOfRefs = new System.Windows.Forms.CheckBox();
            this.chkNoTableIngredients = new System.Windows.Forms.CheckBox();
            this.chkPlaceholdersInPlace = new System.Windows.Forms.CheckBox();
            this.chkUseNamedRangesForOBXValues = new System.Windows.Forms.CheckBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.chkTotalsBelowItem = new System.Windows.Forms.CheckBox();
            this.chkBlankOutLookBack = new System.Windows.Forms.CheckBox();
            this.chkIncludeErrorDescription = new System.Windows.Forms.CheckBox();
            this.tabPage1 = new System.Windows.Forms.TabPage();
            this.groupBox6 = new System.Windows.Forms.GroupBox();
            this.rdoNoNames = new System.Windows.Forms.RadioButton();
            this.rdoNamedRangeAll = new System.Windows.Forms.RadioButton();
            this.rdoNamedRangeOnlySelected = new System.Windows.Forms.RadioButton();
            this.chkNamedRangeAddReportLines = new System.Windows.Forms.CheckBox();
            this.chkNamedRangeAddInputs = new System.Windows.Forms.CheckBox();
            this.chkNamedRangeStandardTime = new System.Windows.Forms.CheckBox();
            this.chkAddNamedRangesTable = new System.Windows.Forms.CheckBox();
            this._btnOK = new System.Windows.Forms.Button();
            this._btnCancel = new System.Windows.Forms.Button();
            this._btnHelp = new System.Windows.Forms.Button();
            this._btnManage = new System.Windows.Forms.Button();
            this.mnuManage = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.mnuImportSettings = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuExportSettings = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.mnuResetToDefaults = new System.Windows.Forms.ToolStripMenuItem();
            this.colorDialog1 = new System.Windows.Forms.ColorDialog();
            this.colorDialog2 = new System.Windows.Forms.ColorDialog();
            this.TabControl1.SuspendLayout();
            this.TabFile.SuspendLayout();
            this.GroupBox2.SuspendLayout();
            this.grpInfo.SuspendLayout();
            this.TabLayout.SuspendLayout();
            this.GroupBox3.SuspendLayout();
            this.GroupBox5.SuspendLayout();
            this.GroupBox7.SuspendLayout();
            this.groupBox9.SuspendLayout();
            this.TabText.SuspendLayout();
            this.groupBox4.SuspendLayout();
            this.groupBox10.SuspendLayout();
            this.TabFAST.SuspendLayout();
            this.TabMonteCarlo.SuspendLayout();
            this.GroupBox8.SuspendLayout();
            this.TabPowerBI.SuspendLayout();
            this.TabOther.SuspendLayout();
            this.TabExpert.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.tabPage1.SuspendLayout();
            this.groupBox6.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.NumericUpDownRecoveryBackup)).BeginInit();
            this.mnuManage.SuspendLayout();
            this.SuspendLayout();
            // 
            // TabControl1
            // 
            this.TabControl1.Controls.Add(this.TabFile);
            this.TabControl1.Controls.Add(this.TabLayout);
            this.TabControl1.Controls.Add(this.TabText);
            this.TabControl1.Controls.Add(this.TabFAST);
            this.TabControl1.Controls.Add(this.TabMonteCarlo);
            this.TabControl1.Controls.Add(this.TabPowerBI);
            this.TabControl1.Controls.Add(this.TabOther);
            this.TabControl1.Controls.Add(this.TabExpert);
            this.TabControl1.Controls.Add(this.tabPage1);
            this.TabControl1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.TabControl1.Location = new System.Drawing.Point(12, 12);
            this.TabControl1.Name = "TabControl1";
            this.TabControl1.SelectedIndex = 0;
            this.TabControl1.Size = new System.Drawing.Size(660, 540);
            this.TabControl1.TabIndex = 0;
            // 
            // TabFile
            // 
            this.TabFile.Controls.Add(this.GroupBox2);
            this.TabFile.Controls.Add(this.chkRecoveryBackup);
            this.TabFile.Controls.Add(this.NumericUpDownRecoveryBackup);
            this.TabFile.Controls.Add(this.Label8);
            this.TabFile.Controls.Add(this.grpInfo);
            this.TabFile.Location = new System.Drawing.Point(4, 22);
            this.TabFile.Name = "TabFile";
            this.TabFile.Padding = new System.Windows.Forms.Padding(3);
            this.TabFile.Size = new System.Drawing.Size(652, 514);
            this.TabFile.AutoScroll = true;
            this.TabFile.TabIndex = 0;
            this.TabFile.Text = "File";
            this.TabFile.UseVisualStyleBackColor = true;
            // 
            // GroupBox2
            // 
            this.GroupBox2.Controls.Add(this.Label3);
            this.GroupBox2.Controls.Add(this.cmbExcelFileType);
            this.GroupBox2.Controls.Add(this.Label5);
            this.GroupBox2.Controls.Add(this.txtTemplate);
            this.GroupBox2.Controls.Add(this._btnBrowseTemplate);
            this.GroupBox2.Controls.Add(this.Label1);
            this.GroupBox2.Controls.Add(this.txtLibraryLocation);
            this.GroupBox2.Controls.Add(this._btnBrowseLibraryLocation);
            this.GroupBox2.Location = new System.Drawing.Point(10, 10);
            this.GroupBox2.Name = "GroupBox2";
            this.GroupBox2.Size = new System.Drawing.Size(620, 106);
            this.GroupBox2.TabIndex = 0;
            this.GroupBox2.Text = "Excel file";
            // 
            // Label3
            // 
            this.Label3.Location = new System.Drawing.Point(10, 20);
            this.Label3.Name = "Label3";
            this.Label3.Size = new System.Drawing.Size(140, 22);
            this.Label3.TabIndex = 0;
            this.Label3.Text = "Save the workbook as";
            this.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // cmbExcelFileType
            // 
            this.cmbExcelFileType.Location = new System.Drawing.Point(156, 20);
            this.cmbExcelFileType.Name = "cmbExcelFileType";
            this.cmbExcelFileType.Size = new System.Drawing.Size(200, 22);
            this.cmbExcelFileType.TabIndex = 1;
            this.cmbExcelFileType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            // 
            // Label5
            // 
            this.Label5.Location = new System.Drawing.Point(10, 46);
            this.Label5.Name = "Label5";
            this.Label5.Size = new System.Drawing.Size(140, 22);
            this.Label5.TabIndex = 2;
            this.Label5.Text = "Template";
            this.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtTemplate
            // 
            this.txtTemplate.Location = new System.Drawing.Point(156, 46);
            this.txtTemplate.Name = "txtTemplate";
            this.txtTemplate.Size = new System.Drawing.Size(360, 22);
            this.txtTemplate.TabIndex = 3;
            // 
            // _btnBrowseTemplate
            // 
            this._btnBrowseTemplate.Location = new System.Drawing.Point(522, 46);
            this._btnBrowseTemplate.Name = "_btnBrowseTemplate";
            this._btnBrowseTemplate.Size = new System.Drawing.Size(30, 23);
            this._btnBrowseTemplate.TabIndex = 4;
            this._btnBrowseTemplate.Text = "...";
            this._btnBrowseTemplate.UseVisualStyleBackColor = true;
            // 
            // Label1
            // 
            this.Label1.Location = new System.Drawing.Point(10, 72);
            this.Label1.Name = "Label1";
            this.Label1.Size = new System.Drawing.Size(140, 22);
            this.Label1.TabIndex = 5;
            this.Label1.Text = "Components library";
            this.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtLibraryLocation
            // 
            this.txtLibraryLocation.Location = new System.Drawing.Point(156, 72);
            this.txtLibraryLocation.Name = "txtLibraryLocation";
            this.txtLibraryLocation.Size = new System.Drawing.Size(360, 22);
            this.txtLibraryLocation.TabIndex = 6;
            // 
            // _btnBrowseLibraryLocation
            // 
            this._btnBrowseLibraryLocation.Location = new System.Drawing.Point(522, 72);
            this._btnBrowseLibraryLocation.Name = "_btnBrowseLibraryLocation";
            this._btnBrowseLibraryLocation.Size = new System.Drawing.Size(30, 23);
            this._btnBrowseLibraryLocation.TabIndex = 7;
            this._btnBrowseLibraryLocation.Text = "...";
            this._btnBrowseLibraryLocation.UseVisualStyleBackColor = true;
            // 
            // chkRecoveryBackup
            // 
            this.chkRecoveryBackup.Location = new System.Drawing.Point(10, 124);
            this.chkRecoveryBackup.Name = "chkRecoveryBackup";
            this.chkRecoveryBackup.Size = new System.Drawing.Size(200, 22);
            this.chkRecoveryBackup.TabIndex = 1;
            this.chkRecoveryBackup.Text = "Save a recovery copy every";
            this.chkRecoveryBackup.UseVisualStyleBackColor = true;
            // 
            // NumericUpDownRecoveryBackup
            // 
            this.NumericUpDownRecoveryBackup.Location = new System.Drawing.Point(216, 124);
            this.NumericUpDownRecoveryBackup.Name = "NumericUpDownRecoveryBackup";
            this.NumericUpDownRecoveryBackup.Size = new System.Drawing.Size(60, 22);
            this.NumericUpDownRecoveryBackup.TabIndex = 2;
            this.NumericUpDownRecoveryBackup.Maximum = new decimal(new int[] { 86400, 0, 0, 0 });
            // 
            // Label8
            // 
            this.Label8.Location = new System.Drawing.Point(282, 124);
            this.Label8.Name = "Label8";
            this.Label8.Size = new System.Drawing.Size(80, 22);
            this.Label8.TabIndex = 3;
            this.Label8.Text = "seconds";
            this.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // grpInfo
            // 
            this.grpInfo.Controls.Add(this.label11);
            this.grpInfo.Controls.Add(this.chkIncludeUserName);
            this.grpInfo.Controls.Add(this.chkIncludeTemplateName);
            this.grpInfo.Controls.Add(this.chkIncludeOBXFileName);
            this.grpInfo.Controls.Add(this.chkIncludeOBXVersion);
            this.grpInfo.Location = new System.Drawing.Point(10, 150);
            this.grpInfo.Name = "grpInfo";
            this.grpInfo.Size = new System.Drawing.Size(620, 106);
            this.grpInfo.TabIndex = 4;
            this.grpInfo.Text = "Information in the workbook";
            // 
            // label11
            // 
            this.label11.Location = new System.Drawing.Point(10, 20);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(200, 22);
            this.label11.TabIndex = 0;
            this.label11.Text = "Show on the cover sheet:";
            this.label11.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // chkIncludeUserName
            // 
            this.chkIncludeUserName.Location = new System.Drawing.Point(10, 46);
            this.chkIncludeUserName.Name = "chkIncludeUserName";
            this.chkIncludeUserName.Size = new System.Drawing.Size(180, 22);
            this.chkIncludeUserName.TabIndex = 1;
            this.chkIncludeUserName.Text = "User name";
            this.chkIncludeUserName.UseVisualStyleBackColor = true;
            // 
            // chkIncludeTemplateName
            // 
            this.chkIncludeTemplateName.Location = new System.Drawing.Point(196, 46);
            this.chkIncludeTemplateName.Name = "chkIncludeTemplateName";
            this.chkIncludeTemplateName.Size = new System.Drawing.Size(180, 22);
            this.chkIncludeTemplateName.TabIndex = 2;
            this.chkIncludeTemplateName.Text = "Template name";
            this.chkIncludeTemplateName.UseVisualStyleBackColor = true;
            // 
            // chkIncludeOBXFileName
            // 
            this.chkIncludeOBXFileName.Location = new System.Drawing.Point(10, 72);
            this.chkIncludeOBXFileName.Name = "chkIncludeOBXFileName";
            this.chkIncludeOBXFileName.Size = new System.Drawing.Size(180, 22);
            this.chkIncludeOBXFileName.TabIndex = 3;
            this.chkIncludeOBXFileName.Text = "Model file name";
            this.chkIncludeOBXFileName.UseVisualStyleBackColor = true;
            // 
            // chkIncludeOBXVersion
            // 
            this.chkIncludeOBXVersion.Location = new System.Drawing.Point(196, 72);
            this.chkIncludeOBXVersion.Name = "chkIncludeOBXVersion";
            this.chkIncludeOBXVersion.Size = new System.Drawing.Size(180, 22);
            this.chkIncludeOBXVersion.TabIndex = 4;
            this.chkIncludeOBXVersion.Text = "Openbox version";
            this.chkIncludeOBXVersion.UseVisualStyleBackColor = true;
            // 
            // TabLayout
            // 
            this.TabLayout.Controls.Add(this.GroupBox3);
            this.TabLayout.Controls.Add(this.GroupBox5);
            this.TabLayout.Controls.Add(this.GroupBox7);
            this.TabLayout.Controls.Add(this.optOneInputSheet);
            this.TabLayout.Controls.Add(this._optInputConstSeparate);
            this.TabLayout.Controls.Add(this.groupBox9);
            this.TabLayout.Location = new System.Drawing.Point(4, 22);
            this.TabLayout.Name = "TabLayout";
            this.TabLayout.Padding = new System.Windows.Forms.Padding(3);
            this.TabLayout.Size = new System.Drawing.Size(652, 514);
            this.TabLayout.AutoScroll = true;
            this.TabLayout.TabIndex = 1;
            this.TabLayout.Text = "Layout";
            this.TabLayout.UseVisualStyleBackColor = true;
            // 
            // GroupBox3
            // 
            this.GroupBox3.Controls.Add(this.Label13);
            this.GroupBox3.Controls.Add(this.txtSpacingBlocks);
            this.GroupBox3.Controls.Add(this.Label14);
            this.GroupBox3.Controls.Add(this.txtSpacingFormulas);
            this.GroupBox3.Controls.Add(this.Label16);
            this.GroupBox3.Controls.Add(this.txtSpacingInput);
            this.GroupBox3.Controls.Add(this.label12);
            this.GroupBox3.Controls.Add(this.txtSpacingSections);
            this.GroupBox3.Controls.Add(this._chkSpacingRowsSmall);
            this.GroupBox3.Controls.Add(this.txtSpacingRowSize);
            this.GroupBox3.Location = new System.Drawing.Point(10, 10);
            this.GroupBox3.Name = "GroupBox3";
            this.GroupBox3.Size = new System.Drawing.Size(620, 106);
            this.GroupBox3.TabIndex = 0;
            this.GroupBox3.Text = "Spacing (rows)";
            // 
            // Label13
            // 
            this.Label13.Location = new System.Drawing.Point(10, 20);
            this.Label13.Name = "Label13";
            this.Label13.Size = new System.Drawing.Size(140, 22);
            this.Label13.TabIndex = 0;
            this.Label13.Text = "Between blocks";
            this.Label13.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtSpacingBlocks
            // 
            this.txtSpacingBlocks.Location = new System.Drawing.Point(156, 20);
            this.txtSpacingBlocks.Name = "txtSpacingBlocks";
            this.txtSpacingBlocks.Size = new System.Drawing.Size(50, 22);
            this.txtSpacingBlocks.TabIndex = 1;
            // 
            // Label14
            // 
            this.Label14.Location = new System.Drawing.Point(212, 20);
            this.Label14.Name = "Label14";
            this.Label14.Size = new System.Drawing.Size(140, 22);
            this.Label14.TabIndex = 2;
            this.Label14.Text = "Between formulas";
            this.Label14.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtSpacingFormulas
            // 
            this.txtSpacingFormulas.Location = new System.Drawing.Point(358, 20);
            this.txtSpacingFormulas.Name = "txtSpacingFormulas";
            this.txtSpacingFormulas.Size = new System.Drawing.Size(50, 22);
            this.txtSpacingFormulas.TabIndex = 3;
            // 
            // Label16
            // 
            this.Label16.Location = new System.Drawing.Point(10, 46);
            this.Label16.Name = "Label16";
            this.Label16.Size = new System.Drawing.Size(140, 22);
            this.Label16.TabIndex = 4;
            this.Label16.Text = "Between inputs";
            this.Label16.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtSpacingInput
            // 
            this.txtSpacingInput.Location = new System.Drawing.Point(156, 46);
            this.txtSpacingInput.Name = "txtSpacingInput";
            this.txtSpacingInput.Size = new System.Drawing.Size(50, 22);
            this.txtSpacingInput.TabIndex = 5;
            // 
            // label12
            // 
            this.label12.Location = new System.Drawing.Point(212, 46);
            this.label12.Name = "label12";
            this.label12.Size = new System.Drawing.Size(140, 22);
            this.label12.TabIndex = 6;
            this.label12.Text = "Between sections";
            this.label12.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtSpacingSections
            // 
            this.txtSpacingSections.Location = new System.Drawing.Point(358, 46);
            this.txtSpacingSections.Name = "txtSpacingSections";
            this.txtSpacingSections.Size = new System.Drawing.Size(50, 22);
            this.txtSpacingSections.TabIndex = 7;
            // 
            // _chkSpacingRowsSmall
            // 
            this._chkSpacingRowsSmall.Location = new System.Drawing.Point(10, 72);
            this._chkSpacingRowsSmall.Name = "_chkSpacingRowsSmall";
            this._chkSpacingRowsSmall.Size = new System.Drawing.Size(190, 22);
            this._chkSpacingRowsSmall.TabIndex = 8;
            this._chkSpacingRowsSmall.Text = "Small spacing rows, height";
            this._chkSpacingRowsSmall.UseVisualStyleBackColor = true;
            // 
            // txtSpacingRowSize
            // 
            this.txtSpacingRowSize.Location = new System.Drawing.Point(206, 72);
            this.txtSpacingRowSize.Name = "txtSpacingRowSize";
            this.txtSpacingRowSize.Size = new System.Drawing.Size(50, 22);
            this.txtSpacingRowSize.TabIndex = 9;
            // 
            // GroupBox5
            // 
            this.GroupBox5.Controls.Add(this.chkFormulaNameAllRows);
            this.GroupBox5.Controls.Add(this.chkGroupCalculationAndResultBlocks);
            this.GroupBox5.Controls.Add(this.chkHideGridlines);
            this.GroupBox5.Controls.Add(this.chkFreezeFrames);
            this.GroupBox5.Controls.Add(this.chkSubscriptsSeparateColumn);
            this.GroupBox5.Controls.Add(this.chkGroupSections);
            this.GroupBox5.Controls.Add(this.chkIngredientSpace);
            this.GroupBox5.Controls.Add(this.chkAfterIngredientsSpace);
            this.GroupBox5.Controls.Add(this.chkHideUnusedRows);
            this.GroupBox5.Controls.Add(this.chkHideUnusedColumns);
            this.GroupBox5.Controls.Add(this.chkAutoFitColumns);
            this.GroupBox5.Controls.Add(this.chkNavigation);
            this.GroupBox5.Controls.Add(this.chkReportsAtFront);
            this.GroupBox5.Controls.Add(this.chkCalcsOneSheet);
            this.GroupBox5.Controls.Add(this.chkBlockTitles);
            this.GroupBox5.Location = new System.Drawing.Point(10, 124);
            this.GroupBox5.Name = "GroupBox5";
            this.GroupBox5.Size = new System.Drawing.Size(620, 236);
            this.GroupBox5.TabIndex = 1;
            this.GroupBox5.Text = "Sheets";
            // 
            // chkFormulaNameAllRows
            // 
            this.chkFormulaNameAllRows.Location = new System.Drawing.Point(10, 20);
            this.chkFormulaNameAllRows.Name = "chkFormulaNameAllRows";
            this.chkFormulaNameAllRows.Size = new System.Drawing.Size(260, 22);
            this.chkFormulaNameAllRows.TabIndex = 0;
            this.chkFormulaNameAllRows.Text = "Formula name on every row";
            this.chkFormulaNameAllRows.UseVisualStyleBackColor = true;
            // 
            // chkGroupCalculationAndResultBlocks
            // 
            this.chkGroupCalculationAndResultBlocks.Location = new System.Drawing.Point(276, 20);
            this.chkGroupCalculationAndResultBlocks.Name = "chkGroupCalculationAndResultBlocks";
            this.chkGroupCalculationAndResultBlocks.Size = new System.Drawing.Size(260, 22);
            this.chkGroupCalculationAndResultBlocks.TabIndex = 1;
            this.chkGroupCalculationAndResultBlocks.Text = "Group calculation and result blocks";
            this.chkGroupCalculationAndResultBlocks.UseVisualStyleBackColor = true;
            // 
            // chkHideGridlines
            // 
            this.chkHideGridlines.Location = new System.Drawing.Point(10, 46);
            this.chkHideGridlines.Name = "chkHideGridlines";
            this.chkHideGridlines.Size = new System.Drawing.Size(260, 22);
            this.chkHideGridlines.TabIndex = 2;
            this.chkHideGridlines.Text = "Hide gridlines";
            this.chkHideGridlines.UseVisualStyleBackColor = true;
            // 
            // chkFreezeFrames
            // 
            this.chkFreezeFrames.Location = new System.Drawing.Point(276, 46);
            this.chkFreezeFrames.Name = "chkFreezeFrames";
            this.chkFreezeFrames.Size = new System.Drawing.Size(260, 22);
            this.chkFreezeFrames.TabIndex = 3;
            this.chkFreezeFrames.Text = "Freeze panes";
            this.chkFreezeFrames.UseVisualStyleBackColor = true;
            // 
            // chkSubscriptsSeparateColumn
            // 
            this.chkSubscriptsSeparateColumn.Location = new System.Drawing.Point(10, 72);
            this.chkSubscriptsSeparateColumn.Name = "chkSubscriptsSeparateColumn";
            this.chkSubscriptsSeparateColumn.Size = new System.Drawing.Size(260, 22);
            this.chkSubscriptsSeparateColumn.TabIndex = 4;
            this.chkSubscriptsSeparateColumn.Text = "Dimensions in a separate column";
            this.chkSubscriptsSeparateColumn.UseVisualStyleBackColor = true;
            // 
            // chkGroupSections
            // 
            this.chkGroupSections.Location = new System.Drawing.Point(276, 72);
            this.chkGroupSections.Name = "chkGroupSections";
            this.chkGroupSections.Size = new System.Drawing.Size(260, 22);
            this.chkGroupSections.TabIndex = 5;
            this.chkGroupSections.Text = "Group sections";
            this.chkGroupSections.UseVisualStyleBackColor = true;
            // 
            // chkIngredientSpace
            // 
            this.chkIngredientSpace.Location = new System.Drawing.Point(10, 98);
            this.chkIngredientSpace.Name = "chkIngredientSpace";
            this.chkIngredientSpace.Size = new System.Drawing.Size(260, 22);
            this.chkIngredientSpace.TabIndex = 6;
            this.chkIngredientSpace.Text = "Blank row between ingredients";
            this.chkIngredientSpace.UseVisualStyleBackColor = true;
            // 
            // chkAfterIngredientsSpace
            // 
            this.chkAfterIngredientsSpace.Location = new System.Drawing.Point(276, 98);
            this.chkAfterIngredientsSpace.Name = "chkAfterIngredientsSpace";
            this.chkAfterIngredientsSpace.Size = new System.Drawing.Size(260, 22);
            this.chkAfterIngredientsSpace.TabIndex = 7;
            this.chkAfterIngredientsSpace.Text = "Blank row after ingredients";
            this.chkAfterIngredientsSpace.UseVisualStyleBackColor = true;
            // 
            // chkHideUnusedRows
            // 
            this.chkHideUnusedRows.Location = new System.Drawing.Point(10, 124);
            this.chkHideUnusedRows.Name = "chkHideUnusedRows";
            this.chkHideUnusedRows.Size = new System.Drawing.Size(260, 22);
            this.chkHideUnusedRows.TabIndex = 8;
            this.chkHideUnusedRows.Text = "Hide unused rows";
            this.chkHideUnusedRows.UseVisualStyleBackColor = true;
            // 
            // chkHideUnusedColumns
            // 
            this.chkHideUnusedColumns.Location = new System.Drawing.Point(276, 124);
            this.chkHideUnusedColumns.Name = "chkHideUnusedColumns";
            this.chkHideUnusedColumns.Size = new System.Drawing.Size(260, 22);
            this.chkHideUnusedColumns.TabIndex = 9;
            this.chkHideUnusedColumns.Text = "Hide unused columns";
            this.chkHideUnusedColumns.UseVisualStyleBackColor = true;
            // 
            // chkAutoFitColumns
            // 
            this.chkAutoFitColumns.Location = new System.Drawing.Point(10, 150);
            this.chkAutoFitColumns.Name = "chkAutoFitColumns";
            this.chkAutoFitColumns.Size = new System.Drawing.Size(260, 22);
            this.chkAutoFitColumns.TabIndex = 10;
            this.chkAutoFitColumns.Text = "Auto-fit columns";
            this.chkAutoFitColumns.UseVisualStyleBackColor = true;
            // 
            // chkNavigation
            // 
            this.chkNavigation.Location = new System.Drawing.Point(276, 150);
            this.chkNavigation.Name = "chkNavigation";
            this.chkNavigation.Size = new System.Drawing.Size(260, 22);
            this.chkNavigation.TabIndex = 11;
            this.chkNavigation.Text = "Navigation sheet";
            this.chkNavigation.UseVisualStyleBackColor = true;
            // 
            // chkReportsAtFront
            // 
            this.chkReportsAtFront.Location = new System.Drawing.Point(10, 176);
            this.chkReportsAtFront.Name = "chkReportsAtFront";
            this.chkReportsAtFront.Size = new System.Drawing.Size(260, 22);
            this.chkReportsAtFront.TabIndex = 12;
            this.chkReportsAtFront.Text = "Reports at the front";
            this.chkReportsAtFront.UseVisualStyleBackColor = true;
            // 
            // chkCalcsOneSheet
            // 
            this.chkCalcsOneSheet.Location = new System.Drawing.Point(276, 176);
            this.chkCalcsOneSheet.Name = "chkCalcsOneSheet";
            this.chkCalcsOneSheet.Size = new System.Drawing.Size(260, 22);
            this.chkCalcsOneSheet.TabIndex = 13;
            this.chkCalcsOneSheet.Text = "Calculations on one sheet";
            this.chkCalcsOneSheet.UseVisualStyleBackColor = true;
            // 
            // chkBlockTitles
            // 
            this.chkBlockTitles.Location = new System.Drawing.Point(10, 202);
            this.chkBlockTitles.Name = "chkBlockTitles";
            this.chkBlockTitles.Size = new System.Drawing.Size(260, 22);
            this.chkBlockTitles.TabIndex = 14;
            this.chkBlockTitles.Text = "Block titles";
            this.chkBlockTitles.UseVisualStyleBackColor = true;
            // 
            // GroupBox7
            // 
            this.GroupBox7.Controls.Add(this.optResultGroup);
            this.GroupBox7.Controls.Add(this.optResultBasic);
            this.GroupBox7.Location = new System.Drawing.Point(10, 368);
            this.GroupBox7.Name = "GroupBox7";
            this.GroupBox7.Size = new System.Drawing.Size(620, 54);
            this.GroupBox7.TabIndex = 2;
            this.GroupBox7.Text = "Results";
            // 
            // optResultGroup
            // 
            this.optResultGroup.Location = new System.Drawing.Point(10, 20);
            this.optResultGroup.Name = "optResultGroup";
            this.optResultGroup.Size = new System.Drawing.Size(130, 22);
            this.optResultGroup.TabIndex = 0;
            this.optResultGroup.Text = "Grouped";
            this.optResultGroup.UseVisualStyleBackColor = true;
            // 
            // optResultBasic
            // 
            this.optResultBasic.Location = new System.Drawing.Point(146, 20);
            this.optResultBasic.Name = "optResultBasic";
            this.optResultBasic.Size = new System.Drawing.Size(130, 22);
            this.optResultBasic.TabIndex = 1;
            this.optResultBasic.Text = "Basic";
            this.optResultBasic.UseVisualStyleBackColor = true;
            // 
            // optOneInputSheet
            // 
            this.optOneInputSheet.Location = new System.Drawing.Point(10, 430);
            this.optOneInputSheet.Name = "optOneInputSheet";
            this.optOneInputSheet.Size = new System.Drawing.Size(180, 22);
            this.optOneInputSheet.TabIndex = 3;
            this.optOneInputSheet.Text = "One input sheet";
            this.optOneInputSheet.UseVisualStyleBackColor = true;
            // 
            // _optInputConstSeparate
            // 
            this._optInputConstSeparate.Location = new System.Drawing.Point(196, 430);
            this._optInputConstSeparate.Name = "_optInputConstSeparate";
            this._optInputConstSeparate.Size = new System.Drawing.Size(260, 22);
            this._optInputConstSeparate.TabIndex = 4;
            this._optInputConstSeparate.Text = "Constants on their own input sheet";
            this._optInputConstSeparate.UseVisualStyleBackColor = true;
            // 
            // groupBox9
            // 
            this.groupBox9.Controls.Add(this.txtSectionGroup);
            this.groupBox9.Location = new System.Drawing.Point(10, 456);
            this.groupBox9.Name = "groupBox9";
            this.groupBox9.Size = new System.Drawing.Size(620, 54);
            this.groupBox9.TabIndex = 5;
            this.groupBox9.Text = "Section group";
            // 
            // txtSectionGroup
            // 
            this.txtSectionGroup.Location = new System.Drawing.Point(10, 20);
            this.txtSectionGroup.Name = "txtSectionGroup";
            this.txtSectionGroup.Size = new System.Drawing.Size(200, 22);
            this.txtSectionGroup.TabIndex = 0;
            // 
            // TabText
            // 
            this.TabText.Controls.Add(this.Label21);
            this.TabText.Controls.Add(this.txtOpeningBalancePre);
            this.TabText.Controls.Add(this.Label4);
            this.TabText.Controls.Add(this.txtOpeningBalanceSuff);
            this.TabText.Controls.Add(this.Label19);
            this.TabText.Controls.Add(this.txtClosingBalancePre);
            this.TabText.Controls.Add(this.Label2);
            this.TabText.Controls.Add(this.txtClosingBalanceSuff);
            this.TabText.Controls.Add(this.groupBox4);
            this.TabText.Controls.Add(this.groupBox10);
            this.TabText.Location = new System.Drawing.Point(4, 22);
            this.TabText.Name = "TabText";
            this.TabText.Padding = new System.Windows.Forms.Padding(3);
            this.TabText.Size = new System.Drawing.Size(652, 514);
            this.TabText.AutoScroll = true;
            this.TabText.TabIndex = 2;
            this.TabText.Text = "Text";
            this.TabText.UseVisualStyleBackColor = true;
            // 
            // Label21
            // 
            this.Label21.Location = new System.Drawing.Point(10, 10);
            this.Label21.Name = "Label21";
            this.Label21.Size = new System.Drawing.Size(160, 22);
            this.Label21.TabIndex = 0;
            this.Label21.Text = "Opening balance prefix";
            this.Label21.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtOpeningBalancePre
            // 
            this.txtOpeningBalancePre.Location = new System.Drawing.Point(176, 10);
            this.txtOpeningBalancePre.Name = "txtOpeningBalancePre";
            this.txtOpeningBalancePre.Size = new System.Drawing.Size(120, 22);
            this.txtOpeningBalancePre.TabIndex = 1;
            // 
            // Label4
            // 
            this.Label4.Location = new System.Drawing.Point(302, 10);
            this.Label4.Name = "Label4";
            this.Label4.Size = new System.Drawing.Size(160, 22);
            this.Label4.TabIndex = 2;
            this.Label4.Text = "Opening balance suffix";
            this.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtOpeningBalanceSuff
            // 
            this.txtOpeningBalanceSuff.Location = new System.Drawing.Point(468, 10);
            this.txtOpeningBalanceSuff.Name = "txtOpeningBalanceSuff";
            this.txtOpeningBalanceSuff.Size = new System.Drawing.Size(120, 22);
            this.txtOpeningBalanceSuff.TabIndex = 3;
            // 
            // Label19
            // 
            this.Label19.Location = new System.Drawing.Point(10, 36);
            this.Label19.Name = "Label19";
            this.Label19.Size = new System.Drawing.Size(160, 22);
            this.Label19.TabIndex = 4;
            this.Label19.Text = "Closing balance prefix";
            this.Label19.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtClosingBalancePre
            // 
            this.txtClosingBalancePre.Location = new System.Drawing.Point(176, 36);
            this.txtClosingBalancePre.Name = "txtClosingBalancePre";
            this.txtClosingBalancePre.Size = new System.Drawing.Size(120, 22);
            this.txtClosingBalancePre.TabIndex = 5;
            // 
            // Label2
            // 
            this.Label2.Location = new System.Drawing.Point(302, 36);
            this.Label2.Name = "Label2";
            this.Label2.Size = new System.Drawing.Size(160, 22);
            this.Label2.TabIndex = 6;
            this.Label2.Text = "Closing balance suffix";
            this.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtClosingBalanceSuff
            // 
            this.txtClosingBalanceSuff.Location = new System.Drawing.Point(468, 36);
            this.txtClosingBalanceSuff.Name = "txtClosingBalanceSuff";
            this.txtClosingBalanceSuff.Size = new System.Drawing.Size(120, 22);
            this.txtClosingBalanceSuff.TabIndex = 7;
            // 
            // groupBox4
            // 
            this.groupBox4.Controls.Add(this.label18);
            this.groupBox4.Controls.Add(this.txtReportAnn);
            this.groupBox4.Controls.Add(this.label17);
            this.groupBox4.Controls.Add(this.txtReportSemi);
            this.groupBox4.Controls.Add(this.label15);
            this.groupBox4.Controls.Add(this.txtReportQly);
            this.groupBox4.Location = new System.Drawing.Point(10, 62);
            this.groupBox4.Name = "groupBox4";
            this.groupBox4.Size = new System.Drawing.Size(620, 106);
            this.groupBox4.TabIndex = 8;
            this.groupBox4.Text = "Report period headings";
            // 
            // label18
            // 
            this.label18.Location = new System.Drawing.Point(10, 20);
            this.label18.Name = "label18";
            this.label18.Size = new System.Drawing.Size(100, 22);
            this.label18.TabIndex = 0;
            this.label18.Text = "Annual";
            this.label18.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtReportAnn
            // 
            this.txtReportAnn.Location = new System.Drawing.Point(116, 20);
            this.txtReportAnn.Name = "txtReportAnn";
            this.txtReportAnn.Size = new System.Drawing.Size(120, 22);
            this.txtReportAnn.TabIndex = 1;
            // 
            // label17
            // 
            this.label17.Location = new System.Drawing.Point(10, 46);
            this.label17.Name = "label17";
            this.label17.Size = new System.Drawing.Size(100, 22);
            this.label17.TabIndex = 2;
            this.label17.Text = "Semi-annual";
            this.label17.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtReportSemi
            // 
            this.txtReportSemi.Location = new System.Drawing.Point(116, 46);
            this.txtReportSemi.Name = "txtReportSemi";
            this.txtReportSemi.Size = new System.Drawing.Size(120, 22);
            this.txtReportSemi.TabIndex = 3;
            // 
            // label15
            // 
            this.label15.Location = new System.Drawing.Point(10, 72);
            this.label15.Name = "label15";
            this.label15.Size = new System.Drawing.Size(100, 22);
            this.label15.TabIndex = 4;
            this.label15.Text = "Quarterly";
            this.label15.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtReportQly
            // 
            this.txtReportQly.Location = new System.Drawing.Point(116, 72);
            this.txtReportQly.Name = "txtReportQly";
            this.txtReportQly.Size = new System.Drawing.Size(120, 22);
            this.txtReportQly.TabIndex = 5;
            // 
            // groupBox10
            // 
            this.groupBox10.Controls.Add(this.textBox1);
            this.groupBox10.Controls.Add(this.textBox2);
            this.groupBox10.Location = new System.Drawing.Point(10, 176);
            this.groupBox10.Name = "groupBox10";
            this.groupBox10.Size = new System.Drawing.Size(620, 54);
            this.groupBox10.TabIndex = 9;
            this.groupBox10.Text = "Actuals and forecast suffixes";
            // 
            // textBox1
            // 
            this.textBox1.Location = new System.Drawing.Point(10, 20);
            this.textBox1.Name = "textBox1";
            this.textBox1.Size = new System.Drawing.Size(120, 22);
            this.textBox1.TabIndex = 0;
            // 
            // textBox2
            // 
            this.textBox2.Location = new System.Drawing.Point(136, 20);
            this.textBox2.Name = "textBox2";
            this.textBox2.Size = new System.Drawing.Size(120, 22);
            this.textBox2.TabIndex = 1;
            // 
            // TabFAST
            // 
            this.TabFAST.Controls.Add(this.chkFASTColorExportedFormulas);
            this.TabFAST.Controls.Add(this.chkFASTColorExportedFormulas_label);
            this.TabFAST.Controls.Add(this.chkFASTColorImporting);
            this.TabFAST.Controls.Add(this.chkFASTColorImporting_label);
            this.TabFAST.Controls.Add(this.chkFASTSpacesBetweenArguments);
            this.TabFAST.Controls.Add(this._chkFASTBlockStructure);
            this.TabFAST.Controls.Add(this.chkFASTColourCounterflows);
            this.TabFAST.Controls.Add(this.chkFASTTotalsColumn);
            this.TabFAST.Controls.Add(this.chkFASTLiveLabels);
            this.TabFAST.Controls.Add(this.chkFASTPyramidStructure);
            this.TabFAST.Controls.Add(this.chkFASTRowAnchorAllLinks);
            this.TabFAST.Controls.Add(this.chkEnforceSingleFormulaPerBlock);
            this.TabFAST.Controls.Add(this.chkFASTFormatOverride);
            this.TabFAST.Controls.Add(this.chk7LineBalance);
            this.TabFAST.Controls.Add(this._btnUseDefaultColors);
            this.TabFAST.Location = new System.Drawing.Point(4, 22);
            this.TabFAST.Name = "TabFAST";
            this.TabFAST.Padding = new System.Windows.Forms.Padding(3);
            this.TabFAST.Size = new System.Drawing.Size(652, 514);
            this.TabFAST.AutoScroll = true;
            this.TabFAST.TabIndex = 3;
            this.TabFAST.Text = "FAST";
            this.TabFAST.UseVisualStyleBackColor = true;
            // 
            // chkFASTColorExportedFormulas
            // 
            this.chkFASTColorExportedFormulas.Location = new System.Drawing.Point(10, 10);
            this.chkFASTColorExportedFormulas.Name = "chkFASTColorExportedFormulas";
            this.chkFASTColorExportedFormulas.Size = new System.Drawing.Size(260, 22);
            this.chkFASTColorExportedFormulas.TabIndex = 0;
            this.chkFASTColorExportedFormulas.Text = "Colour exported formulas";
            this.chkFASTColorExportedFormulas.UseVisualStyleBackColor = true;
            // 
            // chkFASTColorExportedFormulas_label
            // 
            this.chkFASTColorExportedFormulas_label.Location = new System.Drawing.Point(276, 10);
            this.chkFASTColorExportedFormulas_label.Name = "chkFASTColorExportedFormulas_label";
            this.chkFASTColorExportedFormulas_label.Size = new System.Drawing.Size(40, 22);
            this.chkFASTColorExportedFormulas_label.TabIndex = 1;
            this.chkFASTColorExportedFormulas_label.Text = "";
            this.chkFASTColorExportedFormulas_label.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.chkFASTColorExportedFormulas_label.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            // 
            // chkFASTColorImporting
            // 
            this.chkFASTColorImporting.Location = new System.Drawing.Point(10, 36);
            this.chkFASTColorImporting.Name = "chkFASTColorImporting";
            this.chkFASTColorImporting.Size = new System.Drawing.Size(260, 22);
            this.chkFASTColorImporting.TabIndex = 2;
            this.chkFASTColorImporting.Text = "Colour imports";
            this.chkFASTColorImporting.UseVisualStyleBackColor = true;
            // 
            // chkFASTColorImporting_label
            // 
            this.chkFASTColorImporting_label.Location = new System.Drawing.Point(276, 36);
            this.chkFASTColorImporting_label.Name = "chkFASTColorImporting_label";
            this.chkFASTColorImporting_label.Size = new System.Drawing.Size(40, 22);
            this.chkFASTColorImporting_label.TabIndex = 3;
            this.chkFASTColorImporting_label.Text = "";
            this.chkFASTColorImporting_label.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.chkFASTColorImporting_label.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            // 
            // chkFASTSpacesBetweenArguments
            // 
            this.chkFASTSpacesBetweenArguments.Location = new System.Drawing.Point(10, 62);
            this.chkFASTSpacesBetweenArguments.Name = "chkFASTSpacesBetweenArguments";
            this.chkFASTSpacesBetweenArguments.Size = new System.Drawing.Size(260, 22);
            this.chkFASTSpacesBetweenArguments.TabIndex = 4;
            this.chkFASTSpacesBetweenArguments.Text = "Spaces between arguments";
            this.chkFASTSpacesBetweenArguments.UseVisualStyleBackColor = true;
            // 
            // _chkFASTBlockStructure
            // 
            this._chkFASTBlockStructure.Location = new System.Drawing.Point(276, 62);
            this._chkFASTBlockStructure.Name = "_chkFASTBlockStructure";
            this._chkFASTBlockStructure.Size = new System.Drawing.Size(260, 22);
            this._chkFASTBlockStructure.TabIndex = 5;
            this._chkFASTBlockStructure.Text = "FAST block structure";
            this._chkFASTBlockStructure.UseVisualStyleBackColor = true;
            // 
            // chkFASTColourCounterflows
            // 
            this.chkFASTColourCounterflows.Location = new System.Drawing.Point(10, 88);
            this.chkFASTColourCounterflows.Name = "chkFASTColourCounterflows";
            this.chkFASTColourCounterflows.Size = new System.Drawing.Size(260, 22);
            this.chkFASTColourCounterflows.TabIndex = 6;
            this.chkFASTColourCounterflows.Text = "Counter-flows in grey";
            this.chkFASTColourCounterflows.UseVisualStyleBackColor = true;
            // 
            // chkFASTTotalsColumn
            // 
            this.chkFASTTotalsColumn.Location = new System.Drawing.Point(276, 88);
            this.chkFASTTotalsColumn.Name = "chkFASTTotalsColumn";
            this.chkFASTTotalsColumn.Size = new System.Drawing.Size(260, 22);
            this.chkFASTTotalsColumn.TabIndex = 7;
            this.chkFASTTotalsColumn.Text = "Totals column";
            this.chkFASTTotalsColumn.UseVisualStyleBackColor = true;
            // 
            // chkFASTLiveLabels
            // 
            this.chkFASTLiveLabels.Location = new System.Drawing.Point(10, 114);
            this.chkFASTLiveLabels.Name = "chkFASTLiveLabels";
            this.chkFASTLiveLabels.Size = new System.Drawing.Size(260, 22);
            this.chkFASTLiveLabels.TabIndex = 8;
            this.chkFASTLiveLabels.Text = "Live labels";
            this.chkFASTLiveLabels.UseVisualStyleBackColor = true;
            // 
            // chkFASTPyramidStructure
            // 
            this.chkFASTPyramidStructure.Location = new System.Drawing.Point(276, 114);
            this.chkFASTPyramidStructure.Name = "chkFASTPyramidStructure";
            this.chkFASTPyramidStructure.Size = new System.Drawing.Size(260, 22);
            this.chkFASTPyramidStructure.TabIndex = 9;
            this.chkFASTPyramidStructure.Text = "Pyramid structure";
            this.chkFASTPyramidStructure.UseVisualStyleBackColor = true;
            // 
            // chkFASTRowAnchorAllLinks
            // 
            this.chkFASTRowAnchorAllLinks.Location = new System.Drawing.Point(10, 140);
            this.chkFASTRowAnchorAllLinks.Name = "chkFASTRowAnchorAllLinks";
            this.chkFASTRowAnchorAllLinks.Size = new System.Drawing.Size(260, 22);
            this.chkFASTRowAnchorAllLinks.TabIndex = 10;
            this.chkFASTRowAnchorAllLinks.Text = "Row-anchor all links";
            this.chkFASTRowAnchorAllLinks.UseVisualStyleBackColor = true;
            // 
            // chkEnforceSingleFormulaPerBlock
            // 
            this.chkEnforceSingleFormulaPerBlock.Location = new System.Drawing.Point(276, 140);
            this.chkEnforceSingleFormulaPerBlock.Name = "chkEnforceSingleFormulaPerBlock";
            this.chkEnforceSingleFormulaPerBlock.Size = new System.Drawing.Size(260, 22);
            this.chkEnforceSingleFormulaPerBlock.TabIndex = 11;
            this.chkEnforceSingleFormulaPerBlock.Text = "One formula per block";
            this.chkEnforceSingleFormulaPerBlock.UseVisualStyleBackColor = true;
            // 
            // chkFASTFormatOverride
            // 
            this.chkFASTFormatOverride.Location = new System.Drawing.Point(10, 166);
            this.chkFASTFormatOverride.Name = "chkFASTFormatOverride";
            this.chkFASTFormatOverride.Size = new System.Drawing.Size(260, 22);
            this.chkFASTFormatOverride.TabIndex = 12;
            this.chkFASTFormatOverride.Text = "FAST number formats and colours";
            this.chkFASTFormatOverride.UseVisualStyleBackColor = true;
            // 
            // chk7LineBalance
            // 
            this.chk7LineBalance.Location = new System.Drawing.Point(276, 166);
            this.chk7LineBalance.Name = "chk7LineBalance";
            this.chk7LineBalance.Size = new System.Drawing.Size(260, 22);
            this.chk7LineBalance.TabIndex = 13;
            this.chk7LineBalance.Text = "Seven-line balances";
            this.chk7LineBalance.UseVisualStyleBackColor = true;
            // 
            // _btnUseDefaultColors
            // 
            this._btnUseDefaultColors.Location = new System.Drawing.Point(10, 192);
            this._btnUseDefaultColors.Name = "_btnUseDefaultColors";
            this._btnUseDefaultColors.Size = new System.Drawing.Size(130, 23);
            this._btnUseDefaultColors.TabIndex = 14;
            this._btnUseDefaultColors.Text = "Default colours";
            this._btnUseDefaultColors.UseVisualStyleBackColor = true;
            // 
            // TabMonteCarlo
            // 
            this.TabMonteCarlo.Controls.Add(this.GroupBox8);
            this.TabMonteCarlo.Controls.Add(this.lblNumberOfScenarios);
            this.TabMonteCarlo.Controls.Add(this.txtNumberOfScenarios);
            this.TabMonteCarlo.Controls.Add(this.label7);
            this.TabMonteCarlo.Controls.Add(this.txtNumberOfCases);
            this.TabMonteCarlo.Controls.Add(this.chkScenarioSelector);
            this.TabMonteCarlo.Controls.Add(this.chkScenariosAll);
            this.TabMonteCarlo.Controls.Add(this.label10);
            this.TabMonteCarlo.Controls.Add(this.txtTolerance);
            this.TabMonteCarlo.Controls.Add(this.label6);
            this.TabMonteCarlo.Controls.Add(this.txtCopyPasteIterations);
            this.TabMonteCarlo.Location = new System.Drawing.Point(4, 22);
            this.TabMonteCarlo.Name = "TabMonteCarlo";
            this.TabMonteCarlo.Padding = new System.Windows.Forms.Padding(3);
            this.TabMonteCarlo.Size = new System.Drawing.Size(652, 514);
            this.TabMonteCarlo.AutoScroll = true;
            this.TabMonteCarlo.TabIndex = 4;
            this.TabMonteCarlo.Text = "Scenarios";
            this.TabMonteCarlo.UseVisualStyleBackColor = true;
            // 
            // GroupBox8
            // 
            this.GroupBox8.Controls.Add(this.Label25);
            this.GroupBox8.Controls.Add(this.txtMCFile);
            this.GroupBox8.Controls.Add(this._btnMCFile);
            this.GroupBox8.Controls.Add(this._chkAddVBA);
            this.GroupBox8.Location = new System.Drawing.Point(10, 10);
            this.GroupBox8.Name = "GroupBox8";
            this.GroupBox8.Size = new System.Drawing.Size(620, 80);
            this.GroupBox8.TabIndex = 0;
            this.GroupBox8.Text = "Monte Carlo";
            // 
            // Label25
            // 
            this.Label25.Location = new System.Drawing.Point(10, 20);
            this.Label25.Name = "Label25";
            this.Label25.Size = new System.Drawing.Size(100, 22);
            this.Label25.TabIndex = 0;
            this.Label25.Text = "Macro file";
            this.Label25.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtMCFile
            // 
            this.txtMCFile.Location = new System.Drawing.Point(116, 20);
            this.txtMCFile.Name = "txtMCFile";
            this.txtMCFile.Size = new System.Drawing.Size(380, 22);
            this.txtMCFile.TabIndex = 1;
            // 
            // _btnMCFile
            // 
            this._btnMCFile.Location = new System.Drawing.Point(502, 20);
            this._btnMCFile.Name = "_btnMCFile";
            this._btnMCFile.Size = new System.Drawing.Size(30, 23);
            this._btnMCFile.TabIndex = 2;
            this._btnMCFile.Text = "...";
            this._btnMCFile.UseVisualStyleBackColor = true;
            // 
            // _chkAddVBA
            // 
            this._chkAddVBA.Location = new System.Drawing.Point(10, 46);
            this._chkAddVBA.Name = "_chkAddVBA";
            this._chkAddVBA.Size = new System.Drawing.Size(300, 22);
            this._chkAddVBA.TabIndex = 3;
            this._chkAddVBA.Text = "Add the macro to the workbook";
            this._chkAddVBA.UseVisualStyleBackColor = true;
            // 
            // lblNumberOfScenarios
            // 
            this.lblNumberOfScenarios.Location = new System.Drawing.Point(10, 98);
            this.lblNumberOfScenarios.Name = "lblNumberOfScenarios";
            this.lblNumberOfScenarios.Size = new System.Drawing.Size(160, 22);
            this.lblNumberOfScenarios.TabIndex = 1;
            this.lblNumberOfScenarios.Text = "Number of scenarios";
            this.lblNumberOfScenarios.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtNumberOfScenarios
            // 
            this.txtNumberOfScenarios.Location = new System.Drawing.Point(176, 98);
            this.txtNumberOfScenarios.Name = "txtNumberOfScenarios";
            this.txtNumberOfScenarios.Size = new System.Drawing.Size(60, 22);
            this.txtNumberOfScenarios.TabIndex = 2;
            // 
            // label7
            // 
            this.label7.Location = new System.Drawing.Point(242, 98);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(160, 22);
            this.label7.TabIndex = 3;
            this.label7.Text = "Number of cases";
            this.label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtNumberOfCases
            // 
            this.txtNumberOfCases.Location = new System.Drawing.Point(408, 98);
            this.txtNumberOfCases.Name = "txtNumberOfCases";
            this.txtNumberOfCases.Size = new System.Drawing.Size(60, 22);
            this.txtNumberOfCases.TabIndex = 4;
            // 
            // chkScenarioSelector
            // 
            this.chkScenarioSelector.Location = new System.Drawing.Point(10, 124);
            this.chkScenarioSelector.Name = "chkScenarioSelector";
            this.chkScenarioSelector.Size = new System.Drawing.Size(260, 22);
            this.chkScenarioSelector.TabIndex = 5;
            this.chkScenarioSelector.Text = "Scenario selector";
            this.chkScenarioSelector.UseVisualStyleBackColor = true;
            // 
            // chkScenariosAll
            // 
            this.chkScenariosAll.Location = new System.Drawing.Point(276, 124);
            this.chkScenariosAll.Name = "chkScenariosAll";
            this.chkScenariosAll.Size = new System.Drawing.Size(260, 22);
            this.chkScenariosAll.TabIndex = 6;
            this.chkScenariosAll.Text = "All scenarios";
            this.chkScenariosAll.UseVisualStyleBackColor = true;
            // 
            // label10
            // 
            this.label10.Location = new System.Drawing.Point(10, 150);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(160, 22);
            this.label10.TabIndex = 7;
            this.label10.Text = "Tolerance";
            this.label10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtTolerance
            // 
            this.txtTolerance.Location = new System.Drawing.Point(176, 150);
            this.txtTolerance.Name = "txtTolerance";
            this.txtTolerance.Size = new System.Drawing.Size(60, 22);
            this.txtTolerance.TabIndex = 8;
            // 
            // label6
            // 
            this.label6.Location = new System.Drawing.Point(242, 150);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(160, 22);
            this.label6.TabIndex = 9;
            this.label6.Text = "Copy-paste iterations";
            this.label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtCopyPasteIterations
            // 
            this.txtCopyPasteIterations.Location = new System.Drawing.Point(408, 150);
            this.txtCopyPasteIterations.Name = "txtCopyPasteIterations";
            this.txtCopyPasteIterations.Size = new System.Drawing.Size(60, 22);
            this.txtCopyPasteIterations.TabIndex = 10;
            // 
            // TabPowerBI
            // 
            this.TabPowerBI.Controls.Add(this._chkCreateFlatFile);
            this.TabPowerBI.Controls.Add(this.chkFlatFileReportsOnly);
            this.TabPowerBI.Controls.Add(this.chkFlatFileSeparatedTables);
            this.TabPowerBI.Controls.Add(this.chkOneColPerItemPBI);
            this.TabPowerBI.Controls.Add(this.chkBoxSingleVariesByColumn);
            this.TabPowerBI.Controls.Add(this.chkSingleValueColumn);
            this.TabPowerBI.Controls.Add(this.chkIncludeAllTimelinesPowerBI);
            this.TabPowerBI.Location = new System.Drawing.Point(4, 22);
            this.TabPowerBI.Name = "TabPowerBI";
            this.TabPowerBI.Padding = new System.Windows.Forms.Padding(3);
            this.TabPowerBI.Size = new System.Drawing.Size(652, 514);
            this.TabPowerBI.AutoScroll = true;
            this.TabPowerBI.TabIndex = 5;
            this.TabPowerBI.Text = "Power BI";
            this.TabPowerBI.UseVisualStyleBackColor = true;
            // 
            // _chkCreateFlatFile
            // 
            this._chkCreateFlatFile.Location = new System.Drawing.Point(10, 10);
            this._chkCreateFlatFile.Name = "_chkCreateFlatFile";
            this._chkCreateFlatFile.Size = new System.Drawing.Size(300, 22);
            this._chkCreateFlatFile.TabIndex = 0;
            this._chkCreateFlatFile.Text = "Create a flat file table";
            this._chkCreateFlatFile.UseVisualStyleBackColor = true;
            // 
            // chkFlatFileReportsOnly
            // 
            this.chkFlatFileReportsOnly.Location = new System.Drawing.Point(10, 36);
            this.chkFlatFileReportsOnly.Name = "chkFlatFileReportsOnly";
            this.chkFlatFileReportsOnly.Size = new System.Drawing.Size(260, 22);
            this.chkFlatFileReportsOnly.TabIndex = 1;
            this.chkFlatFileReportsOnly.Text = "Reports only";
            this.chkFlatFileReportsOnly.UseVisualStyleBackColor = true;
            // 
            // chkFlatFileSeparatedTables
            // 
            this.chkFlatFileSeparatedTables.Location = new System.Drawing.Point(276, 36);
            this.chkFlatFileSeparatedTables.Name = "chkFlatFileSeparatedTables";
            this.chkFlatFileSeparatedTables.Size = new System.Drawing.Size(260, 22);
            this.chkFlatFileSeparatedTables.TabIndex = 2;
            this.chkFlatFileSeparatedTables.Text = "Separate tables";
            this.chkFlatFileSeparatedTables.UseVisualStyleBackColor = true;
            // 
            // chkOneColPerItemPBI
            // 
            this.chkOneColPerItemPBI.Location = new System.Drawing.Point(10, 62);
            this.chkOneColPerItemPBI.Name = "chkOneColPerItemPBI";
            this.chkOneColPerItemPBI.Size = new System.Drawing.Size(260, 22);
            this.chkOneColPerItemPBI.TabIndex = 3;
            this.chkOneColPerItemPBI.Text = "One column per item";
            this.chkOneColPerItemPBI.UseVisualStyleBackColor = true;
            // 
            // chkBoxSingleVariesByColumn
            // 
            this.chkBoxSingleVariesByColumn.Location = new System.Drawing.Point(276, 62);
            this.chkBoxSingleVariesByColumn.Name = "chkBoxSingleVariesByColumn";
            this.chkBoxSingleVariesByColumn.Size = new System.Drawing.Size(260, 22);
            this.chkBoxSingleVariesByColumn.TabIndex = 4;
            this.chkBoxSingleVariesByColumn.Text = "One column for the dimensions";
            this.chkBoxSingleVariesByColumn.UseVisualStyleBackColor = true;
            // 
            // chkSingleValueColumn
            // 
            this.chkSingleValueColumn.Location = new System.Drawing.Point(10, 88);
            this.chkSingleValueColumn.Name = "chkSingleValueColumn";
            this.chkSingleValueColumn.Size = new System.Drawing.Size(260, 22);
            this.chkSingleValueColumn.TabIndex = 5;
            this.chkSingleValueColumn.Text = "One values column";
            this.chkSingleValueColumn.UseVisualStyleBackColor = true;
            // 
            // chkIncludeAllTimelinesPowerBI
            // 
            this.chkIncludeAllTimelinesPowerBI.Location = new System.Drawing.Point(276, 88);
            this.chkIncludeAllTimelinesPowerBI.Name = "chkIncludeAllTimelinesPowerBI";
            this.chkIncludeAllTimelinesPowerBI.Size = new System.Drawing.Size(260, 22);
            this.chkIncludeAllTimelinesPowerBI.TabIndex = 6;
            this.chkIncludeAllTimelinesPowerBI.Text = "All timelines";
            this.chkIncludeAllTimelinesPowerBI.UseVisualStyleBackColor = true;
            // 
            // TabOther
            // 
            this.TabOther.Controls.Add(this.chkInputsNA);
            this.TabOther.Controls.Add(this.chkFlagAllChanges);
            this.TabOther.Controls.Add(this.Label9);
            this.TabOther.Controls.Add(this.chkUsePreviewWindow);
            this.TabOther.Controls.Add(this.chkAutoPreview);
            this.TabOther.Controls.Add(this.chkHideOnReportClick);
            this.TabOther.Controls.Add(this.chkUseManualCalculation);
            this.TabOther.Controls.Add(this.chkAllowExceptionless);
            this.TabOther.Controls.Add(this.chkBalancesStartPeriod0);
            this.TabOther.Controls.Add(this.chkOpeningBalancesTogether);
            this.TabOther.Controls.Add(this.chkSignSwitchOutsideForBalances);
            this.TabOther.Controls.Add(this.chkMultiTimelineReports);
            this.TabOther.Controls.Add(this.chk2Dconstants);
            this.TabOther.Controls.Add(this.chkUseOpenAIForAmy);
            this.TabOther.Controls.Add(this.chkActualsReport);
            this.TabOther.Controls.Add(this.chkProtectReports);
            this.TabOther.Controls.Add(this.chkImportColoursOnReports);
            this.TabOther.Controls.Add(this.chkRemoveUnnecessarySheetRefs);
            this.TabOther.Location = new System.Drawing.Point(4, 22);
            this.TabOther.Name = "TabOther";
            this.TabOther.Padding = new System.Windows.Forms.Padding(3);
            this.TabOther.Size = new System.Drawing.Size(652, 514);
            this.TabOther.AutoScroll = true;
            this.TabOther.TabIndex = 6;
            this.TabOther.Text = "Other";
            this.TabOther.UseVisualStyleBackColor = true;
            // 
            // chkInputsNA
            // 
            this.chkInputsNA.Location = new System.Drawing.Point(10, 10);
            this.chkInputsNA.Name = "chkInputsNA";
            this.chkInputsNA.Size = new System.Drawing.Size(260, 22);
            this.chkInputsNA.TabIndex = 0;
            this.chkInputsNA.Text = "Inputs start as #N/A";
            this.chkInputsNA.UseVisualStyleBackColor = true;
            // 
            // chkFlagAllChanges
            // 
            this.chkFlagAllChanges.Location = new System.Drawing.Point(276, 10);
            this.chkFlagAllChanges.Name = "chkFlagAllChanges";
            this.chkFlagAllChanges.Size = new System.Drawing.Size(260, 22);
            this.chkFlagAllChanges.TabIndex = 1;
            this.chkFlagAllChanges.Text = "Flag all changes";
            this.chkFlagAllChanges.UseVisualStyleBackColor = true;
            // 
            // Label9
            // 
            this.Label9.Location = new System.Drawing.Point(10, 36);
            this.Label9.Name = "Label9";
            this.Label9.Size = new System.Drawing.Size(80, 22);
            this.Label9.TabIndex = 2;
            this.Label9.Text = "Preview:";
            this.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // chkUsePreviewWindow
            // 
            this.chkUsePreviewWindow.Location = new System.Drawing.Point(10, 62);
            this.chkUsePreviewWindow.Name = "chkUsePreviewWindow";
            this.chkUsePreviewWindow.Size = new System.Drawing.Size(260, 22);
            this.chkUsePreviewWindow.TabIndex = 3;
            this.chkUsePreviewWindow.Text = "Use the preview window";
            this.chkUsePreviewWindow.UseVisualStyleBackColor = true;
            // 
            // chkAutoPreview
            // 
            this.chkAutoPreview.Location = new System.Drawing.Point(276, 62);
            this.chkAutoPreview.Name = "chkAutoPreview";
            this.chkAutoPreview.Size = new System.Drawing.Size(260, 22);
            this.chkAutoPreview.TabIndex = 4;
            this.chkAutoPreview.Text = "Preview automatically";
            this.chkAutoPreview.UseVisualStyleBackColor = true;
            // 
            // chkHideOnReportClick
            // 
            this.chkHideOnReportClick.Location = new System.Drawing.Point(10, 88);
            this.chkHideOnReportClick.Name = "chkHideOnReportClick";
            this.chkHideOnReportClick.Size = new System.Drawing.Size(260, 22);
            this.chkHideOnReportClick.TabIndex = 5;
            this.chkHideOnReportClick.Text = "Hide when a report is clicked";
            this.chkHideOnReportClick.UseVisualStyleBackColor = true;
            // 
            // chkUseManualCalculation
            // 
            this.chkUseManualCalculation.Location = new System.Drawing.Point(276, 88);
            this.chkUseManualCalculation.Name = "chkUseManualCalculation";
            this.chkUseManualCalculation.Size = new System.Drawing.Size(260, 22);
            this.chkUseManualCalculation.TabIndex = 6;
            this.chkUseManualCalculation.Text = "Manual calculation in Excel";
            this.chkUseManualCalculation.UseVisualStyleBackColor = true;
            // 
            // chkAllowExceptionless
            // 
            this.chkAllowExceptionless.Location = new System.Drawing.Point(10, 114);
            this.chkAllowExceptionless.Name = "chkAllowExceptionless";
            this.chkAllowExceptionless.Size = new System.Drawing.Size(260, 22);
            this.chkAllowExceptionless.TabIndex = 7;
            this.chkAllowExceptionless.Text = "Send error reports";
            this.chkAllowExceptionless.UseVisualStyleBackColor = true;
            // 
            // chkBalancesStartPeriod0
            // 
            this.chkBalancesStartPeriod0.Location = new System.Drawing.Point(276, 114);
            this.chkBalancesStartPeriod0.Name = "chkBalancesStartPeriod0";
            this.chkBalancesStartPeriod0.Size = new System.Drawing.Size(260, 22);
            this.chkBalancesStartPeriod0.TabIndex = 8;
            this.chkBalancesStartPeriod0.Text = "Balances start in period 0";
            this.chkBalancesStartPeriod0.UseVisualStyleBackColor = true;
            // 
            // chkOpeningBalancesTogether
            // 
            this.chkOpeningBalancesTogether.Location = new System.Drawing.Point(10, 140);
            this.chkOpeningBalancesTogether.Name = "chkOpeningBalancesTogether";
            this.chkOpeningBalancesTogether.Size = new System.Drawing.Size(260, 22);
            this.chkOpeningBalancesTogether.TabIndex = 9;
            this.chkOpeningBalancesTogether.Text = "Opening balances together";
            this.chkOpeningBalancesTogether.UseVisualStyleBackColor = true;
            // 
            // chkSignSwitchOutsideForBalances
            // 
            this.chkSignSwitchOutsideForBalances.Location = new System.Drawing.Point(276, 140);
            this.chkSignSwitchOutsideForBalances.Name = "chkSignSwitchOutsideForBalances";
            this.chkSignSwitchOutsideForBalances.Size = new System.Drawing.Size(260, 22);
            this.chkSignSwitchOutsideForBalances.TabIndex = 10;
            this.chkSignSwitchOutsideForBalances.Text = "Sign switch outside balances";
            this.chkSignSwitchOutsideForBalances.UseVisualStyleBackColor = true;
            // 
            // chkMultiTimelineReports
            // 
            this.chkMultiTimelineReports.Location = new System.Drawing.Point(10, 166);
            this.chkMultiTimelineReports.Name = "chkMultiTimelineReports";
            this.chkMultiTimelineReports.Size = new System.Drawing.Size(260, 22);
            this.chkMultiTimelineReports.TabIndex = 11;
            this.chkMultiTimelineReports.Text = "Reports over several timelines";
            this.chkMultiTimelineReports.UseVisualStyleBackColor = true;
            // 
            // chk2Dconstants
            // 
            this.chk2Dconstants.Location = new System.Drawing.Point(276, 166);
            this.chk2Dconstants.Name = "chk2Dconstants";
            this.chk2Dconstants.Size = new System.Drawing.Size(260, 22);
            this.chk2Dconstants.TabIndex = 12;
            this.chk2Dconstants.Text = "Two-dimensional constants in tables";
            this.chk2Dconstants.UseVisualStyleBackColor = true;
            // 
            // chkUseOpenAIForAmy
            // 
            this.chkUseOpenAIForAmy.Location = new System.Drawing.Point(10, 192);
            this.chkUseOpenAIForAmy.Name = "chkUseOpenAIForAmy";
            this.chkUseOpenAIForAmy.Size = new System.Drawing.Size(260, 22);
            this.chkUseOpenAIForAmy.TabIndex = 13;
            this.chkUseOpenAIForAmy.Text = "Use OpenAI for Amy";
            this.chkUseOpenAIForAmy.UseVisualStyleBackColor = true;
            // 
            // chkActualsReport
            // 
            this.chkActualsReport.Location = new System.Drawing.Point(276, 192);
            this.chkActualsReport.Name = "chkActualsReport";
            this.chkActualsReport.Size = new System.Drawing.Size(260, 22);
            this.chkActualsReport.TabIndex = 14;
            this.chkActualsReport.Text = "Actuals report";
            this.chkActualsReport.UseVisualStyleBackColor = true;
            // 
            // chkProtectReports
            // 
            this.chkProtectReports.Location = new System.Drawing.Point(10, 218);
            this.chkProtectReports.Name = "chkProtectReports";
            this.chkProtectReports.Size = new System.Drawing.Size(260, 22);
            this.chkProtectReports.TabIndex = 15;
            this.chkProtectReports.Text = "Protect reports";
            this.chkProtectReports.UseVisualStyleBackColor = true;
            // 
            // chkImportColoursOnReports
            // 
            this.chkImportColoursOnReports.Location = new System.Drawing.Point(276, 218);
            this.chkImportColoursOnReports.Name = "chkImportColoursOnReports";
            this.chkImportColoursOnReports.Size = new System.Drawing.Size(260, 22);
            this.chkImportColoursOnReports.TabIndex = 16;
            this.chkImportColoursOnReports.Text = "Import colours on reports";
            this.chkImportColoursOnReports.UseVisualStyleBackColor = true;
            // 
            // chkRemoveUnnecessarySheetRefs
            // 
            this.chkRemoveUnnecessarySheetRefs.Location = new System.Drawing.Point(10, 244);
            this.chkRemoveUnnecessarySheetRefs.Name = "chkRemoveUnnecessarySheetRefs";
            this.chkRemoveUnnecessarySheetRefs.Size = new System.Drawing.Size(300, 22);
            this.chkRemoveUnnecessarySheetRefs.TabIndex = 17;
            this.chkRemoveUnnecessarySheetRefs.Text = "Remove unnecessary sheet references";
            this.chkRemoveUnnecessarySheetRefs.UseVisualStyleBackColor = true;
            // 
            // TabExpert
            // 
            this.TabExpert.Controls.Add(this.checkBox3);
            this.TabExpert.Controls.Add(this.chkTimeDuplication);
            this.TabExpert.Controls.Add(this.chkSimpleCalcsInputs);
            this.TabExpert.Controls.Add(this.chkSimpleCalcsReports);
            this.TabExpert.Controls.Add(this.chkUseNamedRangesInsteadOfRefs);
            this.TabExpert.Controls.Add(this.chkNoTableIngredients);
            this.TabExpert.Controls.Add(this.chkPlaceholdersInPlace);
            this.TabExpert.Controls.Add(this.chkUseNamedRangesForOBXValues);
            this.TabExpert.Controls.Add(this.groupBox1);
            this.TabExpert.Location = new System.Drawing.Point(4, 22);
            this.TabExpert.Name = "TabExpert";
            this.TabExpert.Padding = new System.Windows.Forms.Padding(3);
            this.TabExpert.Size = new System.Drawing.Size(652, 514);
            this.TabExpert.AutoScroll = true;
            this.TabExpert.TabIndex = 7;
            this.TabExpert.Text = "Expert";
            this.TabExpert.UseVisualStyleBackColor = true;
            // 
            // checkBox3
            // 
            this.checkBox3.Location = new System.Drawing.Point(10, 10);
            this.checkBox3.Name = "checkBox3";
            this.checkBox3.Size = new System.Drawing.Size(260, 22);
            this.checkBox3.TabIndex = 0;
            this.checkBox3.Text = "checkBox3";
            this.checkBox3.UseVisualStyleBackColor = true;
            // 
            // chkTimeDuplication
            // 
            this.chkTimeDuplication.Location = new System.Drawing.Point(276, 10);
            this.chkTimeDuplication.Name = "chkTimeDuplication";
            this.chkTimeDuplication.Size = new System.Drawing.Size(260, 22);
            this.chkTimeDuplication.TabIndex = 1;
            this.chkTimeDuplication.Text = "Duplicate time rows";
            this.chkTimeDuplication.UseVisualStyleBackColor = true;
            // 
            // chkSimpleCalcsInputs
            // 
            this.chkSimpleCalcsInputs.Location = new System.Drawing.Point(10, 36);
            this.chkSimpleCalcsInputs.Name = "chkSimpleCalcsInputs";
            this.chkSimpleCalcsInputs.Size = new System.Drawing.Size(260, 22);
            this.chkSimpleCalcsInputs.TabIndex = 2;
            this.chkSimpleCalcsInputs.Text = "Simple calculations on inputs";
            this.chkSimpleCalcsInputs.UseVisualStyleBackColor = true;
            // 
            // chkSimpleCalcsReports
            // 
            this.chkSimpleCalcsReports.Location = new System.Drawing.Point(276, 36);
            this.chkSimpleCalcsReports.Name = "chkSimpleCalcsReports";
            this.chkSimpleCalcsReports.Size = new System.Drawing.Size(260, 22);
            this.chkSimpleCalcsReports.TabIndex = 3;
            this.chkSimpleCalcsReports.Text = "Simple calculations on reports";
            this.chkSimpleCalcsReports.UseVisualStyleBackColor = true;
            // 
            // chkUseNamedRangesInsteadOfRefs
            // 
            this.chkUseNamedRangesInsteadOfRefs.Location = new System.Drawing.Point(10, 62);
            this.chkUseNamedRangesInsteadOfRefs.Name = "chkUseNamedRangesInsteadOfRefs";
            this.chkUseNamedRangesInsteadOfRefs.Size = new System.Drawing.Size(260, 22);
            this.chkUseNamedRangesInsteadOfRefs.TabIndex = 4;
            this.chkUseNamedRangesInsteadOfRefs.Text = "Named ranges instead of references";
            this.chkUseNamedRangesInsteadOfRefs.UseVisualStyleBackColor = true;
            // 
            // chkNoTableIngredients
            // 
            this.chkNoTableIngredients.Location = new System.Drawing.Point(276, 62);
            this.chkNoTableIngredients.Name = "chkNoTableIngredients";
            this.chkNoTableIngredients.Size = new System.Drawing.Size(260, 22);
            this.chkNoTableIngredients.TabIndex = 5;
            this.chkNoTableIngredients.Text = "No table ingredients";
            this.chkNoTableIngredients.UseVisualStyleBackColor = true;
            // 
            // chkPlaceholdersInPlace
            // 
            this.chkPlaceholdersInPlace.Location = new System.Drawing.Point(10, 88);
            this.chkPlaceholdersInPlace.Name = "chkPlaceholdersInPlace";
            this.chkPlaceholdersInPlace.Size = new System.Drawing.Size(260, 22);
            this.chkPlaceholdersInPlace.TabIndex = 6;
            this.chkPlaceholdersInPlace.Text = "Placeholders in place";
            this.chkPlaceholdersInPlace.UseVisualStyleBackColor = true;
            // 
            // chkUseNamedRangesForOBXValues
            // 
            this.chkUseNamedRangesForOBXValues.Location = new System.Drawing.Point(276, 88);
            this.chkUseNamedRangesForOBXValues.Name = "chkUseNamedRangesForOBXValues";
            this.chkUseNamedRangesForOBXValues.Size = new System.Drawing.Size(260, 22);
            this.chkUseNamedRangesForOBXValues.TabIndex = 7;
            this.chkUseNamedRangesForOBXValues.Text = "Named ranges for model values";
            this.chkUseNamedRangesForOBXValues.UseVisualStyleBackColor = true;
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.chkTotalsBelowItem);
            this.groupBox1.Controls.Add(this.chkBlankOutLookBack);
            this.groupBox1.Controls.Add(this.chkIncludeErrorDescription);
            this.groupBox1.Location = new System.Drawing.Point(10, 114);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(620, 80);
            this.groupBox1.TabIndex = 8;
            this.groupBox1.Text = "Totals and errors";
            // 
            // chkTotalsBelowItem
            // 
            this.chkTotalsBelowItem.Location = new System.Drawing.Point(10, 20);
            this.chkTotalsBelowItem.Name = "chkTotalsBelowItem";
            this.chkTotalsBelowItem.Size = new System.Drawing.Size(240, 22);
            this.chkTotalsBelowItem.TabIndex = 0;
            this.chkTotalsBelowItem.Text = "Totals below the item";
            this.chkTotalsBelowItem.UseVisualStyleBackColor = true;
            // 
            // chkBlankOutLookBack
            // 
            this.chkBlankOutLookBack.Location = new System.Drawing.Point(256, 20);
            this.chkBlankOutLookBack.Name = "chkBlankOutLookBack";
            this.chkBlankOutLookBack.Size = new System.Drawing.Size(240, 22);
            this.chkBlankOutLookBack.TabIndex = 1;
            this.chkBlankOutLookBack.Text = "Blank out look-back periods";
            this.chkBlankOutLookBack.UseVisualStyleBackColor = true;
            // 
            // chkIncludeErrorDescription
            // 
            this.chkIncludeErrorDescription.Location = new System.Drawing.Point(10, 46);
            this.chkIncludeErrorDescription.Name = "chkIncludeErrorDescription";
            this.chkIncludeErrorDescription.Size = new System.Drawing.Size(240, 22);
            this.chkIncludeErrorDescription.TabIndex = 2;
            this.chkIncludeErrorDescription.Text = "Include error descriptions";
            this.chkIncludeErrorDescription.UseVisualStyleBackColor = true;
            // 
            // tabPage1
            // 
            this.tabPage1.Controls.Add(this.groupBox6);
            this.tabPage1.Location = new System.Drawing.Point(4, 22);
            this.tabPage1.Name = "tabPage1";
            this.tabPage1.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage1.Size = new System.Drawing.Size(652, 514);
            this.tabPage1.AutoScroll = true;
            this.tabPage1.TabIndex = 8;
            this.tabPage1.Text = "Named ranges";
            this.tabPage1.UseVisualStyleBackColor = true;
            // 
            // groupBox6
            // 
            this.groupBox6.Controls.Add(this.rdoNoNames);
            this.groupBox6.Controls.Add(this.rdoNamedRangeAll);
            this.groupBox6.Controls.Add(this.rdoNamedRangeOnlySelected);
            this.groupBox6.Controls.Add(this.chkNamedRangeAddReportLines);
            this.groupBox6.Controls.Add(this.chkNamedRangeAddInputs);
            this.groupBox6.Controls.Add(this.chkNamedRangeStandardTime);
            this.groupBox6.Controls.Add(this.chkAddNamedRangesTable);
            this.groupBox6.Location = new System.Drawing.Point(10, 10);
            this.groupBox6.Name = "groupBox6";
            this.groupBox6.Size = new System.Drawing.Size(620, 106);
            this.groupBox6.TabIndex = 0;
            this.groupBox6.Text = "Named ranges";
            // 
            // rdoNoNames
            // 
            this.rdoNoNames.Location = new System.Drawing.Point(10, 20);
            this.rdoNoNames.Name = "rdoNoNames";
            this.rdoNoNames.Size = new System.Drawing.Size(160, 22);
            this.rdoNoNames.TabIndex = 0;
            this.rdoNoNames.Text = "None";
            this.rdoNoNames.UseVisualStyleBackColor = true;
            // 
            // rdoNamedRangeAll
            // 
            this.rdoNamedRangeAll.Location = new System.Drawing.Point(176, 20);
            this.rdoNamedRangeAll.Name = "rdoNamedRangeAll";
            this.rdoNamedRangeAll.Size = new System.Drawing.Size(160, 22);
            this.rdoNamedRangeAll.TabIndex = 1;
            this.rdoNamedRangeAll.Text = "All items";
            this.rdoNamedRangeAll.UseVisualStyleBackColor = true;
            // 
            // rdoNamedRangeOnlySelected
            // 
            this.rdoNamedRangeOnlySelected.Location = new System.Drawing.Point(342, 20);
            this.rdoNamedRangeOnlySelected.Name = "rdoNamedRangeOnlySelected";
            this.rdoNamedRangeOnlySelected.Size = new System.Drawing.Size(180, 22);
            this.rdoNamedRangeOnlySelected.TabIndex = 2;
            this.rdoNamedRangeOnlySelected.Text = "Selected items only";
            this.rdoNamedRangeOnlySelected.UseVisualStyleBackColor = true;
            // 
            // chkNamedRangeAddReportLines
            // 
            this.chkNamedRangeAddReportLines.Location = new System.Drawing.Point(10, 46);
            this.chkNamedRangeAddReportLines.Name = "chkNamedRangeAddReportLines";
            this.chkNamedRangeAddReportLines.Size = new System.Drawing.Size(240, 22);
            this.chkNamedRangeAddReportLines.TabIndex = 3;
            this.chkNamedRangeAddReportLines.Text = "Report lines";
            this.chkNamedRangeAddReportLines.UseVisualStyleBackColor = true;
            // 
            // chkNamedRangeAddInputs
            // 
            this.chkNamedRangeAddInputs.Location = new System.Drawing.Point(256, 46);
            this.chkNamedRangeAddInputs.Name = "chkNamedRangeAddInputs";
            this.chkNamedRangeAddInputs.Size = new System.Drawing.Size(240, 22);
            this.chkNamedRangeAddInputs.TabIndex = 4;
            this.chkNamedRangeAddInputs.Text = "Inputs";
            this.chkNamedRangeAddInputs.UseVisualStyleBackColor = true;
            // 
            // chkNamedRangeStandardTime
            // 
            this.chkNamedRangeStandardTime.Location = new System.Drawing.Point(10, 72);
            this.chkNamedRangeStandardTime.Name = "chkNamedRangeStandardTime";
            this.chkNamedRangeStandardTime.Size = new System.Drawing.Size(240, 22);
            this.chkNamedRangeStandardTime.TabIndex = 5;
            this.chkNamedRangeStandardTime.Text = "Standard time rows";
            this.chkNamedRangeStandardTime.UseVisualStyleBackColor = true;
            // 
            // chkAddNamedRangesTable
            // 
            this.chkAddNamedRangesTable.Location = new System.Drawing.Point(256, 72);
            this.chkAddNamedRangesTable.Name = "chkAddNamedRangesTable";
            this.chkAddNamedRangesTable.Size = new System.Drawing.Size(240, 22);
            this.chkAddNamedRangesTable.TabIndex = 6;
            this.chkAddNamedRangesTable.Text = "Table of named ranges";
            this.chkAddNamedRangesTable.UseVisualStyleBackColor = true;
            // 
            // _btnOK
            // 
            this._btnOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this._btnOK.Location = new System.Drawing.Point(436, 564);
            this._btnOK.Name = "_btnOK";
            this._btnOK.Size = new System.Drawing.Size(75, 23);
            this._btnOK.TabIndex = 1;
            this._btnOK.Text = "OK";
            this._btnOK.UseVisualStyleBackColor = true;
            this._btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            // 
            // _btnCancel
            // 
            this._btnCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this._btnCancel.Location = new System.Drawing.Point(517, 564);
            this._btnCancel.Name = "_btnCancel";
            this._btnCancel.Size = new System.Drawing.Size(75, 23);
            this._btnCancel.TabIndex = 2;
            this._btnCancel.Text = "Cancel";
            this._btnCancel.UseVisualStyleBackColor = true;
            this._btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            // 
            // _btnHelp
            // 
            this._btnHelp.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this._btnHelp.Location = new System.Drawing.Point(598, 564);
            this._btnHelp.Name = "_btnHelp";
            this._btnHelp.Size = new System.Drawing.Size(75, 23);
            this._btnHelp.TabIndex = 3;
            this._btnHelp.Text = "Help";
            this._btnHelp.UseVisualStyleBackColor = true;
            // 
            // _btnManage
            // 
            this._btnManage.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this._btnManage.Location = new System.Drawing.Point(12, 564);
            this._btnManage.Name = "_btnManage";
            this._btnManage.Size = new System.Drawing.Size(75, 23);
            this._btnManage.TabIndex = 4;
            this._btnManage.Text = "Settings";
            this._btnManage.UseVisualStyleBackColor = true;
            this._btnManage.ContextMenuStrip = this.mnuManage;
            // 
            // mnuManage
            // 
            this.mnuManage.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
                this.mnuImportSettings,
                this.mnuExportSettings,
                this.toolStripSeparator1,
                this.mnuResetToDefaults});
            this.mnuManage.Name = "mnuManage";
            this.mnuManage.Size = new System.Drawing.Size(180, 76);
            // 
            // mnuImportSettings
            // 
            this.mnuImportSettings.Name = "mnuImportSettings";
            this.mnuImportSettings.Size = new System.Drawing.Size(179, 22);
            this.mnuImportSettings.Text = "Import settings...";
            // 
            // mnuExportSettings
            // 
            this.mnuExportSettings.Name = "mnuExportSettings";
            this.mnuExportSettings.Size = new System.Drawing.Size(179, 22);
            this.mnuExportSettings.Text = "Export settings...";
            // 
            // mnuResetToDefaults
            // 
            this.mnuResetToDefaults.Name = "mnuResetToDefaults";
            this.mnuResetToDefaults.Size = new System.Drawing.Size(179, 22);
            this.mnuResetToDefaults.Text = "Reset to defaults";
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(176, 6);
            // 
            // Options
            // 
            this.AcceptButton = this._btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this._btnCancel;
            this.ClientSize = new System.Drawing.Size(684, 599);
            this.Controls.Add(this.TabControl1);
            this.Controls.Add(this._btnOK);
            this.Controls.Add(this._btnCancel);
            this.Controls.Add(this._btnHelp);
            this.Controls.Add(this._btnManage);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "Options";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Options";
            this.TabControl1.ResumeLayout(false);
            this.TabFile.ResumeLayout(false);
            this.TabFile.PerformLayout();
            this.GroupBox2.ResumeLayout(false);
            this.GroupBox2.PerformLayout();
            this.grpInfo.ResumeLayout(false);
            this.grpInfo.PerformLayout();
            this.TabLayout.ResumeLayout(false);
            this.TabLayout.PerformLayout();
            this.GroupBox3.ResumeLayout(false);
            this.GroupBox3.PerformLayout();
            this.GroupBox5.ResumeLayout(false);
            this.GroupBox5.PerformLayout();
            this.GroupBox7.ResumeLayout(false);
            this.GroupBox7.PerformLayout();
            this.groupBox9.ResumeLayout(false);
            this.groupBox9.PerformLayout();
            this.TabText.ResumeLayout(false);
            this.TabText.PerformLayout();
            this.groupBox4.ResumeLayout(false);
            this.groupBox4.PerformLayout();
            this.groupBox10.ResumeLayout(false);
            this.groupBox10.PerformLayout();
            this.TabFAST.ResumeLayout(false);
            this.TabFAST.PerformLayout();
            this.TabMonteCarlo.ResumeLayout(false);
            this.TabMonteCarlo.PerformLayout();
            this.GroupBox8.ResumeLayout(false);
            this.GroupBox8.PerformLayout();
            this.TabPowerBI.ResumeLayout(false);
            this.TabPowerBI.PerformLayout();
            this.TabOther.ResumeLayout(false);
            this.TabOther.PerformLayout();
            this.TabExpert.ResumeLayout(false);
            this.TabExpert.PerformLayout();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.tabPage1.ResumeLayout(false);
            this.tabPage1.PerformLayout();
            this.groupBox6.ResumeLayout(false);
            this.groupBox6.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.NumericUpDownRecoveryBackup)).EndInit();
            this.mnuManage.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
