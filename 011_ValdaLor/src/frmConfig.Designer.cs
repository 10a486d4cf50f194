namespace ValdaLor
{
    partial class frmConfig
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.toolStripStatusLabel1 = new System.Windows.Forms.ToolStripStatusLabel();
            this.statusStrip1 = new System.Windows.Forms.StatusStrip();
            this.btnSave = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.panel2 = new System.Windows.Forms.Panel();
            this.btnDeploy = new System.Windows.Forms.Button();
            this.openFileDialog1 = new System.Windows.Forms.OpenFileDialog();
            this.tabControl1 = new System.Windows.Forms.TabControl();
            this.tabGeneral = new System.Windows.Forms.TabPage();
            this.grpClient = new System.Windows.Forms.GroupBox();
            this.splitContainer2 = new System.Windows.Forms.SplitContainer();
            this.labRunSecurityProxy = new System.Windows.Forms.Label();
            this.labRunProtect = new System.Windows.Forms.Label();
            this.labCheckEnv = new System.Windows.Forms.Label();
            this.labServerName = new System.Windows.Forms.Label();
            this.labPort = new System.Windows.Forms.Label();
            this.labDefaultLogo = new System.Windows.Forms.Label();
            this.labBackground = new System.Windows.Forms.Label();
            this.labSystemName = new System.Windows.Forms.Label();
            this.cmbRunSecurityProxy = new System.Windows.Forms.ComboBox();
            this.label1 = new System.Windows.Forms.Label();
            this.btnSetIP = new System.Windows.Forms.Button();
            this.cmbRunProtect = new System.Windows.Forms.ComboBox();
            this.cmbCheckEnv = new System.Windows.Forms.ComboBox();
            this.txtServerName = new System.Windows.Forms.TextBox();
            this.txtPort = new System.Windows.Forms.TextBox();
            this.cmbDefaultLogo = new System.Windows.Forms.ComboBox();
            this.btnSelectFile2 = new System.Windows.Forms.Button();
            this.txtSpecifiedBackgrond = new System.Windows.Forms.TextBox();
            this.btnSelectFile1 = new System.Windows.Forms.Button();
            this.txtSpecifiedSysName = new System.Windows.Forms.TextBox();
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.labSCRCenter = new System.Windows.Forms.Label();
            this.labData = new System.Windows.Forms.Label();
            this.labUILanguage = new System.Windows.Forms.Label();
            this.txtSCRCenter = new System.Windows.Forms.TextBox();
            this.btnSelFolder2 = new System.Windows.Forms.Button();
            this.txtData = new System.Windows.Forms.TextBox();
            this.btnSelFolder1 = new System.Windows.Forms.Button();
            this.cmbUILanguage = new System.Windows.Forms.ComboBox();
            this.tabItemClass = new System.Windows.Forms.TabPage();
            this.grbSkillExamOnline = new System.Windows.Forms.GroupBox();
            this.splitContainer5 = new System.Windows.Forms.SplitContainer();
            this.labSkillExamOnline = new System.Windows.Forms.Label();
            this.cmbSkillExamOnline = new System.Windows.Forms.ComboBox();
            this.grpItemClass = new System.Windows.Forms.GroupBox();
            this.splitContainer4 = new System.Windows.Forms.SplitContainer();
            this.labScorePaper = new System.Windows.Forms.Label();
            this.labViewScoreOnEndUI = new System.Windows.Forms.Label();
            this.labScoreByRounding = new System.Windows.Forms.Label();
            this.labViewScoreDetail = new System.Windows.Forms.Label();
            this.cmbShowScoreSummary = new System.Windows.Forms.ComboBox();
            this.cmbViewScoreDetail = new System.Windows.Forms.ComboBox();
            this.cmbViewScoreOnEndUI = new System.Windows.Forms.ComboBox();
            this.cmbScoreByRounding = new System.Windows.Forms.ComboBox();
            this.cmbScorePaper = new System.Windows.Forms.ComboBox();
            this.splitContainer3 = new System.Windows.Forms.SplitContainer();
            this.labItemClass = new System.Windows.Forms.Label();
            this.cmbItemClass = new System.Windows.Forms.ComboBox();
            this.tabSkillTest = new System.Windows.Forms.TabPage();
            this.admingrb2 = new System.Windows.Forms.GroupBox();
            this.splitContainer7 = new System.Windows.Forms.SplitContainer();
            this.labSetting_2_5 = new System.Windows.Forms.Label();
            this.labSetting_2_4 = new System.Windows.Forms.Label();
            this.labSetting_2_1 = new System.Windows.Forms.Label();
            this.labSetting_2_3 = new System.Windows.Forms.Label();
            this.labSetting_2_2 = new System.Windows.Forms.Label();
            this.labSettingName_2 = new System.Windows.Forms.Label();
            this.txtSettingValue_2_5 = new System.Windows.Forms.TextBox();
            this.txtSettingValue_2_4 = new System.Windows.Forms.TextBox();
            this.txtSettingValue_2_3 = new System.Windows.Forms.TextBox();
            this.txtSettingValue_2_2 = new System.Windows.Forms.TextBox();
            this.labSettingValue_2_1 = new System.Windows.Forms.Label();
            this.cmbSettingValue_2 = new System.Windows.Forms.ComboBox();
            this.admingrb1 = new System.Windows.Forms.GroupBox();
            this.splitContainer6 = new System.Windows.Forms.SplitContainer();
            this.labSetting_1_1 = new System.Windows.Forms.Label();
            this.labSetting_1_3 = new System.Windows.Forms.Label();
            this.labSetting_1_2 = new System.Windows.Forms.Label();
            this.labSettingName_1 = new System.Windows.Forms.Label();
            this.txtSettingValue_1_3 = new System.Windows.Forms.TextBox();
            this.txtSettingValue_1_2 = new System.Windows.Forms.TextBox();
            this.labSettingValue_1_1 = new System.Windows.Forms.Label();
            this.cmbSettingValue_1 = new System.Windows.Forms.ComboBox();
            this.folderBrowserDialog1 = new System.Windows.Forms.FolderBrowserDialog();
            this.labUploadMethod = new System.Windows.Forms.Label();
            this.cmbUploadMethod = new System.Windows.Forms.ComboBox();
            this.statusStrip1.SuspendLayout();
            this.panel2.SuspendLayout();
            this.tabControl1.SuspendLayout();
            this.tabGeneral.SuspendLayout();
            this.grpClient.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer2)).BeginInit();
            this.splitContainer2.Panel1.SuspendLayout();
            this.splitContainer2.Panel2.SuspendLayout();
            this.splitContainer2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).BeginInit();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            this.tabItemClass.SuspendLayout();
            this.grbSkillExamOnline.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer5)).BeginInit();
            this.splitContainer5.Panel1.SuspendLayout();
            this.splitContainer5.Panel2.SuspendLayout();
            this.splitContainer5.SuspendLayout();
            this.grpItemClass.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer4)).BeginInit();
            this.splitContainer4.Panel1.SuspendLayout();
            this.splitContainer4.Panel2.SuspendLayout();
            this.splitContainer4.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer3)).BeginInit();
            this.splitContainer3.Panel1.SuspendLayout();
            this.splitContainer3.Panel2.SuspendLayout();
            this.splitContainer3.SuspendLayout();
            this.tabSkillTest.SuspendLayout();
            this.admingrb2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer7)).BeginInit();
            this.splitContainer7.Panel1.SuspendLayout();
            this.splitContainer7.Panel2.SuspendLayout();
            this.splitContainer7.SuspendLayout();
            this.admingrb1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer6)).BeginInit();
            this.splitContainer6.Panel1.SuspendLayout();
            this.splitContainer6.Panel2.SuspendLayout();
            this.splitContainer6.SuspendLayout();
            this.SuspendLayout();
            // 
            // toolStripStatusLabel1
            // 
            this.toolStripStatusLabel1.ForeColor = System.Drawing.Color.Blue;
            this.toolStripStatusLabel1.Name = "toolStripStatusLabel1";
            this.toolStripStatusLabel1.Size = new System.Drawing.Size(0, 17);
            // 
            // statusStrip1
            // 
            this.statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripStatusLabel1});
            this.statusStrip1.Location = new System.Drawing.Point(0, 586);
            this.statusStrip1.Name = "statusStrip1";
            this.statusStrip1.Size = new System.Drawing.Size(799, 22);
            this.statusStrip1.TabIndex = 18;
            this.statusStrip1.Text = "statusStrip1";
            // 
            // btnSave
            // 
            this.btnSave.BackColor = System.Drawing.Color.LightSteelBlue;
            this.btnSave.Font = new System.Drawing.Font("微軟正黑體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.btnSave.Location = new System.Drawing.Point(3, 6);
            this.btnSave.Name = "btnSave";
            this.btnSave.Size = new System.Drawing.Size(95, 32);
            this.btnSave.TabIndex = 12;
            this.btnSave.Text = "存\u3000檔";
            this.btnSave.UseVisualStyleBackColor = false;
            this.btnSave.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.BackColor = System.Drawing.SystemColors.ControlLight;
            this.btnCancel.Font = new System.Drawing.Font("微軟正黑體", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.btnCancel.Location = new System.Drawing.Point(255, 6);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(95, 32);
            this.btnCancel.TabIndex = 13;
            this.btnCancel.Text = "離\u3000開";
            this.btnCancel.UseVisualStyleBackColor = false;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.btnDeploy);
            this.panel2.Controls.Add(this.btnSave);
            this.panel2.Controls.Add(this.btnCancel);
            this.panel2.Location = new System.Drawing.Point(427, 542);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(360, 41);
            this.panel2.TabIndex = 17;
            // 
            // btnDeploy
            // 
            this.btnDeploy.BackColor = System.Drawing.Color.LightSteelBlue;
            this.btnDeploy.Font = new System.Drawing.Font("微軟正黑體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.btnDeploy.Location = new System.Drawing.Point(104, 6);
            this.btnDeploy.Name = "btnDeploy";
            this.btnDeploy.Size = new System.Drawing.Size(145, 32);
            this.btnDeploy.TabIndex = 14;
            this.btnDeploy.Text = "存檔並發佈更新";
            this.btnDeploy.UseVisualStyleBackColor = false;
            this.btnDeploy.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // openFileDialog1
            // 
            this.openFileDialog1.FileName = "openFileDialog1";
            // 
            // tabControl1
            // 
            this.tabControl1.Controls.Add(this.tabGeneral);
            this.tabControl1.Controls.Add(this.tabItemClass);
            this.tabControl1.Controls.Add(this.tabSkillTest);
            this.tabControl1.Location = new System.Drawing.Point(12, 12);
            this.tabControl1.Name = "tabControl1";
            this.tabControl1.SelectedIndex = 0;
            this.tabControl1.Size = new System.Drawing.Size(775, 524);
            this.tabControl1.TabIndex = 19;
            // 
            // tabGeneral
            // 
            this.tabGeneral.Controls.Add(this.grpClient);
            this.tabGeneral.Controls.Add(this.splitContainer1);
            this.tabGeneral.Location = new System.Drawing.Point(4, 28);
            this.tabGeneral.Name = "tabGeneral";
            this.tabGeneral.Padding = new System.Windows.Forms.Padding(3);
            this.tabGeneral.Size = new System.Drawing.Size(767, 492);
            this.tabGeneral.TabIndex = 0;
            this.tabGeneral.Text = "公用組態";
            this.tabGeneral.UseVisualStyleBackColor = true;
            // 
            // grpClient
            // 
            this.grpClient.Controls.Add(this.splitContainer2);
            this.grpClient.Location = new System.Drawing.Point(6, 130);
            this.grpClient.Name = "grpClient";
            this.grpClient.Size = new System.Drawing.Size(755, 356);
            this.grpClient.TabIndex = 17;
            this.grpClient.TabStop = false;
            this.grpClient.Text = "測驗端設定";
            // 
            // splitContainer2
            // 
            this.splitContainer2.IsSplitterFixed = true;
            this.splitContainer2.Location = new System.Drawing.Point(6, 26);
            this.splitContainer2.Name = "splitContainer2";
            // 
            // splitContainer2.Panel1
            // 
            this.splitContainer2.Panel1.Controls.Add(this.labUploadMethod);
            this.splitContainer2.Panel1.Controls.Add(this.labRunSecurityProxy);
            this.splitContainer2.Panel1.Controls.Add(this.labRunProtect);
            this.splitContainer2.Panel1.Controls.Add(this.labCheckEnv);
            this.splitContainer2.Panel1.Controls.Add(this.labServerName);
            this.splitContainer2.Panel1.Controls.Add(this.labPort);
            this.splitContainer2.Panel1.Controls.Add(this.labDefaultLogo);
            this.splitContainer2.Panel1.Controls.Add(this.labBackground);
            this.splitContainer2.Panel1.Controls.Add(this.labSystemName);
            // 
            // splitContainer2.Panel2
            // 
            this.splitContainer2.Panel2.Controls.Add(this.cmbUploadMethod);
            this.splitContainer2.Panel2.Controls.Add(this.cmbRunSecurityProxy);
            this.splitContainer2.Panel2.Controls.Add(this.label1);
            this.splitContainer2.Panel2.Controls.Add(this.btnSetIP);
            this.splitContainer2.Panel2.Controls.Add(this.cmbRunProtect);
            this.splitContainer2.Panel2.Controls.Add(this.cmbCheckEnv);
            this.splitContainer2.Panel2.Controls.Add(this.txtServerName);
            this.splitContainer2.Panel2.Controls.Add(this.txtPort);
            this.splitContainer2.Panel2.Controls.Add(this.cmbDefaultLogo);
            this.splitContainer2.Panel2.Controls.Add(this.btnSelectFile2);
            this.splitContainer2.Panel2.Controls.Add(this.txtSpecifiedBackgrond);
            this.splitContainer2.Panel2.Controls.Add(this.btnSelectFile1);
            this.splitContainer2.Panel2.Controls.Add(this.txtSpecifiedSysName);
            this.splitContainer2.Size = new System.Drawing.Size(743, 325);
            this.splitContainer2.SplitterDistance = 247;
            this.splitContainer2.TabIndex = 10;
            this.splitContainer2.TabStop = false;
            // 
            // labRunSecurityProxy
            // 
            this.labRunSecurityProxy.AutoSize = true;
            this.labRunSecurityProxy.Location = new System.Drawing.Point(10, 255);
            this.labRunSecurityProxy.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labRunSecurityProxy.Name = "labRunSecurityProxy";
            this.labRunSecurityProxy.Size = new System.Drawing.Size(140, 19);
            this.labRunSecurityProxy.TabIndex = 6;
            this.labRunSecurityProxy.Text = "執行網路防弊程式 : ";
            // 
            // labRunProtect
            // 
            this.labRunProtect.AutoSize = true;
            this.labRunProtect.Location = new System.Drawing.Point(10, 219);
            this.labRunProtect.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labRunProtect.Name = "labRunProtect";
            this.labRunProtect.Size = new System.Drawing.Size(140, 19);
            this.labRunProtect.TabIndex = 5;
            this.labRunProtect.Text = "啟動執行防弊程式 : ";
            // 
            // labCheckEnv
            // 
            this.labCheckEnv.AutoSize = true;
            this.labCheckEnv.Location = new System.Drawing.Point(10, 185);
            this.labCheckEnv.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labCheckEnv.Name = "labCheckEnv";
            this.labCheckEnv.Size = new System.Drawing.Size(140, 19);
            this.labCheckEnv.TabIndex = 4;
            this.labCheckEnv.Text = "顯示測驗環境檢查 : ";
            // 
            // labServerName
            // 
            this.labServerName.AutoSize = true;
            this.labServerName.Location = new System.Drawing.Point(10, 15);
            this.labServerName.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labServerName.Name = "labServerName";
            this.labServerName.Size = new System.Drawing.Size(95, 19);
            this.labServerName.TabIndex = 0;
            this.labServerName.Text = "伺服器位址 : ";
            // 
            // labPort
            // 
            this.labPort.AutoSize = true;
            this.labPort.Location = new System.Drawing.Point(10, 49);
            this.labPort.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labPort.Name = "labPort";
            this.labPort.Size = new System.Drawing.Size(139, 19);
            this.labPort.TabIndex = 3;
            this.labPort.Text = "本機測驗服務Port : ";
            // 
            // labDefaultLogo
            // 
            this.labDefaultLogo.AutoSize = true;
            this.labDefaultLogo.Location = new System.Drawing.Point(10, 83);
            this.labDefaultLogo.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labDefaultLogo.Name = "labDefaultLogo";
            this.labDefaultLogo.Size = new System.Drawing.Size(110, 19);
            this.labDefaultLogo.TabIndex = 1;
            this.labDefaultLogo.Text = "預設認證背景 : ";
            // 
            // labBackground
            // 
            this.labBackground.AutoSize = true;
            this.labBackground.Location = new System.Drawing.Point(10, 120);
            this.labBackground.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labBackground.Name = "labBackground";
            this.labBackground.Size = new System.Drawing.Size(140, 19);
            this.labBackground.TabIndex = 2;
            this.labBackground.Text = "指定認證背景圖檔 : ";
            // 
            // labSystemName
            // 
            this.labSystemName.AutoSize = true;
            this.labSystemName.Location = new System.Drawing.Point(10, 151);
            this.labSystemName.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labSystemName.Name = "labSystemName";
            this.labSystemName.Size = new System.Drawing.Size(140, 19);
            this.labSystemName.TabIndex = 3;
            this.labSystemName.Text = "指定系統名稱圖檔 : ";
            // 
            // cmbRunSecurityProxy
            // 
            this.cmbRunSecurityProxy.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbRunSecurityProxy.FormattingEnabled = true;
            this.cmbRunSecurityProxy.Location = new System.Drawing.Point(10, 252);
            this.cmbRunSecurityProxy.Name = "cmbRunSecurityProxy";
            this.cmbRunSecurityProxy.Size = new System.Drawing.Size(142, 27);
            this.cmbRunSecurityProxy.TabIndex = 15;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(10, 252);
            this.label1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(140, 19);
            this.label1.TabIndex = 14;
            this.label1.Text = "啟動執行防弊程式 : ";
            // 
            // btnSetIP
            // 
            this.btnSetIP.Font = new System.Drawing.Font("新細明體", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.btnSetIP.Location = new System.Drawing.Point(341, 15);
            this.btnSetIP.Name = "btnSetIP";
            this.btnSetIP.Size = new System.Drawing.Size(89, 21);
            this.btnSetIP.TabIndex = 5;
            this.btnSetIP.TabStop = false;
            this.btnSetIP.Text = "取得本機位址";
            this.btnSetIP.UseVisualStyleBackColor = true;
            this.btnSetIP.Click += new System.EventHandler(this.btnSetIP_Click);
            // 
            // cmbRunProtect
            // 
            this.cmbRunProtect.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbRunProtect.FormattingEnabled = true;
            this.cmbRunProtect.Location = new System.Drawing.Point(10, 216);
            this.cmbRunProtect.Name = "cmbRunProtect";
            this.cmbRunProtect.Size = new System.Drawing.Size(142, 27);
            this.cmbRunProtect.TabIndex = 13;
            // 
            // cmbCheckEnv
            // 
            this.cmbCheckEnv.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbCheckEnv.FormattingEnabled = true;
            this.cmbCheckEnv.Location = new System.Drawing.Point(10, 182);
            this.cmbCheckEnv.Name = "cmbCheckEnv";
            this.cmbCheckEnv.Size = new System.Drawing.Size(142, 27);
            this.cmbCheckEnv.TabIndex = 12;
            // 
            // txtServerName
            // 
            this.txtServerName.Location = new System.Drawing.Point(10, 11);
            this.txtServerName.Name = "txtServerName";
            this.txtServerName.Size = new System.Drawing.Size(325, 27);
            this.txtServerName.TabIndex = 4;
            this.txtServerName.Leave += new System.EventHandler(this.txtServerName_Leave);
            // 
            // txtPort
            // 
            this.txtPort.Location = new System.Drawing.Point(10, 46);
            this.txtPort.Name = "txtPort";
            this.txtPort.Size = new System.Drawing.Size(142, 27);
            this.txtPort.TabIndex = 6;
            // 
            // cmbDefaultLogo
            // 
            this.cmbDefaultLogo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbDefaultLogo.FormattingEnabled = true;
            this.cmbDefaultLogo.Location = new System.Drawing.Point(10, 80);
            this.cmbDefaultLogo.Name = "cmbDefaultLogo";
            this.cmbDefaultLogo.Size = new System.Drawing.Size(142, 27);
            this.cmbDefaultLogo.TabIndex = 7;
            // 
            // btnSelectFile2
            // 
            this.btnSelectFile2.Font = new System.Drawing.Font("新細明體", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.btnSelectFile2.Location = new System.Drawing.Point(341, 152);
            this.btnSelectFile2.Name = "btnSelectFile2";
            this.btnSelectFile2.Size = new System.Drawing.Size(23, 21);
            this.btnSelectFile2.TabIndex = 11;
            this.btnSelectFile2.TabStop = false;
            this.btnSelectFile2.Text = "...";
            this.btnSelectFile2.UseVisualStyleBackColor = true;
            this.btnSelectFile2.Click += new System.EventHandler(this.btnSelectFile_Click);
            // 
            // txtSpecifiedBackgrond
            // 
            this.txtSpecifiedBackgrond.Location = new System.Drawing.Point(10, 114);
            this.txtSpecifiedBackgrond.Name = "txtSpecifiedBackgrond";
            this.txtSpecifiedBackgrond.Size = new System.Drawing.Size(325, 27);
            this.txtSpecifiedBackgrond.TabIndex = 8;
            // 
            // btnSelectFile1
            // 
            this.btnSelectFile1.Font = new System.Drawing.Font("新細明體", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.btnSelectFile1.Location = new System.Drawing.Point(341, 118);
            this.btnSelectFile1.Name = "btnSelectFile1";
            this.btnSelectFile1.Size = new System.Drawing.Size(23, 21);
            this.btnSelectFile1.TabIndex = 9;
            this.btnSelectFile1.TabStop = false;
            this.btnSelectFile1.Text = "...";
            this.btnSelectFile1.UseVisualStyleBackColor = true;
            this.btnSelectFile1.Click += new System.EventHandler(this.btnSelectFile_Click);
            // 
            // txtSpecifiedSysName
            // 
            this.txtSpecifiedSysName.Location = new System.Drawing.Point(10, 148);
            this.txtSpecifiedSysName.Name = "txtSpecifiedSysName";
            this.txtSpecifiedSysName.Size = new System.Drawing.Size(324, 27);
            this.txtSpecifiedSysName.TabIndex = 10;
            // 
            // splitContainer1
            // 
            this.splitContainer1.IsSplitterFixed = true;
            this.splitContainer1.Location = new System.Drawing.Point(12, 6);
            this.splitContainer1.Name = "splitContainer1";
            // 
            // splitContainer1.Panel1
            // 
            this.splitContainer1.Panel1.Controls.Add(this.labSCRCenter);
            this.splitContainer1.Panel1.Controls.Add(this.labData);
            this.splitContainer1.Panel1.Controls.Add(this.labUILanguage);
            // 
            // splitContainer1.Panel2
            // 
            this.splitContainer1.Panel2.Controls.Add(this.txtSCRCenter);
            this.splitContainer1.Panel2.Controls.Add(this.btnSelFolder2);
            this.splitContainer1.Panel2.Controls.Add(this.txtData);
            this.splitContainer1.Panel2.Controls.Add(this.btnSelFolder1);
            this.splitContainer1.Panel2.Controls.Add(this.cmbUILanguage);
            this.splitContainer1.Size = new System.Drawing.Size(743, 118);
            this.splitContainer1.SplitterDistance = 247;
            this.splitContainer1.TabIndex = 18;
            this.splitContainer1.TabStop = false;
            // 
            // labSCRCenter
            // 
            this.labSCRCenter.AutoSize = true;
            this.labSCRCenter.Location = new System.Drawing.Point(10, 82);
            this.labSCRCenter.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labSCRCenter.Name = "labSCRCenter";
            this.labSCRCenter.Size = new System.Drawing.Size(114, 19);
            this.labSCRCenter.TabIndex = 6;
            this.labSCRCenter.Text = "考生作答路徑：";
            // 
            // labData
            // 
            this.labData.AutoSize = true;
            this.labData.Location = new System.Drawing.Point(10, 47);
            this.labData.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labData.Name = "labData";
            this.labData.Size = new System.Drawing.Size(114, 19);
            this.labData.TabIndex = 5;
            this.labData.Text = "考生資料路徑：";
            // 
            // labUILanguage
            // 
            this.labUILanguage.AutoSize = true;
            this.labUILanguage.Location = new System.Drawing.Point(10, 9);
            this.labUILanguage.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labUILanguage.Name = "labUILanguage";
            this.labUILanguage.Size = new System.Drawing.Size(84, 19);
            this.labUILanguage.TabIndex = 4;
            this.labUILanguage.Text = "顯示語系：";
            // 
            // txtSCRCenter
            // 
            this.txtSCRCenter.Location = new System.Drawing.Point(10, 79);
            this.txtSCRCenter.Name = "txtSCRCenter";
            this.txtSCRCenter.Size = new System.Drawing.Size(325, 27);
            this.txtSCRCenter.TabIndex = 12;
            // 
            // btnSelFolder2
            // 
            this.btnSelFolder2.Font = new System.Drawing.Font("新細明體", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.btnSelFolder2.Location = new System.Drawing.Point(341, 83);
            this.btnSelFolder2.Name = "btnSelFolder2";
            this.btnSelFolder2.Size = new System.Drawing.Size(23, 21);
            this.btnSelFolder2.TabIndex = 13;
            this.btnSelFolder2.TabStop = false;
            this.btnSelFolder2.Text = "...";
            this.btnSelFolder2.UseVisualStyleBackColor = true;
            this.btnSelFolder2.Click += new System.EventHandler(this.btnSelectFolder_Click);
            // 
            // txtData
            // 
            this.txtData.Location = new System.Drawing.Point(10, 44);
            this.txtData.Name = "txtData";
            this.txtData.Size = new System.Drawing.Size(325, 27);
            this.txtData.TabIndex = 10;
            // 
            // btnSelFolder1
            // 
            this.btnSelFolder1.Font = new System.Drawing.Font("新細明體", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.btnSelFolder1.Location = new System.Drawing.Point(341, 48);
            this.btnSelFolder1.Name = "btnSelFolder1";
            this.btnSelFolder1.Size = new System.Drawing.Size(23, 21);
            this.btnSelFolder1.TabIndex = 11;
            this.btnSelFolder1.TabStop = false;
            this.btnSelFolder1.Text = "...";
            this.btnSelFolder1.UseVisualStyleBackColor = true;
            this.btnSelFolder1.Click += new System.EventHandler(this.btnSelectFolder_Click);
            // 
            // cmbUILanguage
            // 
            this.cmbUILanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbUILanguage.FormattingEnabled = true;
            this.cmbUILanguage.Location = new System.Drawing.Point(12, 9);
            this.cmbUILanguage.Name = "cmbUILanguage";
            this.cmbUILanguage.Size = new System.Drawing.Size(142, 27);
            this.cmbUILanguage.TabIndex = 6;
            // 
            // tabItemClass
            // 
            this.tabItemClass.Controls.Add(this.grbSkillExamOnline);
            this.tabItemClass.Controls.Add(this.grpItemClass);
            this.tabItemClass.Controls.Add(this.splitContainer3);
            this.tabItemClass.Location = new System.Drawing.Point(4, 28);
            this.tabItemClass.Name = "tabItemClass";
            this.tabItemClass.Padding = new System.Windows.Forms.Padding(3);
            this.tabItemClass.Size = new System.Drawing.Size(767, 492);
            this.tabItemClass.TabIndex = 1;
            this.tabItemClass.Text = "認證組態";
            this.tabItemClass.UseVisualStyleBackColor = true;
            // 
            // grbSkillExamOnline
            // 
            this.grbSkillExamOnline.Controls.Add(this.splitContainer5);
            this.grbSkillExamOnline.Location = new System.Drawing.Point(6, 262);
            this.grbSkillExamOnline.Name = "grbSkillExamOnline";
            this.grbSkillExamOnline.Size = new System.Drawing.Size(754, 66);
            this.grbSkillExamOnline.TabIndex = 22;
            this.grbSkillExamOnline.TabStop = false;
            this.grbSkillExamOnline.Text = "術科測驗設定";
            this.grbSkillExamOnline.Visible = false;
            // 
            // splitContainer5
            // 
            this.splitContainer5.IsSplitterFixed = true;
            this.splitContainer5.Location = new System.Drawing.Point(6, 20);
            this.splitContainer5.Name = "splitContainer5";
            // 
            // splitContainer5.Panel1
            // 
            this.splitContainer5.Panel1.Controls.Add(this.labSkillExamOnline);
            // 
            // splitContainer5.Panel2
            // 
            this.splitContainer5.Panel2.Controls.Add(this.cmbSkillExamOnline);
            this.splitContainer5.Size = new System.Drawing.Size(742, 43);
            this.splitContainer5.SplitterDistance = 246;
            this.splitContainer5.TabIndex = 21;
            this.splitContainer5.TabStop = false;
            // 
            // labSkillExamOnline
            // 
            this.labSkillExamOnline.AutoSize = true;
            this.labSkillExamOnline.Location = new System.Drawing.Point(10, 10);
            this.labSkillExamOnline.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labSkillExamOnline.Name = "labSkillExamOnline";
            this.labSkillExamOnline.Size = new System.Drawing.Size(234, 19);
            this.labSkillExamOnline.TabIndex = 7;
            this.labSkillExamOnline.Text = "APP Inventor使用網路連線測驗：";
            // 
            // cmbSkillExamOnline
            // 
            this.cmbSkillExamOnline.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbSkillExamOnline.FormattingEnabled = true;
            this.cmbSkillExamOnline.Location = new System.Drawing.Point(3, 7);
            this.cmbSkillExamOnline.Name = "cmbSkillExamOnline";
            this.cmbSkillExamOnline.Size = new System.Drawing.Size(166, 27);
            this.cmbSkillExamOnline.TabIndex = 6;
            this.cmbSkillExamOnline.SelectionChangeCommitted += new System.EventHandler(this.cmbSkillExamOnline_SelectionChangeCommitted);
            // 
            // grpItemClass
            // 
            this.grpItemClass.Controls.Add(this.splitContainer4);
            this.grpItemClass.Location = new System.Drawing.Point(6, 57);
            this.grpItemClass.Name = "grpItemClass";
            this.grpItemClass.Size = new System.Drawing.Size(755, 196);
            this.grpItemClass.TabIndex = 21;
            this.grpItemClass.TabStop = false;
            this.grpItemClass.Text = "組態設定";
            // 
            // splitContainer4
            // 
            this.splitContainer4.IsSplitterFixed = true;
            this.splitContainer4.Location = new System.Drawing.Point(5, 28);
            this.splitContainer4.Name = "splitContainer4";
            // 
            // splitContainer4.Panel1
            // 
            this.splitContainer4.Panel1.Controls.Add(this.labScorePaper);
            this.splitContainer4.Panel1.Controls.Add(this.labViewScoreOnEndUI);
            this.splitContainer4.Panel1.Controls.Add(this.labScoreByRounding);
            this.splitContainer4.Panel1.Controls.Add(this.labViewScoreDetail);
            // 
            // splitContainer4.Panel2
            // 
            this.splitContainer4.Panel2.Controls.Add(this.cmbShowScoreSummary);
            this.splitContainer4.Panel2.Controls.Add(this.cmbViewScoreDetail);
            this.splitContainer4.Panel2.Controls.Add(this.cmbViewScoreOnEndUI);
            this.splitContainer4.Panel2.Controls.Add(this.cmbScoreByRounding);
            this.splitContainer4.Panel2.Controls.Add(this.cmbScorePaper);
            this.splitContainer4.Size = new System.Drawing.Size(744, 159);
            this.splitContainer4.SplitterDistance = 247;
            this.splitContainer4.TabIndex = 20;
            this.splitContainer4.TabStop = false;
            // 
            // labScorePaper
            // 
            this.labScorePaper.AutoSize = true;
            this.labScorePaper.Location = new System.Drawing.Point(10, 10);
            this.labScorePaper.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labScorePaper.Name = "labScorePaper";
            this.labScorePaper.Size = new System.Drawing.Size(144, 19);
            this.labScorePaper.TabIndex = 7;
            this.labScorePaper.Text = "成績單產生及列印：";
            // 
            // labViewScoreOnEndUI
            // 
            this.labViewScoreOnEndUI.AutoSize = true;
            this.labViewScoreOnEndUI.Location = new System.Drawing.Point(10, 87);
            this.labViewScoreOnEndUI.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labViewScoreOnEndUI.Name = "labViewScoreOnEndUI";
            this.labViewScoreOnEndUI.Size = new System.Drawing.Size(230, 19);
            this.labViewScoreOnEndUI.TabIndex = 6;
            this.labViewScoreOnEndUI.Text = "Show Total Score on the End UI:";
            // 
            // labScoreByRounding
            // 
            this.labScoreByRounding.AutoSize = true;
            this.labScoreByRounding.Location = new System.Drawing.Point(10, 47);
            this.labScoreByRounding.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labScoreByRounding.Name = "labScoreByRounding";
            this.labScoreByRounding.Size = new System.Drawing.Size(144, 19);
            this.labScoreByRounding.TabIndex = 5;
            this.labScoreByRounding.Text = "成績總分四捨五入：";
            // 
            // labViewScoreDetail
            // 
            this.labViewScoreDetail.AutoSize = true;
            this.labViewScoreDetail.Location = new System.Drawing.Point(10, 124);
            this.labViewScoreDetail.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labViewScoreDetail.Name = "labViewScoreDetail";
            this.labViewScoreDetail.Size = new System.Drawing.Size(174, 19);
            this.labViewScoreDetail.TabIndex = 4;
            this.labViewScoreDetail.Text = "顯示「檢視作答結果」：";
            // 
            // cmbShowScoreSummary
            // 
            this.cmbShowScoreSummary.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbShowScoreSummary.Enabled = false;
            this.cmbShowScoreSummary.FormattingEnabled = true;
            this.cmbShowScoreSummary.Location = new System.Drawing.Point(175, 121);
            this.cmbShowScoreSummary.Name = "cmbShowScoreSummary";
            this.cmbShowScoreSummary.Size = new System.Drawing.Size(191, 27);
            this.cmbShowScoreSummary.TabIndex = 10;
            this.cmbShowScoreSummary.SelectionChangeCommitted += new System.EventHandler(this.cmbShowScoreSummary_SelectionChangeCommitted);
            // 
            // cmbViewScoreDetail
            // 
            this.cmbViewScoreDetail.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbViewScoreDetail.FormattingEnabled = true;
            this.cmbViewScoreDetail.Location = new System.Drawing.Point(3, 121);
            this.cmbViewScoreDetail.Name = "cmbViewScoreDetail";
            this.cmbViewScoreDetail.Size = new System.Drawing.Size(166, 27);
            this.cmbViewScoreDetail.TabIndex = 9;
            this.cmbViewScoreDetail.SelectionChangeCommitted += new System.EventHandler(this.cmbViewScoreDetail_SelectionChangeCommitted);
            // 
            // cmbViewScoreOnEndUI
            // 
            this.cmbViewScoreOnEndUI.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbViewScoreOnEndUI.FormattingEnabled = true;
            this.cmbViewScoreOnEndUI.Location = new System.Drawing.Point(3, 84);
            this.cmbViewScoreOnEndUI.Name = "cmbViewScoreOnEndUI";
            this.cmbViewScoreOnEndUI.Size = new System.Drawing.Size(166, 27);
            this.cmbViewScoreOnEndUI.TabIndex = 8;
            this.cmbViewScoreOnEndUI.SelectionChangeCommitted += new System.EventHandler(this.cmbViewScoreOnEndUI_SelectionChangeCommitted);
            // 
            // cmbScoreByRounding
            // 
            this.cmbScoreByRounding.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbScoreByRounding.FormattingEnabled = true;
            this.cmbScoreByRounding.Location = new System.Drawing.Point(3, 44);
            this.cmbScoreByRounding.Name = "cmbScoreByRounding";
            this.cmbScoreByRounding.Size = new System.Drawing.Size(166, 27);
            this.cmbScoreByRounding.TabIndex = 7;
            this.cmbScoreByRounding.SelectionChangeCommitted += new System.EventHandler(this.cmbScoreByRounding_SelectionChangeCommitted);
            // 
            // cmbScorePaper
            // 
            this.cmbScorePaper.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbScorePaper.FormattingEnabled = true;
            this.cmbScorePaper.Location = new System.Drawing.Point(3, 7);
            this.cmbScorePaper.Name = "cmbScorePaper";
            this.cmbScorePaper.Size = new System.Drawing.Size(166, 27);
            this.cmbScorePaper.TabIndex = 6;
            this.cmbScorePaper.SelectionChangeCommitted += new System.EventHandler(this.cmbScorePaper_SelectionChangeCommitted);
            // 
            // splitContainer3
            // 
            this.splitContainer3.IsSplitterFixed = true;
            this.splitContainer3.Location = new System.Drawing.Point(11, 6);
            this.splitContainer3.Name = "splitContainer3";
            // 
            // splitContainer3.Panel1
            // 
            this.splitContainer3.Panel1.Controls.Add(this.labItemClass);
            // 
            // splitContainer3.Panel2
            // 
            this.splitContainer3.Panel2.Controls.Add(this.cmbItemClass);
            this.splitContainer3.Size = new System.Drawing.Size(744, 45);
            this.splitContainer3.SplitterDistance = 247;
            this.splitContainer3.TabIndex = 19;
            this.splitContainer3.TabStop = false;
            // 
            // labItemClass
            // 
            this.labItemClass.AutoSize = true;
            this.labItemClass.Location = new System.Drawing.Point(10, 12);
            this.labItemClass.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labItemClass.Name = "labItemClass";
            this.labItemClass.Size = new System.Drawing.Size(114, 19);
            this.labItemClass.TabIndex = 4;
            this.labItemClass.Text = "選擇認證組態：";
            // 
            // cmbItemClass
            // 
            this.cmbItemClass.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbItemClass.FormattingEnabled = true;
            this.cmbItemClass.Location = new System.Drawing.Point(3, 9);
            this.cmbItemClass.Name = "cmbItemClass";
            this.cmbItemClass.Size = new System.Drawing.Size(142, 27);
            this.cmbItemClass.TabIndex = 6;
            this.cmbItemClass.SelectionChangeCommitted += new System.EventHandler(this.cmbItemClass_SelectionChangeCommitted);
            // 
            // tabSkillTest
            // 
            this.tabSkillTest.Controls.Add(this.admingrb2);
            this.tabSkillTest.Controls.Add(this.admingrb1);
            this.tabSkillTest.Location = new System.Drawing.Point(4, 28);
            this.tabSkillTest.Name = "tabSkillTest";
            this.tabSkillTest.Size = new System.Drawing.Size(767, 492);
            this.tabSkillTest.TabIndex = 2;
            this.tabSkillTest.Text = "測驗組態";
            this.tabSkillTest.UseVisualStyleBackColor = true;
            // 
            // admingrb2
            // 
            this.admingrb2.Controls.Add(this.splitContainer7);
            this.admingrb2.Location = new System.Drawing.Point(7, 178);
            this.admingrb2.Name = "admingrb2";
            this.admingrb2.Size = new System.Drawing.Size(754, 218);
            this.admingrb2.TabIndex = 24;
            this.admingrb2.TabStop = false;
            this.admingrb2.Text = "網路評分設定";
            // 
            // splitContainer7
            // 
            this.splitContainer7.IsSplitterFixed = true;
            this.splitContainer7.Location = new System.Drawing.Point(6, 20);
            this.splitContainer7.Name = "splitContainer7";
            // 
            // splitContainer7.Panel1
            // 
            this.splitContainer7.Panel1.Controls.Add(this.labSetting_2_5);
            this.splitContainer7.Panel1.Controls.Add(this.labSetting_2_4);
            this.splitContainer7.Panel1.Controls.Add(this.labSetting_2_1);
            this.splitContainer7.Panel1.Controls.Add(this.labSetting_2_3);
            this.splitContainer7.Panel1.Controls.Add(this.labSetting_2_2);
            this.splitContainer7.Panel1.Controls.Add(this.labSettingName_2);
            // 
            // splitContainer7.Panel2
            // 
            this.splitContainer7.Panel2.Controls.Add(this.txtSettingValue_2_5);
            this.splitContainer7.Panel2.Controls.Add(this.txtSettingValue_2_4);
            this.splitContainer7.Panel2.Controls.Add(this.txtSettingValue_2_3);
            this.splitContainer7.Panel2.Controls.Add(this.txtSettingValue_2_2);
            this.splitContainer7.Panel2.Controls.Add(this.labSettingValue_2_1);
            this.splitContainer7.Panel2.Controls.Add(this.cmbSettingValue_2);
            this.splitContainer7.Size = new System.Drawing.Size(742, 195);
            this.splitContainer7.SplitterDistance = 246;
            this.splitContainer7.TabIndex = 21;
            this.splitContainer7.TabStop = false;
            // 
            // labSetting_2_5
            // 
            this.labSetting_2_5.AutoSize = true;
            this.labSetting_2_5.Location = new System.Drawing.Point(10, 164);
            this.labSetting_2_5.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labSetting_2_5.Name = "labSetting_2_5";
            this.labSetting_2_5.Size = new System.Drawing.Size(114, 19);
            this.labSetting_2_5.TabIndex = 12;
            this.labSetting_2_5.Text = "清除成績網址：";
            // 
            // labSetting_2_4
            // 
            this.labSetting_2_4.AutoSize = true;
            this.labSetting_2_4.Location = new System.Drawing.Point(10, 133);
            this.labSetting_2_4.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labSetting_2_4.Name = "labSetting_2_4";
            this.labSetting_2_4.Size = new System.Drawing.Size(114, 19);
            this.labSetting_2_4.TabIndex = 11;
            this.labSetting_2_4.Text = "下載成績網址：";
            // 
            // labSetting_2_1
            // 
            this.labSetting_2_1.AutoSize = true;
            this.labSetting_2_1.Location = new System.Drawing.Point(10, 40);
            this.labSetting_2_1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labSetting_2_1.Name = "labSetting_2_1";
            this.labSetting_2_1.Size = new System.Drawing.Size(84, 19);
            this.labSetting_2_1.TabIndex = 10;
            this.labSetting_2_1.Text = "認證類別：";
            // 
            // labSetting_2_3
            // 
            this.labSetting_2_3.AutoSize = true;
            this.labSetting_2_3.Location = new System.Drawing.Point(10, 102);
            this.labSetting_2_3.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labSetting_2_3.Name = "labSetting_2_3";
            this.labSetting_2_3.Size = new System.Drawing.Size(114, 19);
            this.labSetting_2_3.TabIndex = 9;
            this.labSetting_2_3.Text = "評分視窗網址：";
            // 
            // labSetting_2_2
            // 
            this.labSetting_2_2.AutoSize = true;
            this.labSetting_2_2.Location = new System.Drawing.Point(10, 71);
            this.labSetting_2_2.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labSetting_2_2.Name = "labSetting_2_2";
            this.labSetting_2_2.Size = new System.Drawing.Size(84, 19);
            this.labSetting_2_2.TabIndex = 8;
            this.labSetting_2_2.Text = "試卷代號：";
            // 
            // labSettingName_2
            // 
            this.labSettingName_2.AutoSize = true;
            this.labSettingName_2.Location = new System.Drawing.Point(10, 10);
            this.labSettingName_2.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labSettingName_2.Name = "labSettingName_2";
            this.labSettingName_2.Size = new System.Drawing.Size(114, 19);
            this.labSettingName_2.TabIndex = 7;
            this.labSettingName_2.Text = "評分類型名稱：";
            // 
            // txtSettingValue_2_5
            // 
            this.txtSettingValue_2_5.Location = new System.Drawing.Point(3, 161);
            this.txtSettingValue_2_5.Name = "txtSettingValue_2_5";
            this.txtSettingValue_2_5.Size = new System.Drawing.Size(484, 27);
            this.txtSettingValue_2_5.TabIndex = 15;
            this.txtSettingValue_2_5.Leave += new System.EventHandler(this.txtSettingValue_2_5_Leave);
            // 
            // txtSettingValue_2_4
            // 
            this.txtSettingValue_2_4.Location = new System.Drawing.Point(3, 130);
            this.txtSettingValue_2_4.Name = "txtSettingValue_2_4";
            this.txtSettingValue_2_4.Size = new System.Drawing.Size(484, 27);
            this.txtSettingValue_2_4.TabIndex = 14;
            this.txtSettingValue_2_4.Leave += new System.EventHandler(this.txtSettingValue_2_4_Leave);
            // 
            // txtSettingValue_2_3
            // 
            this.txtSettingValue_2_3.Location = new System.Drawing.Point(3, 99);
            this.txtSettingValue_2_3.Name = "txtSettingValue_2_3";
            this.txtSettingValue_2_3.Size = new System.Drawing.Size(484, 27);
            this.txtSettingValue_2_3.TabIndex = 13;
            this.txtSettingValue_2_3.Leave += new System.EventHandler(this.txtSettingValue_2_3_Leave);
            // 
            // txtSettingValue_2_2
            // 
            this.txtSettingValue_2_2.Location = new System.Drawing.Point(3, 68);
            this.txtSettingValue_2_2.Name = "txtSettingValue_2_2";
            this.txtSettingValue_2_2.Size = new System.Drawing.Size(484, 27);
            this.txtSettingValue_2_2.TabIndex = 12;
            this.txtSettingValue_2_2.Leave += new System.EventHandler(this.txtSettingValue_2_2_Leave);
            // 
            // labSettingValue_2_1
            // 
            this.labSettingValue_2_1.AutoSize = true;
            this.labSettingValue_2_1.Location = new System.Drawing.Point(4, 40);
            this.labSettingValue_2_1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labSettingValue_2_1.Name = "labSettingValue_2_1";
            this.labSettingValue_2_1.Size = new System.Drawing.Size(0, 19);
            this.labSettingValue_2_1.TabIndex = 11;
            // 
            // cmbSettingValue_2
            // 
            this.cmbSettingValue_2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbSettingValue_2.FormattingEnabled = true;
            this.cmbSettingValue_2.Location = new System.Drawing.Point(3, 7);
            this.cmbSettingValue_2.Name = "cmbSettingValue_2";
            this.cmbSettingValue_2.Size = new System.Drawing.Size(166, 27);
            this.cmbSettingValue_2.TabIndex = 6;
            this.cmbSettingValue_2.SelectedIndexChanged += new System.EventHandler(this.cmbSettingValue_2_SelectedIndexChanged);
            // 
            // admingrb1
            // 
            this.admingrb1.Controls.Add(this.splitContainer6);
            this.admingrb1.Location = new System.Drawing.Point(7, 15);
            this.admingrb1.Name = "admingrb1";
            this.admingrb1.Size = new System.Drawing.Size(754, 157);
            this.admingrb1.TabIndex = 23;
            this.admingrb1.TabStop = false;
            this.admingrb1.Text = "網路連線測驗設定";
            // 
            // splitContainer6
            // 
            this.splitContainer6.IsSplitterFixed = true;
            this.splitContainer6.Location = new System.Drawing.Point(6, 20);
            this.splitContainer6.Name = "splitContainer6";
            // 
            // splitContainer6.Panel1
            // 
            this.splitContainer6.Panel1.Controls.Add(this.labSetting_1_1);
            this.splitContainer6.Panel1.Controls.Add(this.labSetting_1_3);
            this.splitContainer6.Panel1.Controls.Add(this.labSetting_1_2);
            this.splitContainer6.Panel1.Controls.Add(this.labSettingName_1);
            // 
            // splitContainer6.Panel2
            // 
            this.splitContainer6.Panel2.Controls.Add(this.txtSettingValue_1_3);
            this.splitContainer6.Panel2.Controls.Add(this.txtSettingValue_1_2);
            this.splitContainer6.Panel2.Controls.Add(this.labSettingValue_1_1);
            this.splitContainer6.Panel2.Controls.Add(this.cmbSettingValue_1);
            this.splitContainer6.Size = new System.Drawing.Size(742, 131);
            this.splitContainer6.SplitterDistance = 246;
            this.splitContainer6.TabIndex = 21;
            this.splitContainer6.TabStop = false;
            // 
            // labSetting_1_1
            // 
            this.labSetting_1_1.AutoSize = true;
            this.labSetting_1_1.Location = new System.Drawing.Point(10, 40);
            this.labSetting_1_1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labSetting_1_1.Name = "labSetting_1_1";
            this.labSetting_1_1.Size = new System.Drawing.Size(84, 19);
            this.labSetting_1_1.TabIndex = 10;
            this.labSetting_1_1.Text = "認證類別：";
            // 
            // labSetting_1_3
            // 
            this.labSetting_1_3.AutoSize = true;
            this.labSetting_1_3.Location = new System.Drawing.Point(10, 101);
            this.labSetting_1_3.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labSetting_1_3.Name = "labSetting_1_3";
            this.labSetting_1_3.Size = new System.Drawing.Size(84, 19);
            this.labSetting_1_3.TabIndex = 9;
            this.labSetting_1_3.Text = "測驗網址：";
            // 
            // labSetting_1_2
            // 
            this.labSetting_1_2.AutoSize = true;
            this.labSetting_1_2.Location = new System.Drawing.Point(10, 71);
            this.labSetting_1_2.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labSetting_1_2.Name = "labSetting_1_2";
            this.labSetting_1_2.Size = new System.Drawing.Size(84, 19);
            this.labSetting_1_2.TabIndex = 8;
            this.labSetting_1_2.Text = "科目代號：";
            // 
            // labSettingName_1
            // 
            this.labSettingName_1.AutoSize = true;
            this.labSettingName_1.Location = new System.Drawing.Point(10, 10);
            this.labSettingName_1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labSettingName_1.Name = "labSettingName_1";
            this.labSettingName_1.Size = new System.Drawing.Size(84, 19);
            this.labSettingName_1.TabIndex = 7;
            this.labSettingName_1.Text = "科目名稱：";
            // 
            // txtSettingValue_1_3
            // 
            this.txtSettingValue_1_3.Location = new System.Drawing.Point(3, 98);
            this.txtSettingValue_1_3.Name = "txtSettingValue_1_3";
            this.txtSettingValue_1_3.Size = new System.Drawing.Size(484, 27);
            this.txtSettingValue_1_3.TabIndex = 13;
            this.txtSettingValue_1_3.Leave += new System.EventHandler(this.txtSettingValue_1_3_Leave);
            // 
            // txtSettingValue_1_2
            // 
            this.txtSettingValue_1_2.Location = new System.Drawing.Point(3, 68);
            this.txtSettingValue_1_2.Name = "txtSettingValue_1_2";
            this.txtSettingValue_1_2.Size = new System.Drawing.Size(484, 27);
            this.txtSettingValue_1_2.TabIndex = 12;
            this.txtSettingValue_1_2.Leave += new System.EventHandler(this.txtSettingValue_1_2_Leave);
            // 
            // labSettingValue_1_1
            // 
            this.labSettingValue_1_1.AutoSize = true;
            this.labSettingValue_1_1.Location = new System.Drawing.Point(4, 40);
            this.labSettingValue_1_1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labSettingValue_1_1.Name = "labSettingValue_1_1";
            this.labSettingValue_1_1.Size = new System.Drawing.Size(0, 19);
            this.labSettingValue_1_1.TabIndex = 11;
            // 
            // cmbSettingValue_1
            // 
            this.cmbSettingValue_1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbSettingValue_1.FormattingEnabled = true;
            this.cmbSettingValue_1.Location = new System.Drawing.Point(3, 7);
            this.cmbSettingValue_1.Name = "cmbSettingValue_1";
            this.cmbSettingValue_1.Size = new System.Drawing.Size(166, 27);
            this.cmbSettingValue_1.TabIndex = 6;
            this.cmbSettingValue_1.SelectionChangeCommitted += new System.EventHandler(this.cmbSettingValue_1_SelectionChangeCommitted);
            // 
            // labUploadMethod
            // 
            this.labUploadMethod.AutoSize = true;
            this.labUploadMethod.Location = new System.Drawing.Point(10, 291);
            this.labUploadMethod.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.labUploadMethod.Name = "labUploadMethod";
            this.labUploadMethod.Size = new System.Drawing.Size(125, 19);
            this.labUploadMethod.TabIndex = 7;
            this.labUploadMethod.Text = "作答檔上傳方式 : ";
            // 
            // cmbUploadMethod
            // 
            this.cmbUploadMethod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbUploadMethod.FormattingEnabled = true;
            this.cmbUploadMethod.Location = new System.Drawing.Point(10, 288);
            this.cmbUploadMethod.Name = "cmbUploadMethod";
            this.cmbUploadMethod.Size = new System.Drawing.Size(324, 27);
            this.cmbUploadMethod.TabIndex = 16;
            // 
            // frmConfig
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(9F, 19F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(799, 608);
            this.Controls.Add(this.tabControl1);
            this.Controls.Add(this.statusStrip1);
            this.Controls.Add(this.panel2);
            this.Font = new System.Drawing.Font("微軟正黑體", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.Name = "frmConfig";
            this.Text = "系統組態設定";
            this.Load += new System.EventHandler(this.frmConfig_Load);
            this.statusStrip1.ResumeLayout(false);
            this.statusStrip1.PerformLayout();
            this.panel2.ResumeLayout(false);
            this.tabControl1.ResumeLayout(false);
            this.tabGeneral.ResumeLayout(false);
            this.grpClient.ResumeLayout(false);
            this.splitContainer2.Panel1.ResumeLayout(false);
            this.splitContainer2.Panel1.PerformLayout();
            this.splitContainer2.Panel2.ResumeLayout(false);
            this.splitContainer2.Panel2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer2)).EndInit();
            this.splitContainer2.ResumeLayout(false);
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel1.PerformLayout();
            this.splitContainer1.Panel2.ResumeLayout(false);
            this.splitContainer1.Panel2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).EndInit();
            this.splitContainer1.ResumeLayout(false);
            this.tabItemClass.ResumeLayout(false);
            this.grbSkillExamOnline.ResumeLayout(false);
            this.splitContainer5.Panel1.ResumeLayout(false);
            this.splitContainer5.Panel1.PerformLayout();
            this.splitContainer5.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer5)).EndInit();
            this.splitContainer5.ResumeLayout(false);
            this.grpItemClass.ResumeLayout(false);
            this.splitContainer4.Panel1.ResumeLayout(false);
            this.splitContainer4.Panel1.PerformLayout();
            this.splitContainer4.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer4)).EndInit();
            this.splitContainer4.ResumeLayout(false);
            this.splitContainer3.Panel1.ResumeLayout(false);
            this.splitContainer3.Panel1.PerformLayout();
            this.splitContainer3.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer3)).EndInit();
            this.splitContainer3.ResumeLayout(false);
            this.tabSkillTest.ResumeLayout(false);
            this.admingrb2.ResumeLayout(false);
            this.splitContainer7.Panel1.ResumeLayout(false);
            this.splitContainer7.Panel1.PerformLayout();
            this.splitContainer7.Panel2.ResumeLayout(false);
            this.splitContainer7.Panel2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer7)).EndInit();
            this.splitContainer7.ResumeLayout(false);
            this.admingrb1.ResumeLayout(false);
            this.splitContainer6.Panel1.ResumeLayout(false);
            this.splitContainer6.Panel1.PerformLayout();
            this.splitContainer6.Panel2.ResumeLayout(false);
            this.splitContainer6.Panel2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer6)).EndInit();
            this.splitContainer6.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabel1;
        private System.Windows.Forms.StatusStrip statusStrip1;
        private System.Windows.Forms.Button btnSave;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.OpenFileDialog openFileDialog1;
        private System.Windows.Forms.TabControl tabControl1;
        private System.Windows.Forms.TabPage tabGeneral;
        private System.Windows.Forms.TabPage tabItemClass;
        private System.Windows.Forms.GroupBox grpClient;
        private System.Windows.Forms.SplitContainer splitContainer2;
        private System.Windows.Forms.Label labServerName;
        private System.Windows.Forms.Label labPort;
        private System.Windows.Forms.Label labDefaultLogo;
        private System.Windows.Forms.Label labBackground;
        private System.Windows.Forms.Label labSystemName;
        private System.Windows.Forms.TextBox txtServerName;
        private System.Windows.Forms.TextBox txtPort;
        private System.Windows.Forms.ComboBox cmbDefaultLogo;
        private System.Windows.Forms.Button btnSelectFile2;
        private System.Windows.Forms.TextBox txtSpecifiedBackgrond;
        private System.Windows.Forms.Button btnSelectFile1;
        private System.Windows.Forms.TextBox txtSpecifiedSysName;
        private System.Windows.Forms.SplitContainer splitContainer1;
        private System.Windows.Forms.Label labSCRCenter;
        private System.Windows.Forms.Label labData;
        private System.Windows.Forms.Label labUILanguage;
        private System.Windows.Forms.TextBox txtSCRCenter;
        private System.Windows.Forms.Button btnSelFolder2;
        private System.Windows.Forms.TextBox txtData;
        private System.Windows.Forms.Button btnSelFolder1;
        private System.Windows.Forms.ComboBox cmbUILanguage;
        private System.Windows.Forms.SplitContainer splitContainer3;
        private System.Windows.Forms.Label labItemClass;
        private System.Windows.Forms.ComboBox cmbItemClass;
        private System.Windows.Forms.Label labRunProtect;
        private System.Windows.Forms.Label labCheckEnv;
        private System.Windows.Forms.ComboBox cmbRunProtect;
        private System.Windows.Forms.ComboBox cmbCheckEnv;
        private System.Windows.Forms.SplitContainer splitContainer4;
        private System.Windows.Forms.Label labViewScoreOnEndUI;
        private System.Windows.Forms.Label labScoreByRounding;
        private System.Windows.Forms.Label labViewScoreDetail;
        private System.Windows.Forms.ComboBox cmbScorePaper;
        private System.Windows.Forms.ComboBox cmbScoreByRounding;
        private System.Windows.Forms.Label labScorePaper;
        private System.Windows.Forms.ComboBox cmbShowScoreSummary;
        private System.Windows.Forms.ComboBox cmbViewScoreDetail;
        private System.Windows.Forms.ComboBox cmbViewScoreOnEndUI;
        private System.Windows.Forms.GroupBox grpItemClass;
        private System.Windows.Forms.Button btnDeploy;
        private System.Windows.Forms.FolderBrowserDialog folderBrowserDialog1;
        private System.Windows.Forms.Button btnSetIP;
        private System.Windows.Forms.Label labRunSecurityProxy;
        private System.Windows.Forms.ComboBox cmbRunSecurityProxy;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.GroupBox grbSkillExamOnline;
        private System.Windows.Forms.SplitContainer splitContainer5;
        private System.Windows.Forms.Label labSkillExamOnline;
        private System.Windows.Forms.ComboBox cmbSkillExamOnline;
        private System.Windows.Forms.TabPage tabSkillTest;
        private System.Windows.Forms.GroupBox admingrb1;
        private System.Windows.Forms.SplitContainer splitContainer6;
        private System.Windows.Forms.Label labSettingName_1;
        private System.Windows.Forms.ComboBox cmbSettingValue_1;
        private System.Windows.Forms.Label labSetting_1_2;
        private System.Windows.Forms.Label labSetting_1_1;
        private System.Windows.Forms.Label labSetting_1_3;
        private System.Windows.Forms.Label labSettingValue_1_1;
        private System.Windows.Forms.TextBox txtSettingValue_1_3;
        private System.Windows.Forms.TextBox txtSettingValue_1_2;
        private System.Windows.Forms.GroupBox admingrb2;
        private System.Windows.Forms.SplitContainer splitContainer7;
        private System.Windows.Forms.Label labSetting_2_1;
        private System.Windows.Forms.Label labSetting_2_3;
        private System.Windows.Forms.Label labSetting_2_2;
        private System.Windows.Forms.Label labSettingName_2;
        private System.Windows.Forms.TextBox txtSettingValue_2_3;
        private System.Windows.Forms.TextBox txtSettingValue_2_2;
        private System.Windows.Forms.Label labSettingValue_2_1;
        private System.Windows.Forms.ComboBox cmbSettingValue_2;
        private System.Windows.Forms.Label labSetting_2_5;
        private System.Windows.Forms.Label labSetting_2_4;
        private System.Windows.Forms.TextBox txtSettingValue_2_5;
        private System.Windows.Forms.TextBox txtSettingValue_2_4;
        private System.Windows.Forms.Label labUploadMethod;
        private System.Windows.Forms.ComboBox cmbUploadMethod;
    }
}
