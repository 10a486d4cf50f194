/*
 * Fetches a client machine's environment log for today over HTTP and compresses exam data folders
 * into .7Z archives. GetClientCheckLog keeps the log as ConnecTest\<PC>_<IP>.log under the SCR
 * folder, while GetClientConnection downloads it only to test reachability. CheckDATAZip runs the
 * EXAM pass, then the ANS pass, then the image pass, and each pass skips an archive that already
 * exists.
 */
using System;
using System.IO;
using ObraBex;

namespace CalreNia
{
    public class CheckFunctions
    {
        /// <summary>
        /// Pipe-delimited names kept out of the EXAM and ANS archives. DoDATAZip appends the
        /// archive's own name, so every entry stays enclosed in pipes.
        /// </summary>
        private static string _ExceptFiles = "|EXAM.MDB|EXAM.LDB|ANS.MDB|ANS.LDB|WOLOG.LOG|T3OASCORE.LOG|AutoScoreResultScore.txt|AutoScoreGetResultScore.log|AutoScoreClearScore.log|";
        
        public static void ClearlogClientCheck(string RealPCName, string IPAddress)
        {
            MideVik.ManagerService.ClearlogClientCheck(RealPCName, IPAddress);
        }

        public static void WritelogClientCheck(string CheckLog, string RealPCName, string IPAddress)
        {
            MideVik.ManagerService.WritelogClientCheck(CheckLog, RealPCName, IPAddress);
        }

        public static string GetClientCheckLog(string sSCRDir, string RealPCName, string IPAddress, string LocalPort)
        {
            // sSCRDir is joined by plain concatenation, so it must end with a backslash.
            string sTestDir = sSCRDir + @"ConnecTest\";
            if (!Directory.Exists(sTestDir)) Directory.CreateDirectory(sTestDir);
            string sLogName = sTestDir + RealPCName + "_" + IPAddress + ".log";
            // The download goes to a temp name stamped with the time first. If the download fails,
            // the previous log stays in place, and the returned path may point to an old file or
            // to none.
            string sLogTemp = sTestDir + IPAddress + "_" + DateTime.Now.ToString("HHmmss");
            if (File.Exists(sLogTemp)) File.Delete(sLogTemp);
            Common.DownloadFile("http://" + IPAddress + ":" +LocalPort + "/" + DateTime.Now.ToString("yyyyMMdd") + "_" + RealPCName + "_Environ.log", sLogTemp);
            if (File.Exists(sLogTemp))
            {   if (File.Exists(sLogName)) File.Delete(sLogName);
                File.Move(sLogTemp, sLogName);
            }
            return sLogName;
        }

        public static bool GetClientConnection(string sSCRDir, string RealPCName, string IPAddress, string LocalPort)
        {
            bool blnSuccessConn = false;
            // Success is judged only by whether the download produced a file, which is then
            // deleted.
            string sLogTemp = Path.Combine(Path.GetTempPath(), IPAddress + "_" + DateTime.Now.ToString("HHmmss"));
            if (File.Exists(sLogTemp)) File.Delete(sLogTemp);
            Console.WriteLine("http://" + IPAddress + ":" + LocalPort + "/" + DateTime.Now.ToString("yyyyMMdd") + "_" + RealPCName + "_Environ.log" + " to " + sLogTemp);
            Common.DownloadFile("http://" + IPAddress + ":" +LocalPort + "/" + DateTime.Now.ToString("yyyyMMdd") + "_" + RealPCName + "_Environ.log", sLogTemp);
            if (File.Exists(sLogTemp))
            {   blnSuccessConn = true;
                File.Delete(sLogTemp);
            }
            return blnSuccessConn;
        }

        public static void CheckDATAZip(string sDataFolder)
        {
            DoDATAZip(sDataFolder, "EXAM");
            DoDATAZip(sDataFolder, "ANS");
            DoImageZip(sDataFolder);
        }

        private static void DoDATAZip(string sDataFolder, string sTargetName)
        {
            // Finds every directory named exactly sTargetName at any depth and writes the archive
            // inside the folder it packs, e.g. ...\EXAM\EXAM.7Z.
            foreach (string sFolder in Directory.GetDirectories(sDataFolder, sTargetName, SearchOption.AllDirectories))
            {
                string sZipFile = sFolder + "\\" + sTargetName + ".7Z";
                // The exclusion string becomes e.g. "|EXAM.MDB|...|EXAM.7Z|", so the archive never
                // packs itself.
                if (!File.Exists(sZipFile)) Common.DoCompressDir(sFolder, sZipFile, _ExceptFiles + sTargetName + ".7Z|", "", 3, true);
            }
        }

        private static void DoImageZip(string sDataFolder)
        {
            // Both image folders go to this single archive path, and a missing or empty folder is
            // left out.
            string sZipFile = sDataFolder + "\\EXAMCENTER.BELVIFEN\\EXAMImage.7Z";
            if (!File.Exists(sZipFile))
            {
                string sFolder = sDataFolder + "\\EXAMCENTER.BELVIFEN\\ATTBMP\\";
                if (Directory.Exists(sFolder) && Directory.GetFiles(sFolder).Length > 0) Common.DoCompress(sZipFile, sFolder, "", 3, true);

                sFolder = sDataFolder + "\\EXAMCENTER.BELVIFEN\\BMPLIB\\";
                if (Directory.Exists(sFolder) && Directory.GetFiles(sFolder).Length > 0) Common.DoCompress(sZipFile, sFolder, "", 3, true);
            }
        }
    }
}
