namespace ValdaLor
{
    partial class frmExaminee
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmExaminee));
            this.panel1 = new System.Windows.Forms.Panel();
            this.labExamineeDesc1 = new System.Windows.Forms.Label();
            this.labExamineeTitle1 = new System.Windows.Forms.Label();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.labExamineeTitle2 = new System.Windows.Forms.Label();
            this.labExamineeDesc2 = new System.Windows.Forms.Label();
            this.labExamineeDesc3 = new System.Windows.Forms.Label();
            this.labExamineeDesc4 = new System.Windows.Forms.Label();
            this.labExamineeDesc7 = new System.Windows.Forms.Label();
            this.labExamineeDesc6 = new System.Windows.Forms.Label();
            this.labExamineeDesc5 = new System.Windows.Forms.Label();
            this.labExamineeTitle3 = new System.Windows.Forms.Label();
            this.labExamineeDesc10 = new System.Windows.Forms.Label();
            this.labExamineeDesc9 = new System.Windows.Forms.Label();
            this.labExamineeDesc8 = new System.Windows.Forms.Label();
            this.labExamineeTitle4 = new System.Windows.Forms.Label();
            this.txtLoginID = new System.Windows.Forms.TextBox();
            this.txtName = new System.Windows.Forms.TextBox();
            this.cmbIsAbsent = new System.Windows.Forms.ComboBox();
            this.cmbSubject = new System.Windows.Forms.ComboBox();
            this.cmbExamPaperNo = new System.Windows.Forms.ComboBox();
            this.cmbExamNo = new System.Windows.Forms.ComboBox();
            this.txtBGNTime = new System.Windows.Forms.TextBox();
            this.txtENDTime = new System.Windows.Forms.TextBox();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.txtSkillTime = new System.Windows.Forms.TextBox();
            this.txtCourseTime = new System.Windows.Forms.TextBox();
            this.cmbClassroom = new System.Windows.Forms.ComboBox();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.chkSkillAutoScore = new System.Windows.Forms.CheckBox();
            this.labExamineeTooltip1 = new System.Windows.Forms.Label();
            this.labExamineeTooltip2 = new System.Windows.Forms.Label();
            this.panel2 = new System.Windows.Forms.Panel();
            this.panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.panel2.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel1
            // 
            this.panel1.BackColor = System.Drawing.Color.White;
            this.panel1.Controls.Add(this.labExamineeDesc1);
            this.panel1.Controls.Add(this.labExamineeTitle1);
            this.panel1.Controls.Add(this.pictureBox1);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Top;
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(642, 87);
            this.panel1.TabIndex = 0;
            // 
            // labExamineeDesc1
            // 
            this.labExamineeDesc1.AutoSize = true;
            this.labExamineeDesc1.Font = new System.Drawing.Font("微軟正黑體", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.labExamineeDesc1.Location = new System.Drawing.Point(154, 46);
            this.labExamineeDesc1.Name = "labExamineeDesc1";
            this.labExamineeDesc1.Size = new System.Drawing.Size(384, 19);
            this.labExamineeDesc1.TabIndex = 2;
            this.labExamineeDesc1.Text = "考生報名資料調整及設定，修正後須重新登入才能生效。";
            // 
            // labExamineeTitle1
            // 
            this.labExamineeTitle1.AutoSize = true;
            this.labExamineeTitle1.Font = new System.Drawing.Font("微軟正黑體", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.labExamineeTitle1.Location = new System.Drawing.Point(121, 15);
            this.labExamineeTitle1.Name = "labExamineeTitle1";
            this.labExamineeTitle1.Size = new System.Drawing.Size(138, 21);
            this.labExamineeTitle1.TabIndex = 1;
            this.labExamineeTitle1.Text = "考生報名資料設定";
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
            // labExamineeTitle2
            // 
            this.labExamineeTitle2.AutoSize = true;
            this.labExamineeTitle2.Font = new System.Drawing.Font("微軟正黑體", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.labExamineeTitle2.Location = new System.Drawing.Point(2, 17);
            this.labExamineeTitle2.Name = "labExamineeTitle2";
            this.labExamineeTitle2.Size = new System.Drawing.Size(74, 21);
            this.labExamineeTitle2.TabIndex = 2;
            this.labExamineeTitle2.Text = "考生資料";
            // 
            // labExamineeDesc2
            // 
            this.labExamineeDesc2.AutoSize = true;
            this.labExamineeDesc2.Font = new System.Drawing.Font("微軟正黑體", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.labExamineeDesc2.Location = new System.Drawing.Point(2, 48);
            this.labExamineeDesc2.Name = "labExamineeDesc2";
            this.labExamineeDesc2.Size = new System.Drawing.Size(129, 19);
            this.labExamineeDesc2.TabIndex = 3;
            this.labExamineeDesc2.Text = "身分證統一編號：";
            // 
            // labExamineeDesc3
            // 
            this.labExamineeDesc3.AutoSize = true;
            this.labExamineeDesc3.Font = new System.Drawing.Font("微軟正黑體", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.labExamineeDesc3.Location = new System.Drawing.Point(47, 84);
            this.labExamineeDesc3.Name = "labExamineeDesc3";
            this.labExamineeDesc3.Size = new System.Drawing.Size(84, 19);
            this.labExamineeDesc3.TabIndex = 4;
            this.labExamineeDesc3.Text = "考生姓名：";
            // 
            // labExamineeDesc4
            // 
            this.labExamineeDesc4.AutoSize = true;
            this.labExamineeDesc4.Font = new System.Drawing.Font("微軟正黑體", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.labExamineeDesc4.Location = new System.Drawing.Point(47, 118);
            this.labExamineeDesc4.Name = "labExamineeDesc4";
            this.labExamineeDesc4.Size = new System.Drawing.Size(84, 19);
            this.labExamineeDesc4.TabIndex = 5;
            this.labExamineeDesc4.Text = "出席狀況：";
            // 
            // labExamineeDesc7
            // 
            this.labExamineeDesc7.AutoSize = true;
            this.labExamineeDesc7.Font = new System.Drawing.Font("微軟正黑體", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.labExamineeDesc7.Location = new System.Drawing.Point(47, 241);
            this.labExamineeDesc7.Name = "labExamineeDesc7";
            this.labExamineeDesc7.Size = new System.Drawing.Size(84, 19);
            this.labExamineeDesc7.TabIndex = 9;
            this.labExamineeDesc7.Text = "測驗梯次：";
            // 
            // labExamineeDesc6
            // 
            this.labExamineeDesc6.AutoSize = true;
            this.labExamineeDesc6.Font = new System.Drawing.Font("微軟正黑體", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.labExamineeDesc6.Location = new System.Drawing.Point(47, 208);
            this.labExamineeDesc6.Name = "labExamineeDesc6";
            this.labExamineeDesc6.Size = new System.Drawing.Size(84, 19);
            this.labExamineeDesc6.TabIndex = 8;
            this.labExamineeDesc6.Text = "試卷編號：";
            // 
            // labExamineeDesc5
            // 
            this.labExamineeDesc5.AutoSize = true;
            this.labExamineeDesc5.Font = new System.Drawing.Font("微軟正黑體", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.labExamineeDesc5.Location = new System.Drawing.Point(47, 177);
            this.labExamineeDesc5.Name = "labExamineeDesc5";
            this.labExamineeDesc5.Size = new System.Drawing.Size(84, 19);
            this.labExamineeDesc5.TabIndex = 7;
            this.labExamineeDesc5.Text = "測驗科目：";
            // 
            // labExamineeTitle3
            // 
            this.labExamineeTitle3.AutoSize = true;
            this.labExamineeTitle3.Font = new System.Drawing.Font("微軟正黑體", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.labExamineeTitle3.Location = new System.Drawing.Point(2, 147);
            this.labExamineeTitle3.Name = "labExamineeTitle3";
            this.labExamineeTitle3.Size = new System.Drawing.Size(74, 21);
            this.labExamineeTitle3.TabIndex = 6;
            this.labExamineeTitle3.Text = "測驗科目";
            // 
            // labExamineeDesc10
            // 
            this.labExamineeDesc10.AutoSize = true;
            this.labExamineeDesc10.Font = new System.Drawing.Font("微軟正黑體", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.labExamineeDesc10.Location = new System.Drawing.Point(47, 391);
            this.labExamineeDesc10.Name = "labExamineeDesc10";
            this.labExamineeDesc10.Size = new System.Drawing.Size(84, 19);
            this.labExamineeDesc10.TabIndex = 13;
            this.labExamineeDesc10.Text = "電腦教室：";
            // 
            // labExamineeDesc9
            // 
            this.labExamineeDesc9.AutoSize = true;
            this.labExamineeDesc9.Font = new System.Drawing.Font("微軟正黑體", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.labExamineeDesc9.Location = new System.Drawing.Point(32, 360);
            this.labExamineeDesc9.Name = "labExamineeDesc9";
            this.labExamineeDesc9.Size = new System.Drawing.Size(99, 19);
            this.labExamineeDesc9.TabIndex = 12;
            this.labExamineeDesc9.Text = "總測驗時間：";
            // 
            // labExamineeDesc8
            // 
            this.labExamineeDesc8.AutoSize = true;
            this.labExamineeDesc8.Font = new System.Drawing.Font("微軟正黑體", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.labExamineeDesc8.Location = new System.Drawing.Point(32, 329);
            this.labExamineeDesc8.Name = "labExamineeDesc8";
            this.labExamineeDesc8.Size = new System.Drawing.Size(99, 19);
            this.labExamineeDesc8.TabIndex = 11;
            this.labExamineeDesc8.Text = "可登入時段：";
            // 
            // labExamineeTitle4
            // 
            this.labExamineeTitle4.AutoSize = true;
            this.labExamineeTitle4.Font = new System.Drawing.Font("微軟正黑體", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.labExamineeTitle4.Location = new System.Drawing.Point(2, 295);
            this.labExamineeTitle4.Name = "labExamineeTitle4";
            this.labExamineeTitle4.Size = new System.Drawing.Size(74, 21);
            this.labExamineeTitle4.TabIndex = 10;
            this.labExamineeTitle4.Text = "測驗時段";
            // 
            // txtLoginID
            // 
            this.txtLoginID.Location = new System.Drawing.Point(176, 45);
            this.txtLoginID.Name = "txtLoginID";
            this.txtLoginID.Size = new System.Drawing.Size(206, 27);
            this.txtLoginID.TabIndex = 14;
            // 
            // txtName
            // 
            this.txtName.Location = new System.Drawing.Point(176, 81);
            this.txtName.Name = "txtName";
            this.txtName.Size = new System.Drawing.Size(206, 27);
            this.txtName.TabIndex = 15;
            // 
            // cmbIsAbsent
            // 
            this.cmbIsAbsent.BackColor = System.Drawing.Color.White;
            this.cmbIsAbsent.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbIsAbsent.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.cmbIsAbsent.FormattingEnabled = true;
            this.cmbIsAbsent.Location = new System.Drawing.Point(176, 115);
            this.cmbIsAbsent.Name = "cmbIsAbsent";
            this.cmbIsAbsent.Size = new System.Drawing.Size(206, 27);
            this.cmbIsAbsent.TabIndex = 16;
            // 
            // cmbSubject
            // 
            this.cmbSubject.BackColor = System.Drawing.Color.White;
            this.cmbSubject.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbSubject.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.cmbSubject.FormattingEnabled = true;
            this.cmbSubject.Location = new System.Drawing.Point(176, 174);
            this.cmbSubject.Name = "cmbSubject";
            this.cmbSubject.Size = new System.Drawing.Size(434, 27);
            this.cmbSubject.TabIndex = 17;
            this.cmbSubject.SelectionChangeCommitted += new System.EventHandler(this.cmbSubject_SelectionChangeCommitted);
            // 
            // cmbExamPaperNo
            // 
            this.cmbExamPaperNo.BackColor = System.Drawing.Color.White;
            this.cmbExamPaperNo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbExamPaperNo.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.cmbExamPaperNo.FormattingEnabled = true;
            this.cmbExamPaperNo.Location = new System.Drawing.Point(176, 205);
            this.cmbExamPaperNo.Name = "cmbExamPaperNo";
            this.cmbExamPaperNo.Size = new System.Drawing.Size(206, 27);
            this.cmbExamPaperNo.TabIndex = 18;
            // 
            // cmbExamNo
            // 
            this.cmbExamNo.BackColor = System.Drawing.Color.White;
            this.cmbExamNo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbExamNo.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.cmbExamNo.FormattingEnabled = true;
            this.cmbExamNo.Location = new System.Drawing.Point(176, 238);
            this.cmbExamNo.Name = "cmbExamNo";
            this.cmbExamNo.Size = new System.Drawing.Size(206, 27);
            this.cmbExamNo.TabIndex = 19;
            this.cmbExamNo.SelectionChangeCommitted += new System.EventHandler(this.cmbExamNo_SelectionChangeCommitted);
            // 
            // txtBGNTime
            // 
            this.txtBGNTime.Location = new System.Drawing.Point(176, 326);
            this.txtBGNTime.MaxLength = 4;
            this.txtBGNTime.Name = "txtBGNTime";
            this.txtBGNTime.Size = new System.Drawing.Size(65, 27);
            this.txtBGNTime.TabIndex = 21;
            this.txtBGNTime.Leave += new System.EventHandler(this.txtExamTime_Leave);
            // 
            // txtENDTime
            // 
            this.txtENDTime.Location = new System.Drawing.Point(273, 326);
            this.txtENDTime.MaxLength = 4;
            this.txtENDTime.Name = "txtENDTime";
            this.txtENDTime.Size = new System.Drawing.Size(65, 27);
            this.txtENDTime.TabIndex = 22;
            this.txtENDTime.Leave += new System.EventHandler(this.txtExamTime_Leave);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("微軟正黑體", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.label1.Location = new System.Drawing.Point(247, 329);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(20, 19);
            this.label1.TabIndex = 22;
            this.label1.Text = "~";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("微軟正黑體", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.label2.Location = new System.Drawing.Point(247, 360);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(15, 19);
            this.label2.TabIndex = 25;
            this.label2.Text = "/";
            // 
            // txtSkillTime
            // 
            this.txtSkillTime.BackColor = System.Drawing.Color.White;
            this.txtSkillTime.Location = new System.Drawing.Point(273, 357);
            this.txtSkillTime.MaxLength = 4;
            this.txtSkillTime.Name = "txtSkillTime";
            this.txtSkillTime.Size = new System.Drawing.Size(65, 27);
            this.txtSkillTime.TabIndex = 24;
            this.txtSkillTime.Leave += new System.EventHandler(this.txtSubjectExamTime_Leave);
            // 
            // txtCourseTime
            // 
            this.txtCourseTime.BackColor = System.Drawing.Color.White;
            this.txtCourseTime.Location = new System.Drawing.Point(176, 357);
            this.txtCourseTime.MaxLength = 4;
            this.txtCourseTime.Name = "txtCourseTime";
            this.txtCourseTime.Size = new System.Drawing.Size(65, 27);
            this.txtCourseTime.TabIndex = 23;
            this.txtCourseTime.Leave += new System.EventHandler(this.txtSubjectExamTime_Leave);
            // 
            // cmbClassroom
            // 
            this.cmbClassroom.BackColor = System.Drawing.Color.White;
            this.cmbClassroom.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbClassroom.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.cmbClassroom.FormattingEnabled = true;
            this.cmbClassroom.Location = new System.Drawing.Point(176, 388);
            this.cmbClassroom.Name = "cmbClassroom";
            this.cmbClassroom.Size = new System.Drawing.Size(426, 27);
            this.cmbClassroom.TabIndex = 26;
            // 
            // btnOK
            // 
            this.btnOK.BackColor = System.Drawing.Color.LightSteelBlue;
            this.btnOK.Location = new System.Drawing.Point(452, 530);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 38);
            this.btnOK.TabIndex = 27;
            this.btnOK.Text = "button1";
            this.btnOK.UseVisualStyleBackColor = false;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(533, 530);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 38);
            this.btnCancel.TabIndex = 28;
            this.btnCancel.Text = "button2";
            this.btnCancel.UseVisualStyleBackColor = true;
            // 
            // chkSkillAutoScore
            // 
            this.chkSkillAutoScore.AutoSize = true;
            this.chkSkillAutoScore.Location = new System.Drawing.Point(176, 271);
            this.chkSkillAutoScore.Name = "chkSkillAutoScore";
            this.chkSkillAutoScore.Size = new System.Drawing.Size(118, 23);
            this.chkSkillAutoScore.TabIndex = 20;
            this.chkSkillAutoScore.Text = "術科自動評分";
            this.chkSkillAutoScore.UseVisualStyleBackColor = true;
            // 
            // labExamineeTooltip1
            // 
            this.labExamineeTooltip1.AutoSize = true;
            this.labExamineeTooltip1.ForeColor = System.Drawing.Color.Blue;
            this.labExamineeTooltip1.Location = new System.Drawing.Point(344, 329);
            this.labExamineeTooltip1.Name = "labExamineeTooltip1";
            this.labExamineeTooltip1.Size = new System.Drawing.Size(237, 19);
            this.labExamineeTooltip1.TabIndex = 30;
            this.labExamineeTooltip1.Text = "(可設定之登入時段為0100~2359)";
            // 
            // labExamineeTooltip2
            // 
            this.labExamineeTooltip2.AutoSize = true;
            this.labExamineeTooltip2.ForeColor = System.Drawing.Color.Blue;
            this.labExamineeTooltip2.Location = new System.Drawing.Point(344, 360);
            this.labExamineeTooltip2.Name = "labExamineeTooltip2";
            this.labExamineeTooltip2.Size = new System.Drawing.Size(145, 19);
            this.labExamineeTooltip2.TabIndex = 31;
            this.labExamineeTooltip2.Text = "(學科時間/術科時間)";
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.labExamineeTooltip2);
            this.panel2.Controls.Add(this.labExamineeTooltip1);
            this.panel2.Controls.Add(this.chkSkillAutoScore);
            this.panel2.Controls.Add(this.cmbClassroom);
            this.panel2.Controls.Add(this.label2);
            this.panel2.Controls.Add(this.txtSkillTime);
            this.panel2.Controls.Add(this.txtCourseTime);
            this.panel2.Controls.Add(this.label1);
            this.panel2.Controls.Add(this.txtENDTime);
            this.panel2.Controls.Add(this.txtBGNTime);
            this.panel2.Controls.Add(this.cmbExamNo);
            this.panel2.Controls.Add(this.cmbExamPaperNo);
            this.panel2.Controls.Add(this.cmbSubject);
            this.panel2.Controls.Add(this.cmbIsAbsent);
            this.panel2.Controls.Add(this.txtName);
            this.panel2.Controls.Add(this.txtLoginID);
            this.panel2.Controls.Add(this.labExamineeDesc10);
            this.panel2.Controls.Add(this.labExamineeDesc9);
            this.panel2.Controls.Add(this.labExamineeDesc8);
            this.panel2.Controls.Add(this.labExamineeTitle4);
            this.panel2.Controls.Add(this.labExamineeDesc7);
            this.panel2.Controls.Add(this.labExamineeDesc6);
            this.panel2.Controls.Add(this.labExamineeDesc5);
            this.panel2.Controls.Add(this.labExamineeTitle3);
            this.panel2.Controls.Add(this.labExamineeDesc4);
            this.panel2.Controls.Add(this.labExamineeDesc3);
            this.panel2.Controls.Add(this.labExamineeDesc2);
            this.panel2.Controls.Add(this.labExamineeTitle2);
            this.panel2.Location = new System.Drawing.Point(6, 95);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(624, 429);
            this.panel2.TabIndex = 32;
            // 
            // frmExaminee
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(9F, 19F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(642, 577);
            this.Controls.Add(this.panel2);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.panel1);
            this.Font = new System.Drawing.Font("微軟正黑體", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Name = "frmExaminee";
            this.Text = "";
            this.Load += new System.EventHandler(this.frmExaminee_Load);
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.panel2.ResumeLayout(false);
            this.panel2.PerformLayout();
            this.ResumeLayout(false);
        }

        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.Label labExamineeDesc1;
        private System.Windows.Forms.Label labExamineeTitle1;
        private System.Windows.Forms.Label labExamineeTitle2;
        private System.Windows.Forms.Label labExamineeDesc2;
        private System.Windows.Forms.Label labExamineeDesc3;
        private System.Windows.Forms.Label labExamineeDesc4;
        private System.Windows.Forms.Label labExamineeDesc7;
        private System.Windows.Forms.Label labExamineeDesc6;
        private System.Windows.Forms.Label labExamineeDesc5;
        private System.Windows.Forms.Label labExamineeTitle3;
        private System.Windows.Forms.Label labExamineeDesc10;
        private System.Windows.Forms.Label labExamineeDesc9;
        private System.Windows.Forms.Label labExamineeDesc8;
        private System.Windows.Forms.Label labExamineeTitle4;
        private System.Windows.Forms.TextBox txtLoginID;
        private System.Windows.Forms.TextBox txtName;
        private System.Windows.Forms.ComboBox cmbIsAbsent;
        private System.Windows.Forms.ComboBox cmbSubject;
        private System.Windows.Forms.ComboBox cmbExamPaperNo;
        private System.Windows.Forms.ComboBox cmbExamNo;
        private System.Windows.Forms.TextBox txtBGNTime;
        private System.Windows.Forms.TextBox txtENDTime;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.TextBox txtSkillTime;
        private System.Windows.Forms.TextBox txtCourseTime;
        private System.Windows.Forms.ComboBox cmbClassroom;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.CheckBox chkSkillAutoScore;
        private System.Windows.Forms.Label labExamineeTooltip1;
        private System.Windows.Forms.Label labExamineeTooltip2;
        private System.Windows.Forms.Panel panel2;
    }
}
