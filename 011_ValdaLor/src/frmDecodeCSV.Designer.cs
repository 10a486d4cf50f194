namespace ValdaLor
{
    partial class frmDecodeCSV
    {
        /// <summary>
        /// 設計工具所需的變數。
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Label labExprotANSDesc1;
        private System.Windows.Forms.Label labExprotANSTitle1;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Button btnSelDir;
        private System.Windows.Forms.TextBox txtSCRCenter;
        private System.Windows.Forms.Label labExamNoDir;
        private System.Windows.Forms.Button btnEncode;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Button btnDecode;
        private System.Windows.Forms.FolderBrowserDialog folderBrowserDialog1;

        #region Windows Form 設計工具產生的程式碼

        /// <summary>
        /// 執行解構函式以清除任何使用中的資源。
        /// </summary>
        /// <param name="disposing">如果應該處置 Managed 資源則為 true，否則為 false。</param>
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmDecodeCSV));
            this.panel1 = new System.Windows.Forms.Panel();
            this.labExprotANSDesc1 = new System.Windows.Forms.Label();
            this.labExprotANSTitle1 = new System.Windows.Forms.Label();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.btnEncode = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnDecode = new System.Windows.Forms.Button();
            this.btnSelDir = new System.Windows.Forms.Button();
            this.txtSCRCenter = new System.Windows.Forms.TextBox();
            this.labExamNoDir = new System.Windows.Forms.Label();
            this.folderBrowserDialog1 = new System.Windows.Forms.FolderBrowserDialog();
            this.panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.groupBox1.SuspendLayout();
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
            this.panel1.TabIndex = 2;
            // 
            // labExprotANSDesc1
            // 
            this.labExprotANSDesc1.AutoSize = true;
            this.labExprotANSDesc1.Font = new System.Drawing.Font("微軟正黑體", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.labExprotANSDesc1.Location = new System.Drawing.Point(135, 36);
            this.labExprotANSDesc1.Name = "labExprotANSDesc1";
            this.labExprotANSDesc1.Size = new System.Drawing.Size(271, 19);
            this.labExprotANSDesc1.TabIndex = 2;
            this.labExprotANSDesc1.Text = "請指定到<測驗梯次編號>的資料夾位置";
            // 
            // labExprotANSTitle1
            // 
            this.labExprotANSTitle1.AutoSize = true;
            this.labExprotANSTitle1.Font = new System.Drawing.Font("微軟正黑體", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.labExprotANSTitle1.Location = new System.Drawing.Point(121, 15);
            this.labExprotANSTitle1.Name = "labExprotANSTitle1";
            this.labExprotANSTitle1.Size = new System.Drawing.Size(177, 21);
            this.labExprotANSTitle1.TabIndex = 1;
            this.labExprotANSTitle1.Text = "加/解編碼試卷的配分檔";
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
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.btnEncode);
            this.groupBox1.Controls.Add(this.btnCancel);
            this.groupBox1.Controls.Add(this.btnDecode);
            this.groupBox1.Controls.Add(this.btnSelDir);
            this.groupBox1.Controls.Add(this.txtSCRCenter);
            this.groupBox1.Controls.Add(this.labExamNoDir);
            this.groupBox1.Font = new System.Drawing.Font("微軟正黑體", 11.25F);
            this.groupBox1.Location = new System.Drawing.Point(12, 90);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(700, 124);
            this.groupBox1.TabIndex = 3;
            this.groupBox1.TabStop = false;
            // 
            // btnEncode
            //
            this.btnEncode.BackColor = System.Drawing.Color.LightSteelBlue;
            this.btnEncode.Location = new System.Drawing.Point(442, 75);
            this.btnEncode.Name = "btnEncode";
            this.btnEncode.Size = new System.Drawing.Size(80, 30);
            this.btnEncode.TabIndex = 32;
            this.btnEncode.Text = "編　碼";
            this.btnEncode.UseVisualStyleBackColor = false;
            this.btnEncode.Click += new System.EventHandler(this.btnProcessCSV_Click);
            //
            // btnCancel
            //
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(614, 75);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 30);
            this.btnCancel.TabIndex = 31;
            this.btnCancel.Text = "離　開";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnDecode
            //
            this.btnDecode.BackColor = System.Drawing.Color.LightSteelBlue;
            this.btnDecode.Location = new System.Drawing.Point(528, 75);
            this.btnDecode.Name = "btnDecode";
            this.btnDecode.Size = new System.Drawing.Size(80, 30);
            this.btnDecode.TabIndex = 30;
            this.btnDecode.Text = "解　碼";
            this.btnDecode.UseVisualStyleBackColor = false;
            this.btnDecode.Click += new System.EventHandler(this.btnProcessCSV_Click);
            // 
            // btnSelDir
            // 
            this.btnSelDir.Location = new System.Drawing.Point(660, 27);
            this.btnSelDir.Name = "btnSelDir";
            this.btnSelDir.Size = new System.Drawing.Size(31, 23);
            this.btnSelDir.TabIndex = 6;
            this.btnSelDir.Text = "...";
            this.btnSelDir.UseVisualStyleBackColor = true;
            this.btnSelDir.Click += new System.EventHandler(this.btnSelDir_Click);
            // 
            // txtSCRCenter
            // 
            this.txtSCRCenter.Location = new System.Drawing.Point(162, 26);
            this.txtSCRCenter.Name = "txtSCRCenter";
            this.txtSCRCenter.Size = new System.Drawing.Size(492, 27);
            this.txtSCRCenter.TabIndex = 5;
            // 
            // labExamNoDir
            // 
            this.labExamNoDir.AutoSize = true;
            this.labExamNoDir.Location = new System.Drawing.Point(6, 29);
            this.labExamNoDir.Name = "labExamNoDir";
            this.labExamNoDir.Size = new System.Drawing.Size(114, 19);
            this.labExamNoDir.TabIndex = 4;
            this.labExamNoDir.Text = "考生作答路徑：";
            // 
            // frmDecodeCSV
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(727, 226);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.panel1);
            this.Name = "frmDecodeCSV";
            this.Text = "frmDecodeCSV";
            this.Load += new System.EventHandler(this.frmDecodeCSV_Load);
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion
    }
}
