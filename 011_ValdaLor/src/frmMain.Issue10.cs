using System;
using System.Windows.Forms;
using CalreNia;

namespace ValdaLor
{
    public partial class frmMain
    {
        partial void OpenReport()
        {
            OpenDialog(new frmReport());
        }

        partial void OpenService()
        {
            OpenDialog(new frmService(DBFunctions.IsLoginAvailable()));
        }

        /// <summary>
        /// 選取考生的成績單：產生、查看、列印
        /// </summary>
        partial void ScorePaper(string sAction)
        {
            ObraBex.Model.Examinee examinee = SelectedExaminee;
            if (examinee == null)
                return;
            try
            {
                if (sAction == "Generate")
                    ScorePaperProcess.Generate(modSystem.myConfig.sSCRDir, examinee, ScoreByRounding(examinee), false);
                else if (sAction == "View")
                    ScorePaperProcess.View(modSystem.myConfig.sSCRDir, examinee);
                else
                    ScorePaperProcess.Print(modSystem.myConfig.sSCRDir, examinee, ScoreByRounding(examinee), false);
            }
            catch (Exception ex)
            {
                modSystem.myLog.WriteLog("x frmMain.ScorePaper(" + sAction + "): " + ex.Message);
                MessageBox.Show(ex.Message, modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }
    }
}
