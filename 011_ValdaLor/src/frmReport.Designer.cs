namespace ValdaLor {
    partial class frmReport {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.btnMark = new System.Windows.Forms.Button();
            this.btnCross = new System.Windows.Forms.Button();
            this.btnGeneral = new System.Windows.Forms.Button();
            this.lstReport = new System.Windows.Forms.ListBox();
            this.label1 = new System.Windows.Forms.Label();
            this.cmbENDTIME = new System.Windows.Forms.ComboBox();
            this.cmbBGNTIME = new System.Windows.Forms.ComboBox();
            this.labExportType = new System.Windows.Forms.Label();
            this.labClassroom = new System.Windows.Forms.Label();
            this.labExamTime = new System.Windows.Forms.Label();
            this.labReport = new System.Windows.Forms.Label();
            this.lstClassRoom = new System.Windows.Forms.CheckedListBox();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnExportExcel = new System.Windows.Forms.Button();
            this.statusStrip1 = new System.Windows.Forms.StatusStrip();
            this.toolStripProgressBar1 = new System.Windows.Forms.ToolStripProgressBar();
            this.toolStripStatusLabel1 = new System.Windows.Forms.ToolStripStatusLabel();
            this.groupBox1.SuspendLayout();
            this.statusStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.btnMark);
            this.groupBox1.Controls.Add(this.btnCross);
            this.groupBox1.Controls.Add(this.btnGeneral);
            this.groupBox1.Controls.Add(this.lstReport);
            this.groupBox1.Controls.Add(this.label1);
            this.groupBox1.Controls.Add(this.cmbENDTIME);
            this.groupBox1.Controls.Add(this.cmbBGNTIME);
            this.groupBox1.Controls.Add(this.labExportType);
            this.groupBox1.Controls.Add(this.labClassroom);
            this.groupBox1.Controls.Add(this.labExamTime);
            this.groupBox1.Controls.Add(this.labReport);
            this.groupBox1.Controls.Add(this.lstClassRoom);
            this.groupBox1.Location = new System.Drawing.Point(12, 7);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(488, 428);
            this.groupBox1.TabIndex = 0;
            this.groupBox1.TabStop = false;
            // 
            // btnMark
            // 
            this.btnMark.Image = global::ValdaLor.Properties.Resources.ExcelFormat3;
            this.btnMark.Location = new System.Drawing.Point(303, 344);
            this.btnMark.Name = "btnMark";
            this.btnMark.Size = new System.Drawing.Size(84, 71);
            this.btnMark.TabIndex = 7;
            this.btnMark.UseVisualStyleBackColor = true;
            this.btnMark.Click += new System.EventHandler(this.Button_Click);
            this.btnMark.Paint += new System.Windows.Forms.PaintEventHandler(this.Button_Paint);
            // 
            // btnCross
            // 
            this.btnCross.Image = global::ValdaLor.Properties.Resources.ExcelFormat2;
            this.btnCross.Location = new System.Drawing.Point(209, 344);
            this.btnCross.Name = "btnCross";
            this.btnCross.Size = new System.Drawing.Size(84, 71);
            this.btnCross.TabIndex = 6;
            this.btnCross.UseVisualStyleBackColor = true;
            this.btnCross.Click += new System.EventHandler(this.Button_Click);
            this.btnCross.Paint += new System.Windows.Forms.PaintEventHandler(this.Button_Paint);
            // 
            // btnGeneral
            // 
            this.btnGeneral.Image = global::ValdaLor.Properties.Resources.ExcelFormat1;
            this.btnGeneral.Location = new System.Drawing.Point(113, 344);
            this.btnGeneral.Name = "btnGeneral";
            this.btnGeneral.Size = new System.Drawing.Size(84, 71);
            this.btnGeneral.TabIndex = 5;
            this.btnGeneral.UseVisualStyleBackColor = true;
            this.btnGeneral.Click += new System.EventHandler(this.Button_Click);
            this.btnGeneral.Paint += new System.Windows.Forms.PaintEventHandler(this.Button_Paint);
            // 
            // lstReport
            // 
            this.lstReport.FormattingEnabled = true;
            this.lstReport.ItemHeight = 20;
            this.lstReport.Items.AddRange(new object[] {
            "場次成績彙整表",
            "競賽成績表(學科)",
            "競賽成績表(術科)"});
            this.lstReport.Location = new System.Drawing.Point(112, 25);
            this.lstReport.Name = "lstReport";
            this.lstReport.Size = new System.Drawing.Size(369, 84);
            this.lstReport.TabIndex = 1;
            this.lstReport.SelectedIndexChanged += new System.EventHandler(this.lstReport_SelectedIndexChanged);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(189, 133);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(25, 20);
            this.label1.TabIndex = 7;
            this.label1.Text = "～";
            // 
            // cmbENDTIME
            // 
            this.cmbENDTIME.BackColor = System.Drawing.Color.White;
            this.cmbENDTIME.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbENDTIME.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.cmbENDTIME.FormattingEnabled = true;
            this.cmbENDTIME.Location = new System.Drawing.Point(219, 130);
            this.cmbENDTIME.Name = "cmbENDTIME";
            this.cmbENDTIME.Size = new System.Drawing.Size(71, 28);
            this.cmbENDTIME.TabIndex = 3;
            this.cmbENDTIME.SelectionChangeCommitted += new System.EventHandler(this.cmbENDTIME_SelectionChangeCommitted);
            // 
            // cmbBGNTIME
            // 
            this.cmbBGNTIME.BackColor = System.Drawing.Color.White;
            this.cmbBGNTIME.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbBGNTIME.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.cmbBGNTIME.FormattingEnabled = true;
            this.cmbBGNTIME.Location = new System.Drawing.Point(112, 130);
            this.cmbBGNTIME.Name = "cmbBGNTIME";
            this.cmbBGNTIME.Size = new System.Drawing.Size(71, 28);
            this.cmbBGNTIME.TabIndex = 2;
            this.cmbBGNTIME.SelectionChangeCommitted += new System.EventHandler(this.cmbBGNTIME_SelectionChangeCommitted);
            // 
            // labExportType
            // 
            this.labExportType.AutoSize = true;
            this.labExportType.Location = new System.Drawing.Point(17, 344);
            this.labExportType.Name = "labExportType";
            this.labExportType.Size = new System.Drawing.Size(89, 20);
            this.labExportType.TabIndex = 3;
            this.labExportType.Text = "報表樣式：";
            // 
            // labClassroom
            // 
            this.labClassroom.AutoSize = true;
            this.labClassroom.Location = new System.Drawing.Point(17, 178);
            this.labClassroom.Name = "labClassroom";
            this.labClassroom.Size = new System.Drawing.Size(89, 20);
            this.labClassroom.TabIndex = 2;
            this.labClassroom.Text = "電腦教室：";
            // 
            // labExamTime
            // 
            this.labExamTime.AutoSize = true;
            this.labExamTime.Location = new System.Drawing.Point(17, 133);
            this.labExamTime.Name = "labExamTime";
            this.labExamTime.Size = new System.Drawing.Size(89, 20);
            this.labExamTime.TabIndex = 1;
            this.labExamTime.Text = "測驗時段：";
            // 
            // labReport
            // 
            this.labReport.AutoSize = true;
            this.labReport.Location = new System.Drawing.Point(17, 25);
            this.labReport.Name = "labReport";
            this.labReport.Size = new System.Drawing.Size(89, 20);
            this.labReport.TabIndex = 0;
            this.labReport.Text = "匯出報表：";
            // 
            // lstClassRoom
            // 
            this.lstClassRoom.CheckOnClick = true;
            this.lstClassRoom.FormattingEnabled = true;
            this.lstClassRoom.HorizontalScrollbar = true;
            this.lstClassRoom.Location = new System.Drawing.Point(112, 178);
            this.lstClassRoom.Name = "lstClassRoom";
            this.lstClassRoom.Size = new System.Drawing.Size(369, 148);
            this.lstClassRoom.TabIndex = 4;
            this.lstClassRoom.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.lstClassRoom_ItemCheck);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(271, 441);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 39);
            this.btnCancel.TabIndex = 9;
            this.btnCancel.Text = "離\u3000開";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnExportExcel
            // 
            this.btnExportExcel.BackColor = System.Drawing.Color.LightSteelBlue;
            this.btnExportExcel.Location = new System.Drawing.Point(185, 441);
            this.btnExportExcel.Name = "btnExportExcel";
            this.btnExportExcel.Size = new System.Drawing.Size(80, 39);
            this.btnExportExcel.TabIndex = 8;
            this.btnExportExcel.Text = "匯\u3000出";
            this.btnExportExcel.UseVisualStyleBackColor = false;
            this.btnExportExcel.Click += new System.EventHandler(this.btnExportExcel_Click);
            // 
            // statusStrip1
            // 
            this.statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripProgressBar1,
            this.toolStripStatusLabel1});
            this.statusStrip1.Location = new System.Drawing.Point(0, 486);
            this.statusStrip1.Name = "statusStrip1";
            this.statusStrip1.Size = new System.Drawing.Size(512, 22);
            this.statusStrip1.TabIndex = 10;
            this.statusStrip1.Text = "statusStrip1";
            // 
            // toolStripProgressBar1
            // 
            this.toolStripProgressBar1.Name = "toolStripProgressBar1";
            this.toolStripProgressBar1.Size = new System.Drawing.Size(490, 16);
            // 
            // toolStripStatusLabel1
            // 
            this.toolStripStatusLabel1.Name = "toolStripStatusLabel1";
            this.toolStripStatusLabel1.Size = new System.Drawing.Size(0, 17);
            // 
            // frmReport
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(10F, 20F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(512, 508);
            this.Controls.Add(this.statusStrip1);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnExportExcel);
            this.Controls.Add(this.groupBox1);
            this.Font = new System.Drawing.Font("微軟正黑體", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.Name = "frmReport";
            this.Text = "考後報表列印";
            this.Load += new System.EventHandler(this.frmReport_Load);
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.statusStrip1.ResumeLayout(false);
            this.statusStrip1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Label labExportType;
        private System.Windows.Forms.Label labClassroom;
        private System.Windows.Forms.Label labExamTime;
        private System.Windows.Forms.Label labReport;
        private System.Windows.Forms.Button btnGeneral;
        private System.Windows.Forms.ListBox lstReport;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.ComboBox cmbENDTIME;
        private System.Windows.Forms.ComboBox cmbBGNTIME;
        private System.Windows.Forms.Button btnMark;
        private System.Windows.Forms.Button btnCross;
        private System.Windows.Forms.ToolTip toolTip1;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Button btnExportExcel;
        private System.Windows.Forms.CheckedListBox lstClassRoom;
        private System.Windows.Forms.StatusStrip statusStrip1;
        private System.Windows.Forms.ToolStripProgressBar toolStripProgressBar1;
        private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabel1;
    }
}
