/*
 * Reads and writes ini-style settings, encrypts strings, finds the local IPv4 address, runs the
 * external 7z program and downloads files. Settings come either from the encrypted
 * BELVIFENExam.ini next to the program, which is decrypted whole and split into lines, or from a
 * plain ini named by the caller. Both go through FindSetting, which finds a key inside a [section]
 * and reports where that section ends, so SetExamSetting can insert a missing key. The compress
 * and extract methods build a 7z command line, pass file names through a temporary list file, and
 * treat exit code 0 as success.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;

namespace ObraBex
{
    /// <summary>
    /// 共用方法：設定檔(BELVIFENExam.ini)、設定檔加解密、本機IP、7z壓縮/解壓縮、檔案下載
    /// </summary>
    public static class Common
    {
        /// <summary>
        /// 程式所在資料夾的設定檔，以 StringEncrypt 加密保存
        /// </summary>
        private static string DefaultSettingFile
        {
            // BaseDirectory is the program folder, not the current directory, so the setting file
            // is found wherever the process was started from.
            get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BELVIFENExam.ini"); }
        }

        /// <summary>
        /// 讀取設定值；未指定設定檔時讀取加密的 BELVIFENExam.ini，指定時讀取該明文 ini
        /// </summary>
        public static string GetExamSetting(string key, string settingName, string defaultValue, string settingFileName = "")
        {
            string[] lines;
            if (string.IsNullOrEmpty(settingFileName))
            {
                if (!File.Exists(DefaultSettingFile))
                    return defaultValue;
                // The decrypted text is split on both CRLF and LF, so an encrypted file holding
                // either line ending parses the same.
                lines = StringDecrypt(File.ReadAllText(DefaultSettingFile, Encoding.ASCII)).Split(new[] { "\r\n", "\n" }, StringSplitOptions.None);
            }
            else
            {
                if (!File.Exists(settingFileName))
                    return defaultValue;
                lines = File.ReadAllLines(settingFileName);
            }

            int index = FindSetting(lines.ToList(), key, settingName, out _);
            // The value is everything after the first '=', trimmed: "Port = 80" gives "80", and a
            // value containing '=' keeps the later ones.
            return index < 0 ? defaultValue : lines[index].Substring(lines[index].IndexOf('=') + 1).Trim();
        }

        /// <summary>
        /// 寫入設定值至明文 ini
        /// </summary>
        public static void SetExamSetting(string key, string settingName, string settingValue, string settingFileName)
        {
            List<string> lines = File.Exists(settingFileName) ? File.ReadAllLines(settingFileName).ToList() : new List<string>();
            // end is the line after the last non-empty line of the section, so a new key goes
            // right after the section's existing entries rather than after blank lines or below
            // the next header.
            int index = FindSetting(lines, key, settingName, out int end);
            string line = settingName + "=" + settingValue;
            if (index >= 0)
                lines[index] = line;
            else if (end >= 0)
                lines.Insert(end, line);
            else
                lines.AddRange(new[] { "[" + key + "]", line });
            File.WriteAllLines(settingFileName, lines, Encoding.ASCII);
        }

        /// <summary>
        /// 找出 [key] 區段中 settingName 所在行；end 為該區段結束的位置(區段不存在為 -1)
        /// </summary>
        private static int FindSetting(List<string> lines, string key, string settingName, out int end)
        {
            end = -1;
            bool inSection = false;
            for (int i = 0; i < lines.Count; i++)
            {
                string line = lines[i].Trim();
                // A new header ends the section being searched. If the key was not found before
                // it, the search stops with -1 while end still marks the section's last entry.
                if (line.StartsWith("["))
                {
                    if (inSection)
                        return -1;
                    // Section names compare case-insensitively after the brackets are stripped.
                    // end starts just after the header, so an empty section still gets inserts
                    // right below it.
                    inSection = string.Equals(line.Trim('[', ']'), key, StringComparison.OrdinalIgnoreCase);
                    if (inSection)
                        end = i + 1;
                    continue;
                }
                if (!inSection)
                    continue;
                // Only non-empty lines move end, so blank lines before the next section stay after
                // any inserted key.
                if (line != "")
                    end = i + 1;
                int eq = line.IndexOf('=');
                // eq > 0 skips lines that have no '=' or that start with '='. Names are trimmed
                // and compared case-insensitively, so "port = 1" matches "Port".
                if (eq > 0 && string.Equals(line.Substring(0, eq).Trim(), settingName, StringComparison.OrdinalIgnoreCase))
                    return i;
            }
            return -1;
        }

        private static readonly byte[] _Key = Encoding.ASCII.GetBytes("ExamMang");
        private static readonly byte[] _IV = Encoding.ASCII.GetBytes("BELVIFEN");

        /// <summary>
        /// 加密字串(DES，Base64 輸出)
        /// </summary>
        public static string StringEncrypt(string sInput)
        {
            // Null or empty input is returned unchanged, so an empty setting passes through
            // without a cipher or Base64 step.
            if (string.IsNullOrEmpty(sInput))
                return sInput;
            using (var des = new DESCryptoServiceProvider())
            using (ICryptoTransform transform = des.CreateEncryptor(_Key, _IV))
            {
                // Text is UTF-8 encoded before DES, and the cipher output is Base64 so it can be
                // kept in a text file. StringDecrypt undoes these steps in reverse order.
                byte[] data = Encoding.UTF8.GetBytes(sInput);
                return Convert.ToBase64String(transform.TransformFinalBlock(data, 0, data.Length));
            }
        }

        /// <summary>
        /// 解密 StringEncrypt 的字串
        /// </summary>
        public static string StringDecrypt(string sInput)
        {
            if (string.IsNullOrEmpty(sInput))
                return sInput;
            using (var des = new DESCryptoServiceProvider())
            using (ICryptoTransform transform = des.CreateDecryptor(_Key, _IV))
            {
                // Input that is not valid Base64 makes FromBase64String throw.
                byte[] data = Convert.FromBase64String(sInput);
                return Encoding.UTF8.GetString(transform.TransformFinalBlock(data, 0, data.Length));
            }
        }

        /// <summary>
        /// 取得本機 IPv4 位址
        /// </summary>
        public static string GetLocalIP()
        {
            // Takes the first non-loopback IPv4 address that the host name resolves to; when there
            // is none, it returns the loopback address.
            IPAddress ip = Dns.GetHostAddresses(Dns.GetHostName())
                .FirstOrDefault(a => a.AddressFamily == AddressFamily.InterNetwork && !IPAddress.IsLoopback(a));
            return (ip ?? IPAddress.Loopback).ToString();
        }

        /// <summary>
        /// 將資料夾內(不含 sExceptFiles 所列檔名，格式 |NAME|NAME|)的檔案壓縮為 7z；成功回傳 1
        /// </summary>
        public static int DoCompressDir(string sSourceDir, string sArchiveFile, string sExceptFiles, string sPassword, int mLevel, bool bRecursive)
        {
            // The source path is made absolute and stripped of a trailing separator, so
            // Substring(length + 1) below removes exactly the folder and its separator. That
            // leaves paths relative to the working directory 7z runs in.
            sSourceDir = Path.GetFullPath(LocalPath(sSourceDir)).TrimEnd(Path.DirectorySeparatorChar);
            if (!Directory.Exists(sSourceDir))
                return 0;
            // Exclusion looks for "|NAME|" in upper case, so with sExceptFiles "|A.TXT|B.LOG|" a
            // file named a.txt is skipped, and a null list excludes nothing. Only the file name is
            // compared, so in recursive mode a matching name in any subfolder is skipped too.
            string[] files = Directory.GetFiles(sSourceDir, "*", bRecursive ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly)
                .Where(f => !(sExceptFiles ?? "").ToUpper().Contains("|" + Path.GetFileName(f).ToUpper() + "|"))
                .Select(f => f.Substring(sSourceDir.Length + 1))
                .ToArray();
            // An empty folder returns 0 without running 7z, so 0 means either nothing to pack or a
            // failed run.
            if (files.Length == 0)
                return 0;
            // The archive path is made absolute because 7z runs with the source folder as its
            // working directory; -mx sets the compression level.
            return Run7z(sSourceDir, "a -t7z -mx=" + mLevel + Password(sPassword) + " \"" + Path.GetFullPath(LocalPath(sArchiveFile)) + "\"", files) ? 1 : 0;
        }

        /// <summary>
        /// 將資料夾內所有檔案加入 7z 壓縮檔(壓縮檔已存在時加入其中)
        /// </summary>
        public static void DoCompress(string sArchiveFile, string sSourceDir, string sPassword, int mLevel, bool bRecursive)
        {
            // Packs every file with no exclusions; DoCompressDir's 1/0 result is not returned from
            // here.
            DoCompressDir(sSourceDir, sArchiveFile, "", sPassword, mLevel, bRecursive);
        }

        /// <summary>
        /// 解壓縮至指定資料夾
        /// </summary>
        public static void DoExtract(string sArchiveFile, string sTargetDir, string sPassword)
        {
            // -y answers every prompt with yes, so existing files in the target folder are
            // overwritten. No file list is passed, so Run7z adds no @list argument, and a failed
            // extraction is raised as an exception.
            if (!Run7z(null, "x -y" + Password(sPassword) + " -o\"" + LocalPath(sTargetDir) + "\" \"" + LocalPath(sArchiveFile) + "\"", new string[0]))
                throw new Exception("DoExtract(" + sArchiveFile + ") failed.");
        }

        /// <summary>
        /// 下載檔案
        /// </summary>
        public static void DownloadFile(string sUrl, string sLocalFile)
        {
            using (var client = new WebClient())
            {
                client.DownloadFile(sUrl, sLocalFile);
            }
        }

        private static string Password(string sPassword)
        {
            // A null or empty password adds nothing, so 7z is run without -p.
            return string.IsNullOrEmpty(sPassword) ? "" : " -p\"" + sPassword + "\"";
        }

        /// <summary>
        /// 7z 為外部程式，路徑中的 \ 需換成本機的分隔字元
        /// </summary>
        private static string LocalPath(string sPath)
        {
            // Only backslashes are swapped; where the separator is already a backslash the path is
            // unchanged.
            return sPath.Replace('\\', Path.DirectorySeparatorChar);
        }

        private static bool Run7z(string sWorkingDir, string sArguments, string[] files)
        {
            // File names go to 7z through a temporary list file passed as @file, which keeps long
            // lists off the command line. The file is created even when it is not passed, and it
            // is deleted in finally.
            string sListFile = Path.GetTempFileName();
            File.WriteAllLines(sListFile, files);
            var info = new ProcessStartInfo("7z", sArguments + (files.Length > 0 ? " \"@" + sListFile + "\"" : ""))
            {
                UseShellExecute = false,
                CreateNoWindow = true,
                RedirectStandardOutput = true,
                WorkingDirectory = sWorkingDir ?? Environment.CurrentDirectory,
            };
            try
            {
                using (Process process = Process.Start(info))
                {
                    // Standard output is read to the end before WaitForExit, so 7z cannot block on
                    // a full output pipe while this process waits for it to exit.
                    process.StandardOutput.ReadToEnd();
                    process.WaitForExit();
                    return process.ExitCode == 0;
                }
            }
            finally
            {
                // The list file is removed whether the run succeeds, fails or throws.
                File.Delete(sListFile);
            }
        }
    }
}
