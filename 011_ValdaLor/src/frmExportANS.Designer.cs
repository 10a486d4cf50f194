namespace ValdaLor
{
    partial class frmExportANS
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmExportANS));
            this.panel1 = new System.Windows.Forms.Panel();
            this.labExprotANSDesc1 = new System.Windows.Forms.Label();
            this.labExprotANSTitle1 = new System.Windows.Forms.Label();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.gbExportTo = new System.Windows.Forms.GroupBox();
            this.labTips = new System.Windows.Forms.Label();
            this.labExportLayer3 = new System.Windows.Forms.Label();
            this.labExportLayer2 = new System.Windows.Forms.Label();
            this.labExportLayer1 = new System.Windows.Forms.Label();
            this.cmbLayer3 = new System.Windows.Forms.ComboBox();
            this.cmbLayer2 = new System.Windows.Forms.ComboBox();
            this.cmbLayer1 = new System.Windows.Forms.ComboBox();
            this.btnSelExportDir = new System.Windows.Forms.Button();
            this.txtExportDir = new System.Windows.Forms.TextBox();
            this.labExportDir2 = new System.Windows.Forms.Label();
            this.labExportDir1 = new System.Windows.Forms.Label();
            this.gbExportFrom = new System.Windows.Forms.GroupBox();
            this.lstSubject = new System.Windows.Forms.CheckedListBox();
            this.lstClassRoom = new System.Windows.Forms.CheckedListBox();
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnExportANS = new System.Windows.Forms.Button();
            this.cmbItemNo = new System.Windows.Forms.ComboBox();
            this.label5 = new System.Windows.Forms.Label();
            this.cmbENDTIME = new System.Windows.Forms.ComboBox();
            this.cmbBGNTIME = new System.Windows.Forms.ComboBox();
            this.labSubject = new System.Windows.Forms.Label();
            this.labItemNo = new System.Windows.Forms.Label();
            this.labClassRoom = new System.Windows.Forms.Label();
            this.labExamTime = new System.Windows.Forms.Label();
            this.statusStrip1 = new System.Windows.Forms.StatusStrip();
            this.tsProgressBar = new System.Windows.Forms.ToolStripProgressBar();
            this.folderBrowserDialog1 = new System.Windows.Forms.FolderBrowserDialog();
            this.bkw = new System.ComponentModel.BackgroundWorker();
            this.panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.gbExportTo.SuspendLayout();
            this.gbExportFrom.SuspendLayout();
            this.statusStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel1
            // 
            this.panel1.BackColor = System.Drawing.Color.White;
            this.panel1.Controls.Add(this.labExprotANSDesc1);
            this.panel1.Controls.Add(this.labExprotANSTitle1);
            this.panel1.Controls.Add(this.pictureBox1);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Top;
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(727, 87);
            this.panel1.TabIndex = 1;
            // 
            // labExprotANSDesc1
            // 
            this.labExprotANSDesc1.AutoSize = true;
            this.labExprotANSDesc1.Font = new System.Drawing.Font("微軟正黑體", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.labExprotANSDesc1.Location = new System.Drawing.Point(135, 36);
            this.labExprotANSDesc1.Name = "labExprotANSDesc1";
            this.labExprotANSDesc1.Size = new System.Drawing.Size(565, 19);
            this.labExprotANSDesc1.TabIndex = 2;
            this.labExprotANSDesc1.Text = "匯出目錄結構如下說明：<匯出路徑>\\<第一層目錄>\\<第二層目錄>\\<第三層目錄>";
            // 
            // labExprotANSTitle1
            // 
            this.labExprotANSTitle1.AutoSize = true;
            this.labExprotANSTitle1.Font = new System.Drawing.Font("微軟正黑體", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.labExprotANSTitle1.Location = new System.Drawing.Point(121, 15);
            this.labExprotANSTitle1.Name = "labExprotANSTitle1";
            this.labExprotANSTitle1.Size = new System.Drawing.Size(138, 21);
            this.labExprotANSTitle1.TabIndex = 1;
            this.labExprotANSTitle1.Text = "考生作答檔案匯出";
            // 
            // pictureBox1
            // 
            this.pictureBox1.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("pictureBox1.BackgroundImage")));
            this.pictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
            this.pictureBox1.InitialImage = null;
            this.pictureBox1.Location = new System.Drawing.Point(12, 12);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(79, 71);
            this.pictureBox1.TabIndex = 0;
            this.pictureBox1.TabStop = false;
            // 
            // gbExportTo
            // 
            this.gbExportTo.Controls.Add(this.labTips);
            this.gbExportTo.Controls.Add(this.labExportLayer3);
            this.gbExportTo.Controls.Add(this.labExportLayer2);
            this.gbExportTo.Controls.Add(this.labExportLayer1);
            this.gbExportTo.Controls.Add(this.cmbLayer3);
            this.gbExportTo.Controls.Add(this.cmbLayer2);
            this.gbExportTo.Controls.Add(this.cmbLayer1);
            this.gbExportTo.Controls.Add(this.btnSelExportDir);
            this.gbExportTo.Controls.Add(this.txtExportDir);
            this.gbExportTo.Controls.Add(this.labExportDir2);
            this.gbExportTo.Controls.Add(this.labExportDir1);
            this.gbExportTo.Font = new System.Drawing.Font("微軟正黑體", 11.25F);
            this.gbExportTo.Location = new System.Drawing.Point(12, 91);
            this.gbExportTo.Name = "gbExportTo";
            this.gbExportTo.Size = new System.Drawing.Size(707, 193);
            this.gbExportTo.TabIndex = 2;
            this.gbExportTo.TabStop = false;
            this.gbExportTo.Text = "匯出目錄";
            // 
            // labTips
            // 
            this.labTips.AutoSize = true;
            this.labTips.ForeColor = System.Drawing.Color.Blue;
            this.labTips.Location = new System.Drawing.Point(127, 162);
            this.labTips.Name = "labTips";
            this.labTips.Size = new System.Drawing.Size(357, 19);
            this.labTips.TabIndex = 10;
            this.labTips.Text = "範例說明：Ｃ:\\Export\\F601\\0900~1000\\P03-1110";
            // 
            // labExportLayer3
            // 
            this.labExportLayer3.AutoSize = true;
            this.labExportLayer3.Location = new System.Drawing.Point(457, 127);
            this.labExportLayer3.Name = "labExportLayer3";
            this.labExportLayer3.Size = new System.Drawing.Size(94, 19);
            this.labExportLayer3.TabIndex = 9;
            this.labExportLayer3.Text = "(第三層目錄)";
            // 
            // labExportLayer2
            // 
            this.labExportLayer2.AutoSize = true;
            this.labExportLayer2.Location = new System.Drawing.Point(457, 94);
            this.labExportLayer2.Name = "labExportLayer2";
            this.labExportLayer2.Size = new System.Drawing.Size(94, 19);
            this.labExportLayer2.TabIndex = 8;
            this.labExportLayer2.Text = "(第二層目錄)";
            // 
            // labExportLayer1
            // 
            this.labExportLayer1.AutoSize = true;
            this.labExportLayer1.Location = new System.Drawing.Point(457, 61);
            this.labExportLayer1.Name = "labExportLayer1";
            this.labExportLayer1.Size = new System.Drawing.Size(94, 19);
            this.labExportLayer1.TabIndex = 7;
            this.labExportLayer1.Text = "(第一層目錄)";
            // 
            // cmbLayer3
            // 
            this.cmbLayer3.BackColor = System.Drawing.Color.White;
            this.cmbLayer3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbLayer3.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.cmbLayer3.FormattingEnabled = true;
            this.cmbLayer3.Location = new System.Drawing.Point(127, 124);
            this.cmbLayer3.Name = "cmbLayer3";
            this.cmbLayer3.Size = new System.Drawing.Size(324, 27);
            this.cmbLayer3.TabIndex = 6;
            // 
            // cmbLayer2
            // 
            this.cmbLayer2.BackColor = System.Drawing.Color.White;
            this.cmbLayer2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbLayer2.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.cmbLayer2.FormattingEnabled = true;
            this.cmbLayer2.Location = new System.Drawing.Point(127, 91);
            this.cmbLayer2.Name = "cmbLayer2";
            this.cmbLayer2.Size = new System.Drawing.Size(324, 27);
            this.cmbLayer2.TabIndex = 5;
            this.cmbLayer2.SelectedIndexChanged += new System.EventHandler(this.cmbLayer2_SelectedIndexChanged);
            // 
            // cmbLayer1
            // 
            this.cmbLayer1.BackColor = System.Drawing.Color.White;
            this.cmbLayer1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbLayer1.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.cmbLayer1.FormattingEnabled = true;
            this.cmbLayer1.Location = new System.Drawing.Point(127, 58);
            this.cmbLayer1.Name = "cmbLayer1";
            this.cmbLayer1.Size = new System.Drawing.Size(324, 27);
            this.cmbLayer1.TabIndex = 4;
            this.cmbLayer1.SelectionChangeCommitted += new System.EventHandler(this.cmbLayer1_SelectionChangeCommitted);
            // 
            // btnSelExportDir
            // 
            this.btnSelExportDir.Location = new System.Drawing.Point(659, 29);
            this.btnSelExportDir.Name = "btnSelExportDir";
            this.btnSelExportDir.Size = new System.Drawing.Size(31, 23);
            this.btnSelExportDir.TabIndex = 3;
            this.btnSelExportDir.Text = "...";
            this.btnSelExportDir.UseVisualStyleBackColor = true;
            this.btnSelExportDir.Click += new System.EventHandler(this.btnSelExportDir_Click);
            // 
            // txtExportDir
            // 
            this.txtExportDir.Location = new System.Drawing.Point(127, 26);
            this.txtExportDir.Name = "txtExportDir";
            this.txtExportDir.Size = new System.Drawing.Size(526, 27);
            this.txtExportDir.TabIndex = 2;
            // 
            // labExportDir2
            // 
            this.labExportDir2.AutoSize = true;
            this.labExportDir2.Location = new System.Drawing.Point(17, 58);
            this.labExportDir2.Name = "labExportDir2";
            this.labExportDir2.Size = new System.Drawing.Size(114, 19);
            this.labExportDir2.TabIndex = 1;
            this.labExportDir2.Text = "匯出目錄順序：";
            // 
            // labExportDir1
            // 
            this.labExportDir1.AutoSize = true;
            this.labExportDir1.Location = new System.Drawing.Point(17, 29);
            this.labExportDir1.Name = "labExportDir1";
            this.labExportDir1.Size = new System.Drawing.Size(114, 19);
            this.labExportDir1.TabIndex = 0;
            this.labExportDir1.Text = "檔案匯出路徑：";
            // 
            // gbExportFrom
            // 
            this.gbExportFrom.Controls.Add(this.lstSubject);
            this.gbExportFrom.Controls.Add(this.lstClassRoom);
            this.gbExportFrom.Controls.Add(this.btnCancel);
            this.gbExportFrom.Controls.Add(this.btnExportANS);
            this.gbExportFrom.Controls.Add(this.cmbItemNo);
            this.gbExportFrom.Controls.Add(this.label5);
            this.gbExportFrom.Controls.Add(this.cmbENDTIME);
            this.gbExportFrom.Controls.Add(this.cmbBGNTIME);
            this.gbExportFrom.Controls.Add(this.labSubject);
            this.gbExportFrom.Controls.Add(this.labItemNo);
            this.gbExportFrom.Controls.Add(this.labClassRoom);
            this.gbExportFrom.Controls.Add(this.labExamTime);
            this.gbExportFrom.Font = new System.Drawing.Font("微軟正黑體", 11.25F);
            this.gbExportFrom.Location = new System.Drawing.Point(12, 290);
            this.gbExportFrom.Name = "gbExportFrom";
            this.gbExportFrom.Size = new System.Drawing.Size(707, 367);
            this.gbExportFrom.TabIndex = 3;
            this.gbExportFrom.TabStop = false;
            this.gbExportFrom.Text = "測驗資訊";
            // 
            // lstSubject
            // 
            this.lstSubject.CheckOnClick = true;
            this.lstSubject.FormattingEnabled = true;
            this.lstSubject.Location = new System.Drawing.Point(127, 224);
            this.lstSubject.Name = "lstSubject";
            this.lstSubject.Size = new System.Drawing.Size(526, 92);
            this.lstSubject.TabIndex = 31;
            // 
            // lstClassRoom
            // 
            this.lstClassRoom.CheckOnClick = true;
            this.lstClassRoom.FormattingEnabled = true;
            this.lstClassRoom.Location = new System.Drawing.Point(127, 77);
            this.lstClassRoom.Name = "lstClassRoom";
            this.lstClassRoom.Size = new System.Drawing.Size(526, 92);
            this.lstClassRoom.TabIndex = 30;
            this.lstClassRoom.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.lstClassRoom_ItemCheck);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(578, 329);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 30);
            this.btnCancel.TabIndex = 29;
            this.btnCancel.Text = "離\u3000開";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnExportANS
            // 
            this.btnExportANS.BackColor = System.Drawing.Color.LightSteelBlue;
            this.btnExportANS.Location = new System.Drawing.Point(492, 329);
            this.btnExportANS.Name = "btnExportANS";
            this.btnExportANS.Size = new System.Drawing.Size(80, 30);
            this.btnExportANS.TabIndex = 11;
            this.btnExportANS.Text = "匯\u3000出";
            this.btnExportANS.UseVisualStyleBackColor = false;
            this.btnExportANS.Click += new System.EventHandler(this.btnExportANS_Click);
            // 
            // cmbItemNo
            // 
            this.cmbItemNo.BackColor = System.Drawing.Color.White;
            this.cmbItemNo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbItemNo.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.cmbItemNo.FormattingEnabled = true;
            this.cmbItemNo.Location = new System.Drawing.Point(127, 180);
            this.cmbItemNo.Name = "cmbItemNo";
            this.cmbItemNo.Size = new System.Drawing.Size(526, 27);
            this.cmbItemNo.TabIndex = 9;
            this.cmbItemNo.SelectionChangeCommitted += new System.EventHandler(this.cmbItemNo_SelectionChangeCommitted);
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(204, 35);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(24, 19);
            this.label5.TabIndex = 7;
            this.label5.Text = "～";
            // 
            // cmbENDTIME
            // 
            this.cmbENDTIME.BackColor = System.Drawing.Color.White;
            this.cmbENDTIME.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbENDTIME.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.cmbENDTIME.FormattingEnabled = true;
            this.cmbENDTIME.Location = new System.Drawing.Point(234, 32);
            this.cmbENDTIME.Name = "cmbENDTIME";
            this.cmbENDTIME.Size = new System.Drawing.Size(71, 27);
            this.cmbENDTIME.TabIndex = 6;
            this.cmbENDTIME.SelectionChangeCommitted += new System.EventHandler(this.cmbENDTIME_SelectionChangeCommitted);
            // 
            // cmbBGNTIME
            // 
            this.cmbBGNTIME.BackColor = System.Drawing.Color.White;
            this.cmbBGNTIME.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbBGNTIME.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.cmbBGNTIME.FormattingEnabled = true;
            this.cmbBGNTIME.Location = new System.Drawing.Point(127, 32);
            this.cmbBGNTIME.Name = "cmbBGNTIME";
            this.cmbBGNTIME.Size = new System.Drawing.Size(71, 27);
            this.cmbBGNTIME.TabIndex = 5;
            this.cmbBGNTIME.SelectionChangeCommitted += new System.EventHandler(this.cmbBGNTIME_SelectionChangeCommitted);
            // 
            // labSubject
            // 
            this.labSubject.AutoSize = true;
            this.labSubject.Location = new System.Drawing.Point(17, 224);
            this.labSubject.Name = "labSubject";
            this.labSubject.Size = new System.Drawing.Size(84, 19);
            this.labSubject.TabIndex = 4;
            this.labSubject.Text = "測驗科目：";
            // 
            // labItemNo
            // 
            this.labItemNo.AutoSize = true;
            this.labItemNo.Location = new System.Drawing.Point(17, 183);
            this.labItemNo.Name = "labItemNo";
            this.labItemNo.Size = new System.Drawing.Size(84, 19);
            this.labItemNo.TabIndex = 3;
            this.labItemNo.Text = "科目類別：";
            // 
            // labClassRoom
            // 
            this.labClassRoom.AutoSize = true;
            this.labClassRoom.Location = new System.Drawing.Point(17, 77);
            this.labClassRoom.Name = "labClassRoom";
            this.labClassRoom.Size = new System.Drawing.Size(84, 19);
            this.labClassRoom.TabIndex = 2;
            this.labClassRoom.Text = "電腦教室：";
            // 
            // labExamTime
            // 
            this.labExamTime.AutoSize = true;
            this.labExamTime.Location = new System.Drawing.Point(17, 35);
            this.labExamTime.Name = "labExamTime";
            this.labExamTime.Size = new System.Drawing.Size(84, 19);
            this.labExamTime.TabIndex = 1;
            this.labExamTime.Text = "測驗時段：";
            // 
            // statusStrip1
            // 
            this.statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.tsProgressBar});
            this.statusStrip1.Location = new System.Drawing.Point(0, 660);
            this.statusStrip1.Name = "statusStrip1";
            this.statusStrip1.Size = new System.Drawing.Size(727, 22);
            this.statusStrip1.TabIndex = 4;
            this.statusStrip1.Text = "statusStrip1";
            // 
            // tsProgressBar
            // 
            this.tsProgressBar.Name = "tsProgressBar";
            this.tsProgressBar.Size = new System.Drawing.Size(710, 16);
            // 
            // bkw
            // 
            this.bkw.WorkerReportsProgress = true;
            this.bkw.WorkerSupportsCancellation = true;
            this.bkw.DoWork += new System.ComponentModel.DoWorkEventHandler(this.bkw_DoWork);
            this.bkw.ProgressChanged += new System.ComponentModel.ProgressChangedEventHandler(this.bkw_ProgressChanged);
            this.bkw.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.bkw_RunWorkerCompleted);
            // 
            // frmExportANS
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(727, 682);
            this.Controls.Add(this.statusStrip1);
            this.Controls.Add(this.gbExportFrom);
            this.Controls.Add(this.gbExportTo);
            this.Controls.Add(this.panel1);
            this.Name = "frmExportANS";
            this.Text = "frmExportANS";
            this.Load += new System.EventHandler(this.frmExportANS_Load);
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.gbExportTo.ResumeLayout(false);
            this.gbExportTo.PerformLayout();
            this.gbExportFrom.ResumeLayout(false);
            this.gbExportFrom.PerformLayout();
            this.statusStrip1.ResumeLayout(false);
            this.statusStrip1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Label labExprotANSDesc1;
        private System.Windows.Forms.Label labExprotANSTitle1;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.GroupBox gbExportTo;
        private System.Windows.Forms.GroupBox gbExportFrom;
        private System.Windows.Forms.Label labExportDir2;
        private System.Windows.Forms.Label labExportDir1;
        private System.Windows.Forms.Button btnSelExportDir;
        private System.Windows.Forms.TextBox txtExportDir;
        private System.Windows.Forms.ComboBox cmbLayer3;
        private System.Windows.Forms.ComboBox cmbLayer2;
        private System.Windows.Forms.ComboBox cmbLayer1;
        private System.Windows.Forms.Label labExportLayer3;
        private System.Windows.Forms.Label labExportLayer2;
        private System.Windows.Forms.Label labExportLayer1;
        private System.Windows.Forms.Label labSubject;
        private System.Windows.Forms.Label labItemNo;
        private System.Windows.Forms.Label labClassRoom;
        private System.Windows.Forms.Label labExamTime;
        private System.Windows.Forms.StatusStrip statusStrip1;
        private System.Windows.Forms.ToolStripProgressBar tsProgressBar;
        private System.Windows.Forms.Button btnExportANS;
        private System.Windows.Forms.ComboBox cmbItemNo;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.ComboBox cmbENDTIME;
        private System.Windows.Forms.ComboBox cmbBGNTIME;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.CheckedListBox lstSubject;
        private System.Windows.Forms.CheckedListBox lstClassRoom;
        private System.Windows.Forms.Label labTips;
        private System.Windows.Forms.FolderBrowserDialog folderBrowserDialog1;
        private System.ComponentModel.BackgroundWorker bkw;
    }
}
