/*
 * Main window showing the examinees of the configured test version in a read-only grid, with a row
 * of buttons for the other dialogs and the score paper actions. Every dialog goes through
 * OpenDialog, which shows it modally, disposes it and reloads the list, so changes made in any
 * dialog appear on return. Score paper actions work only on the selected row and report failures
 * in a message box.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using CalreNia;
using ObraBex.Model;

namespace ValdaLor
{
    /// <summary>
    /// 主畫面：考生清單，開啟各對話框及選取考生的成績單處理
    /// </summary>
    public class frmMain : Form
    {
        private DataGridView dgvExaminee = new DataGridView { Name = "dgvExaminee", Dock = DockStyle.Fill, ReadOnly = true, MultiSelect = false,
            AllowUserToAddRows = false, SelectionMode = DataGridViewSelectionMode.FullRowSelect };
        private FlowLayoutPanel pnlButtons = new FlowLayoutPanel { Dock = DockStyle.Top, AutoSize = true };

        public frmMain()
        {
            // UserInfo must already be set by frmLogin, or building this title fails.
            Text = modSystem.myResource.GetString("APPLICATION", "AppName") + " " + modSystem.myConfig.sVersionNo + " - " + modSystem.UserInfo.CARDID;
            Size = new System.Drawing.Size(1000, 600);
            StartPosition = FormStartPosition.CenterScreen;
            AddButton("btnConfig", (s, e) => OpenDialog(new frmConfig()));
            AddButton("btnDecodeCSV", (s, e) => OpenDialog(new frmDecodeCSV()));
            AddButton("btnAddExaminee", (s, e) => OpenDialog(new frmExaminee(null)));
            AddButton("btnEditExaminee", (s, e) => { if (SelectedExaminee != null) OpenDialog(new frmExaminee(SelectedExaminee)); });
            AddButton("btnExportANS", (s, e) => OpenDialog(new frmExportANS()));
            AddButton("btnReport", (s, e) => OpenDialog(new frmReport()));
            // Login availability is read at each click, so frmService gets the state at that
            // moment.
            AddButton("btnService", (s, e) => OpenDialog(new frmService(DBFunctions.IsLoginAvailable())));
            AddButton("btnGenerateScorePaper", (s, e) => ScorePaper("Generate"));
            AddButton("btnViewScorePaper", (s, e) => ScorePaper("View"));
            AddButton("btnPrintScorePaper", (s, e) => ScorePaper("Print"));
            AddButton("btnRefresh", (s, e) => LoadExaminees());
            // The panel is added last so that it docks to the top first and the filling grid takes
            // only the remaining space.
            Controls.Add(dgvExaminee);
            Controls.Add(pnlButtons);
            LoadExaminees();
        }

        private void AddButton(string sName, EventHandler onClick)
        {
            // Button captions come from the FORM_Main group, keyed by each button's own name.
            Button btn = new Button { Name = sName, Text = modSystem.myResource.GetString("FORM_Main", sName), AutoSize = true };
            btn.Click += onClick;
            pnlButtons.Controls.Add(btn);
        }

        /// <summary>
        /// 重新讀取考生清單
        /// </summary>
        public void LoadExaminees()
        {
            modSystem.examinees = DBFunctions.GetExaminees(modSystem.myConfig.mTestVersion).ToList();
            // The grid gets its own copy of the list, but the items are the same Examinee objects,
            // which SelectedExaminee reads back through DataBoundItem.
            dgvExaminee.DataSource = modSystem.examinees.ToList();
        }

        public Examinee SelectedExaminee
        {
            // Null when no row is current or the row is not bound to an Examinee; callers treat
            // null as nothing to do.
            get { return dgvExaminee.CurrentRow == null ? null : dgvExaminee.CurrentRow.DataBoundItem as Examinee; }
        }

        private void OpenDialog(Form frm)
        {
            using (frm)
                frm.ShowDialog(this);
            // Reloads even after a cancelled dialog, because the dialog result is not inspected.
            LoadExaminees();
        }

        /// <summary>
        /// 成績單是否四捨五入：認證類別設定區段的 ScoreByRounding
        /// </summary>
        private static bool ScoreByRounding(Examinee examinee)
        {
            // Only the exact text YES enables rounding; a missing key falls back to NO.
            return ObraBex.Common.GetExamSetting(modSystem.GetConfigSection(examinee.ITEMCLASSNAME), "ScoreByRounding", "NO") == "YES";
        }

        /// <summary>
        /// 選取考生的成績單：產生、查看、列印
        /// </summary>
        private void ScorePaper(string sAction)
        {
            Examinee examinee = SelectedExaminee;
            if (examinee == null)
                return;
            try
            {
                // Any action other than Generate or View ends up as Print; View takes no rounding
                // flag.
                if (sAction == "Generate")
                    ScorePaperProcess.Generate(modSystem.myConfig.sSCRDir, examinee, ScoreByRounding(examinee), false);
                else if (sAction == "View")
                    ScorePaperProcess.View(modSystem.myConfig.sSCRDir, examinee);
                else
                    ScorePaperProcess.Print(modSystem.myConfig.sSCRDir, examinee, ScoreByRounding(examinee), false);
            }
            catch (Exception ex)
            {
                // Errors are logged and shown, not rethrown, so the main window stays open.
                modSystem.myLog.WriteLog("x frmMain.ScorePaper(" + sAction + "): " + ex.Message);
                MessageBox.Show(ex.Message, modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }
    }
}
