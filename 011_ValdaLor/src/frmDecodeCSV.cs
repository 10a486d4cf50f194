/*
 * Encodes or decodes exam-paper CSV files through DBFunctions.ProcessExamPaperCSV, for either one
 * CSV file or every matching CSV under a chosen folder. The encode and decode buttons share one
 * click handler. It takes the mode from the clicked button's name and branches on whether the path
 * text names an existing .csv file or a directory. The work runs on a pool thread while a wait
 * cursor shows, then a done or error message appears.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using CalreNia;
using System.IO;
using System.Threading.Tasks;
namespace ValdaLor
{
    public partial class frmDecodeCSV : baseForm
    {
        public frmDecodeCSV()
        {
            InitializeComponent();
            // Must follow InitializeComponent, since the controls must exist before their designer
            // texts are replaced with resource strings.
            SetUILanguage();
        }
        private void SetUILanguage()
        {
            this.Text = modSystem.myResource.GetString("FORM_DecodeCSV", "FRM_Text");
            labExprotANSTitle1.Text = modSystem.myResource.GetString("FORM_DecodeCSV", "labExprotANSTitle1");
            labExprotANSDesc1.Text = modSystem.myResource.GetString("FORM_DecodeCSV", "labExprotANSDesc1");
            labExamNoDir.Text = modSystem.myResource.GetString("FORM_DecodeCSV", "labExamNoDir");
            btnEncode.Text = modSystem.myResource.GetString("FORM_DecodeCSV", "btnEncode");
            btnDecode.Text = modSystem.myResource.GetString("FORM_DecodeCSV", "btnDecode");
            btnCancel.Text = modSystem.myResource.GetString("FORM_DecodeCSV", "btnCancel");
        }
        private void frmDecodeCSV_Load(object sender, EventArgs e)
        {
            // Equal maximum and minimum sizes fix the dialog at its designed size.
            this.MaximumSize = this.Size;
            this.MinimumSize = this.Size;
            // Right-aligns the label one pixel before the text box, since localized label text can
            // change its auto-sized width.
            this.labExamNoDir.Left = this.txtSCRCenter.Left - this.labExamNoDir.Width - 1;
            modSystem.myLog.WriteLog("frmDecodeCSV_Load()");
        }
        private void btnSelDir_Click(object sender, EventArgs e)
        {
            folderBrowserDialog1.Description = modSystem.myResource.GetString("FORM_DecodeCSV", "MSG_SelectSCRCenterPath");
            folderBrowserDialog1.RootFolder = Environment.SpecialFolder.MyComputer;
            if (folderBrowserDialog1.ShowDialog(this) == DialogResult.Cancel) return;
            txtSCRCenter.Text = folderBrowserDialog1.SelectedPath;
            // A trailing backslash is added to picked folders, so such a path never ends in ".csv"
            // and the click handler routes it to the directory branch.
            if (txtSCRCenter.Text.EndsWith(@"\") == false)
            {
                txtSCRCenter.Text += @"\";
            }
        }
        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.Close();
        }
        private void ProcessCSVbyFolder(string sDirPath, bool bEncode)
        {
            var diradd = new DirectoryInfo(sDirPath);
            // The search includes all subfolders and is evaluated lazily while the loop runs.
            var dt = diradd.GetFiles("*.csv", SearchOption.AllDirectories).Select(x => x.FullName);
            StringBuilder sb = new StringBuilder();
            foreach (string s1 in dt)
            {
                string FN = Path.GetFileNameWithoutExtension(s1);
                // Only eight-character names with a hyphen at index 3 are processed. For example
                // "123-4567.csv" matches, while "12-34567.csv" and "1234-567.csv" do not.
                if (FN.Length == 8 && FN.Substring(3, 1) == "-")
                {
                    DBFunctions.ProcessExamPaperCSV(s1, bEncode);
                    sb.AppendLine(s1);
                }
            }
            // The log entry lists every processed path, one per line. It is empty apart from the
            // prefix when nothing matched.
            modSystem.myLog.WriteLog("frmDecodeCSV.ProcessCSVbyFolder():" + sb.ToString());
            sb.Clear();
        }
        private async void btnProcessCSV_Click(object sender, EventArgs e)
        {
            String sPath;
            Boolean bEncode = false;
            Button myBtn = (Button)sender;

            // Any button other than btnEncode, in practice btnDecode, leaves bEncode false and so
            // decodes.
            if (myBtn.Name == "btnEncode")
            {
                bEncode = true;
            }
            if (txtSCRCenter.Text == "")
            {
                MessageBox.Show(modSystem.myResource.GetString("FORM_DecodeCSV", "MSG_SelectSCRCenterPath"), modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            this.Cursor = Cursors.WaitCursor;
            try
            {
                sPath = txtSCRCenter.Text.Trim();
                // The trimmed path is passed on, but the existence checks use the raw text box
                // value.
                if (sPath.ToLower().EndsWith(".csv") && File.Exists(txtSCRCenter.Text))
                {
                    modSystem.myLog.WriteLog("frmDecodeCSV: ProcessExamPaperCSV(" + sPath + "," + bEncode.ToString() + ")");
                    // The await resumes on the UI thread, so the cursor and message box calls
                    // after it touch controls from the right thread. An exception thrown inside
                    // the task is rethrown here and reaches the catch.
                    await Task.Run(() =>
                    {
                        DBFunctions.ProcessExamPaperCSV(sPath, bEncode);
                    });
                }
                else if (Directory.Exists(txtSCRCenter.Text))
                {
                    modSystem.myLog.WriteLog("frmDecodeCSV: ProcessCSVbyFolder(" + sPath + "," + bEncode.ToString() + ")");
                    await Task.Run(() =>
                    {
                        ProcessCSVbyFolder(sPath, bEncode);
                    });
                }
                else
                {
                    // The cursor is reset on every exit path before a message box is shown.
                    this.Cursor = Cursors.Default;
                    MessageBox.Show(modSystem.myResource.GetString("FORM_DecodeCSV", "MSG_SelectSCRCenterPath"), modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
                this.Cursor = Cursors.Default;
                MessageBox.Show(modSystem.myResource.GetString("FORM_DecodeCSV", "MSG_Done"), modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            catch (Exception exc)
            {
                this.Cursor = Cursors.Default;
                modSystem.myLog.WriteLog("x frmDecodeCSV.btnProcessCSV_Click(" + myBtn.Name + ") : " + exc.Message);
                MessageBox.Show(exc.Message, modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }
    }
}
