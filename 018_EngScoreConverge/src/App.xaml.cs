/*
 * Starts the app by showing a MainWindow for the user ID in the first argument, or the current OS
 * user name if absent, and the display name in the second, or that ID.
 */
using System;
using System.Windows;

namespace Eng_Score_Converge
{
    /// <summary>
    /// 程式進入點：Eng_Score_Converge.exe [使用者帳號] [使用者名稱]，未指定時為 Windows 登入帳號
    /// </summary>
    public partial class App : Application
    {
        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
            string userid = e.Args.Length > 0 ? e.Args[0] : Environment.UserName;
            string userName = e.Args.Length > 1 ? e.Args[1] : userid;
            new MainWindow(userid, userName).Show();
        }
    }
}
