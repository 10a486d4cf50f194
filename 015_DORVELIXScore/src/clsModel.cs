/*
 * Removes folders and unpacks archives through the SevenZip library. DeleteFolder tries a
 * recursive .NET delete and falls back to an RD command run by Cmd in a hidden cmd.exe.
 * ExtractFile calls DeleteFolder to clear its output folder before each extraction attempt and
 * after each failed one.
 */
using System;
using System.IO;
using SevenZip;

namespace DORVELIXScore
{
    public class clsModel
    {
        public static void DeleteFolder(string sFolderPath)
        {
            try
            {
                Directory.Delete(sFolderPath, true);
            }
            catch (Exception ex)
            {//當 .NET刪除資料夾失敗，改透過 command 刪除

                try
                {
                    // Quotes are stripped so the path stays inside one quoted argument, and a null
                    // path becomes an empty quoted string.
                    DORVELIXScore.clsModel.Cmd("RD /S /Q \"" + (sFolderPath ?? "").Replace("\"", "") + "\"");
                }
                catch (Exception e)
                {
                    throw new Exception("無法刪除資料夾(" + sFolderPath + ")，" + e.Message);
                }
                // RD reports no failure back, so success is judged by whether the folder is gone.
                // If it remains, the original .NET error is raised.
                if (Directory.Exists(sFolderPath))
                {
                    throw new Exception("無法刪除資料夾(" + sFolderPath + ")，" + ex.Message);
                }

            }
        }
        public static void Cmd(string Command)
        {
            //標準做法
            System.Diagnostics.Process oProcess = new System.Diagnostics.Process();
            oProcess.StartInfo.FileName = "cmd.exe";
            oProcess.StartInfo.UseShellExecute = false;
            oProcess.StartInfo.RedirectStandardInput = true;
            oProcess.StartInfo.RedirectStandardOutput = true;
            oProcess.StartInfo.RedirectStandardError = true;
            oProcess.StartInfo.CreateNoWindow = true;
            oProcess.Start();
            // The asynchronous reads drain stdout and stderr so cmd.exe cannot stall on a full
            // pipe.
            oProcess.BeginOutputReadLine();
            oProcess.BeginErrorReadLine();
            oProcess.StandardInput.WriteLine(Command);
            // Sending exit ends the shell after the command, which lets WaitForExit return.
            oProcess.StandardInput.WriteLine("exit");

            oProcess.WaitForExit();
            oProcess.Close();
        }
        public static string ExtractFile(string sFile, string sTarget, string s7zDllPath)
        {
            SevenZipExtractor.SetLibraryPath(s7zDllPath);
            return ExtractFile(sFile, sTarget);
        }
        public static string ExtractFile(string sFile, string sTarget)
        {
            if (sFile == "" || File.Exists(sFile) == false)
            {
                throw new Exception("x ExtractFile : 檔案路徑錯誤");
            }
            string sFileName = Path.GetFileNameWithoutExtension(sFile);//獲取檔名(不包含路徑與副檔名)
            // sTarget must end with a separator: "C:\out\" and "a.7z" give "C:\out\a", and the
            // method returns "C:\out\a\".
            string sFolder = sTarget + sFileName;
            int iErr = 0;
            string sErr = "";

            // Up to three failed attempts are allowed, and each one keeps the latest error
            // message.
            while (iErr < 3)
            {
                if (Directory.Exists(sFolder))
                {
                    clsModel.DeleteFolder(sFolder);
                }
                string pZipFile = sFile;

                try
                {
                    // 解壓縮
                    using (var extractor = new SevenZipExtractor(pZipFile))
                    {
                        extractor.PreserveDirectoryStructure = true; //保持壓縮檔的目錄結構
                        extractor.ExtractArchive(sFolder); //解壓縮檔
                    }
                }
                catch (Exception ex)
                {
                    iErr = iErr + 1;
                    sErr = ex.Message;
                    if (Directory.Exists(sFolder))
                    {
                        clsModel.DeleteFolder(sFolder);
                    }
                    continue;
                }
                break;
            }
            // After three failures the folder has been deleted, so the last error is thrown.
            if (Directory.Exists(sFolder) == false)
            {
                throw new Exception(sErr);
            }
            return sFolder + "\\";
        }
    }
}
