/*
 * Starts the exam-site tool: Init fills the shared modSystem state, the login dialog must end with
 * OK, and only then does the main window run.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using CalreNia;

namespace ValdaLor
{
    static class Program
    {
        /// <summary>
        /// 考場管理系統：讀取設定與語系，考試員登入後開啟主畫面
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Init();
            using (frmLogin login = new frmLogin())
            {
                if (login.ShowDialog() != DialogResult.OK)
                    return;
            }
            Application.Run(new frmMain());
        }

        /// <summary>
        /// 記錄檔、設定檔(BELVIFENExam.ini)、語系資源及考試員清單
        /// </summary>
        static void Init()
        {
            modSystem.myLog = new VelneTro.LOG();
            // The order matters: the config supplies the UI language for the resources, and the
            // login dialog built next reads both the resources and the worker list.
            modSystem.myConfig = new SystemConfig();
            modSystem.myResource = new SystemResource(modSystem.myConfig.sUILanguage);
            modSystem.myLog.WriteLog("ValdaLor " + modSystem.myConfig.sVersionNo + " start");
            modSystem.examWorkers = DBFunctions.GetExamWorkers().ToList();
        }
    }
}
