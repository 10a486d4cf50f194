/*
 * Static state and helpers shared by all screens. Program.Init sets the resource, log, config and
 * worker fields, frmLogin sets UserInfo and frmMain.LoadExaminees sets examinees, so each field is
 * null until its setter has run. The helpers map a certification class name to its settings
 * section, open paths with the desktop's default program, copy or delete directory trees and draw
 * button borders.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using ObraBex.Model;

namespace ValdaLor
{
    /// <summary>
    /// 全系統共用：語言資源、記錄檔、系統組態、登入的考試員、考生與考試員清單
    /// </summary>
    static class modSystem
    {
        public static SystemResource myResource;
        public static VelneTro.LOG myLog;
        public static SystemConfig myConfig;
        public static ExamWorker UserInfo;
        public static IEnumerable<Examinee> examinees;
        public static IEnumerable<ExamWorker> examWorkers;

        /// <summary>
        /// 認證類別名稱所屬的設定區段(設定檔 [Initialize] ItemClass)：TQC+ 屬 TQC，EEC 屬 ITE
        /// </summary>
        public static string GetConfigSection(string sItemClassName)
        {
            // A null name becomes empty, and matching uses the trimmed, upper-case name.
            string sName = (sItemClassName ?? "").Trim().ToUpper();
            if (sName.StartsWith("EEC"))
                return "ITE";
            string[] aryItemClass = ObraBex.Common.GetExamSetting("Initialize", "ItemClass", "TQC|ITE|DTL|CHM|RSG|TLT|IAFT|BBB|OPC").Split('|');
            // Entries are compared in upper case and the longest matching prefix wins; with no
            // match the normalized name itself is returned. Example: "tqc+ word" becomes "TQC+
            // WORD", starts with TQC and maps to TQC.
            return aryItemClass.Where(x => x != "" && sName.StartsWith(x.ToUpper())).OrderByDescending(x => x.Length).FirstOrDefault() ?? sName;
        }

        /// <summary>
        /// 以桌面的預設程式開啟檔案或資料夾：Windows 交給 shell，其他系統交給 xdg-open (Mono 的 shell execute 開不了)
        /// </summary>
        public static System.Diagnostics.ProcessStartInfo DesktopOpen(string sPath)
        {
            return Path.DirectorySeparatorChar == '\\' ? new System.Diagnostics.ProcessStartInfo(sPath)
                : new System.Diagnostics.ProcessStartInfo("xdg-open", "\"" + sPath.Replace('\\', '/') + "\"");
        }

        public static void DeleteFolder(string sPath)
        {
            // Deletes the whole tree; a missing folder is not an error.
            if (Directory.Exists(sPath))
                Directory.Delete(sPath, true);
        }

        /// <summary>
        /// 複製 sFrom 目錄下所有檔案及子目錄至 sTo
        /// </summary>
        public static void CopyFolder(string sFrom, string sTo)
        {
            Directory.CreateDirectory(sTo);
            foreach (string sFile in Directory.GetFiles(sFrom))
                File.Copy(sFile, Path.Combine(sTo, Path.GetFileName(sFile)), true);
            foreach (string sDir in Directory.GetDirectories(sFrom))
                CopyFolder(sDir, Path.Combine(sTo, Path.GetFileName(sDir)));
        }

        /// <summary>
        /// 按鈕外框：一般
        /// </summary>
        public static void ButtonPaint(Button btn, PaintEventArgs e)
        {
            ControlPaint.DrawBorder(e.Graphics, btn.ClientRectangle, SystemColors.ControlDark, ButtonBorderStyle.Solid);
        }

        /// <summary>
        /// 按鈕外框：選取中(警示色)
        /// </summary>
        public static void ButtonPaintWarning(Button btn, PaintEventArgs e)
        {
            // Draws a 2-pixel border on all four sides.
            ControlPaint.DrawBorder(e.Graphics, btn.ClientRectangle, Color.OrangeRed, 2, ButtonBorderStyle.Solid,
                Color.OrangeRed, 2, ButtonBorderStyle.Solid, Color.OrangeRed, 2, ButtonBorderStyle.Solid, Color.OrangeRed, 2, ButtonBorderStyle.Solid);
        }
    }
}
