/*
 * Login dialog that accepts a worker from modSystem.examWorkers or, failing that, a built-in admin
 * account checked against the configured password. On success it stores the worker in
 * modSystem.UserInfo and closes with OK, which lets Program.Main go on to the main window. On
 * failure it stays open for another try.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using ObraBex.Model;

namespace ValdaLor
{
    /// <summary>
    /// 考試員登入：卡號與密碼須與考生資料中的考試員相符；系統管理者(權限 99)的密碼為設定檔 [Initialize] AdminPassword
    /// </summary>
    public class frmLogin : baseForm
    {
        public const string AdminID = "admin";

        private TextBox txtLoginID = new TextBox { Name = "txtLoginID", Left = 120, Top = 20, Width = 160 };
        private TextBox txtPassword = new TextBox { Name = "txtPassword", Left = 120, Top = 55, Width = 160, UseSystemPasswordChar = true };
        private Button btnOK = new Button { Name = "btnOK", Left = 120, Top = 95, Width = 75 };
        /// <summary>
        /// Only Cancel carries a DialogResult, so OK keeps the dialog open until btnOK_Click
        /// succeeds and sets the result itself.
        /// </summary>
        private Button btnCancel = new Button { Name = "btnCancel", Left = 205, Top = 95, Width = 75, DialogResult = DialogResult.Cancel };

        public frmLogin()
        {
            Text = modSystem.myResource.GetString("FORM_Login", "FRM_Text");
            btnOK.Text = modSystem.myResource.GetString("FORM_Login", "BTN_Login");
            btnCancel.Text = modSystem.myResource.GetString("FORM_Login", "BTN_Cancel");
            ClientSize = new System.Drawing.Size(310, 135);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            // Overrides baseForm's centred-over-parent default, because this dialog is shown
            // before any main window exists.
            StartPosition = FormStartPosition.CenterScreen;
            Controls.AddRange(new Control[] {
                new Label { Text = modSystem.myResource.GetString("FORM_Login", "LAB_LoginID"), Left = 15, Top = 23, Width = 100 }, txtLoginID,
                new Label { Text = modSystem.myResource.GetString("FORM_Login", "LAB_Password"), Left = 15, Top = 58, Width = 100 }, txtPassword,
                btnOK, btnCancel });
            AcceptButton = btnOK;
            CancelButton = btnCancel;
            btnOK.Click += btnOK_Click;
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            string sID = txtLoginID.Text.Trim();
            // The typed ID is trimmed and matched case-insensitively, but the password must match
            // exactly, spaces included; the first matching worker wins.
            ExamWorker worker = modSystem.examWorkers.FirstOrDefault(x => string.Equals(x.CARDID, sID, StringComparison.OrdinalIgnoreCase) && x.CARDPASS == txtPassword.Text);
            string sAdminPassword = ObraBex.Common.GetExamSetting("Initialize", "AdminPassword", "");
            // Admin is only a fallback: a worker whose card ID is "admin" and whose password
            // matches takes precedence, and an empty configured password disables admin login.
            // Example: " Admin " trims to "Admin", lowercases to "admin" and passes.
            if (worker == null && sID.ToLower() == AdminID && sAdminPassword != "" && txtPassword.Text == sAdminPassword)
            {
                // The admin takes the exam date and site of the first worker, or empty values when
                // the list is empty.
                ExamWorker first = modSystem.examWorkers.FirstOrDefault() ?? new ExamWorker();
                worker = new ExamWorker { CARDID = AdminID, ExamDate = first.ExamDate, EXAMPLCNO = first.EXAMPLCNO, EXAMPLCNAME = first.EXAMPLCNAME, mPrivilege = 99 };
            }
            if (worker == null)
            {
                modSystem.myLog.WriteLog("frmLogin: login refused (" + sID + ")");
                MessageBox.Show(modSystem.myResource.GetString("FORM_Login", "MSG_LoginFail"), modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                txtPassword.Text = "";
                txtPassword.Focus();
                return;
            }
            modSystem.UserInfo = worker;
            modSystem.myLog.WriteLog("frmLogin: " + worker.CARDID + " logged in (Privilege=" + worker.mPrivilege + ")");
            DialogResult = DialogResult.OK;
            Close();
        }
    }
}
