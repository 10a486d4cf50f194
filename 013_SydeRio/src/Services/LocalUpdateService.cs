/*
 * Decides whether update packages are waiting for a client, packs them into one 7z archive for
 * download, and records per-client, per-day markers after installation. The public methods resolve
 * the same data folder through Common.GetExamSetting and add a trailing backslash when it is
 * missing. That way the UPDATE, UPDATEService and UpdateLog subfolders and UPDATE.7z can be
 * reached by plain string concatenation. NeedUpdate and SaveUpdatedLog share GetUpdateLogFile, so
 * a marker saved today stops updates being reported for that client until the server date changes.
 */
using ObraBex;
using System;
using System.IO;
using System.Web;

namespace SydeRio.Services
{
    public class LocalUpdateService
    {
        /// <summary>
        /// Returns true when either update folder holds pending files. With a non-empty client
        /// name, a marker file for today makes the result false.
        /// </summary>
        public static bool NeedUpdate(string sClientName)
        {
            bool x = false;
            string sFilePath = Common.GetExamSetting("ExamMang", "DataFolder", @"C:\ExamMang.belvifen\DATA\");
            if (!sFilePath.EndsWith("\\"))
            {
                sFilePath = sFilePath + "\\";
            }
            // An empty name (the manual check) skips markers entirely.
            if (sClientName == "")
            {
                string sTemp = sFilePath + @"UPDATE\";
                if (Directory.Exists(sTemp))
                {
                    // Files in UPDATE are counted recursively, and a single BELVIFENExam.ini at
                    // the top level counts as nothing pending. For example, that file alone gives
                    // false. That file plus one more file (2 in total), or any single other file,
                    // gives true.
                    if (Directory.GetFiles(sTemp, "*.*", SearchOption.AllDirectories).Length != 0)
                    {
                        //檔案大於1，或雖為１，但為非CSFExam.ini時, 則為未下傳完成OR失敗
                        if (Directory.GetFiles(sTemp, "*.*", SearchOption.AllDirectories).Length != 1 || !File.Exists(sTemp + "BELVIFENExam.ini"))
                        {
                            x = true;
                        }
                    }
                }
                sTemp = sFilePath + @"UPDATEService\";
                if (Directory.Exists(sTemp))
                {
                    // UPDATEService is checked by top-level files only. Files that sit only in its
                    // subfolders don't trigger an update here, even though GetUpdateFilePath
                    // counts them recursively.
                    if (Directory.GetFiles(sTemp).Length != 0)
                    {
                        x = true;
                    }
                }
            }
            else
            {
                // The marker path is computed before any folder check, so an invalid client name
                // throws even when neither update folder exists.
                string sLogFile = GetUpdateLogFile(sFilePath, sClientName);
                string sTemp = sFilePath + @"UPDATE\";
                if (Directory.Exists(sTemp))
                {
                    if (!File.Exists(sLogFile))
                    {
                        if (Directory.GetFiles(sTemp, "*.*", SearchOption.AllDirectories).Length != 0)
                        {
                            //檔案大於1，或雖為１，但為非CSFExam.ini時, 則為未下傳完成OR失敗
                            if (Directory.GetFiles(sTemp, "*.*", SearchOption.AllDirectories).Length != 1 || !File.Exists(sTemp + "BELVIFENExam.ini"))
                            {
                                x = true;
                            }
                        }
                    }
                }
                sTemp = sFilePath + @"UPDATEService\";
                if (Directory.Exists(sTemp))
                {
                    // Same marker rule as for UPDATE: once today's marker exists, files in
                    // UPDATEService no longer set x.
                    if (!File.Exists(sLogFile))
                    {
                        if (Directory.GetFiles(sTemp).Length != 0)
                        {
                            x = true;
                        }
                    }
                }
            }
            return x;
        }
        /// <summary>
        /// Returns the archive path, building the archive from the update folders when it doesn't
        /// exist. An empty string means there was nothing to pack.
        /// </summary>
        public static string GetUpdateFilePath()
        {
            string sOutput = "";
            string sFilePath = Common.GetExamSetting("ExamMang", "DataFolder", @"C:\ExamMang.belvifen\DATA\");
            if (!sFilePath.EndsWith("\\"))
            {
                sFilePath = sFilePath + "\\";
            }
            string sZipFilePath = sFilePath + @"UPDATE.7z";
            // An existing UPDATE.7z is reused as it is, so changes to the folders made after it
            // was built aren't packed while it remains.
            if (!File.Exists(sZipFilePath))
            {
                string sTemp = sFilePath + @"UPDATE\";
                if (Directory.Exists(sTemp))
                {
                    // UPDATE counts as having content when it has any subfolder, even an empty
                    // one, or any file at any depth.
                    if (Directory.GetDirectories(sTemp).Length != 0 || Directory.GetFiles(sTemp, "*.*", SearchOption.AllDirectories).Length != 0)
                    {
                        Common.DoCompress(sZipFilePath, sFilePath + @"UPDATE\", "", 3, true);
                        sOutput = sZipFilePath;
                    }
                }
                sTemp = sFilePath + @"UPDATEService\";
                if (Directory.Exists(sTemp))
                {
                    if (Directory.GetFiles(sTemp, "*.*", SearchOption.AllDirectories).Length != 0)
                    {
                        // Both folders are compressed to the same sZipFilePath, and sOutput is set
                        // if either one had content.
                        Common.DoCompress(sZipFilePath, sFilePath + @"UPDATEService\", "", 3, true);
                        sOutput = sZipFilePath;
                    }
                }
            }
            else
            {
                sOutput = sZipFilePath;
            }
            return sOutput;
        }
        public static void SaveUpdatedLog(object oInputFilter)
        {
            System.Web.Script.Serialization.JavaScriptSerializer ser = new System.Web.Script.Serialization.JavaScriptSerializer();
            // Raising MaxJsonLength to int.MaxValue stops large bodies being rejected by the
            // serializer's default length limit.
            ser.MaxJsonLength = int.MaxValue;
            // The body's text form is parsed as JSON with a Message property that holds the client
            // name.
            clsMessage oClsMessage = ser.Deserialize<clsMessage>(oInputFilter.ToString());
            string sClientName = oClsMessage.Message;
            string sFilePath = Common.GetExamSetting("ExamMang", "DataFolder", @"C:\ExamMang.belvifen\DATA\");
            if (!sFilePath.EndsWith("\\"))
            {
                sFilePath = sFilePath + "\\";
            }
            // The folder is created first because File.Create does not create missing directories.
            if (!Directory.Exists(sFilePath + @"UpdateLog\"))
            {
                Directory.CreateDirectory(sFilePath + @"UpdateLog\");
            }
            string sLogFile = GetUpdateLogFile(sFilePath, sClientName);
            // The marker is created empty and closed at once, because only its existence matters.
            // An existing marker is simply truncated.
            using (File.Create(sLogFile))
            {
            }
        }

        private static string GetUpdateLogFile(string sFilePath, string sClientName)
        {
            string sLogFolder = Path.GetFullPath(sFilePath + @"UpdateLog\");
            // DateTime.Now ties the marker to the server's local date, so NeedUpdate ignores a
            // marker from an earlier day.
            string sLogFile = Path.GetFullPath(sLogFolder + DateTime.Now.ToString("yyyyMMdd") + "_" + sClientName);
            // Normalizing both paths and comparing the file's parent to the log folder rejects
            // names that leave it. For example, PC01 resolves directly inside UpdateLog and
            // passes. a\b puts the file one level deeper, so the parent no longer matches and an
            // ArgumentException is thrown.
            if (!string.Equals(Path.GetDirectoryName(sLogFile), sLogFolder.TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase))
            {
                throw new ArgumentException("Invalid client name.");
            }
            return sLogFile;
        }

        /// <summary>
        /// Shape of the JSON body received by FilesUpdated; Message carries the client name.
        /// </summary>
        private class clsMessage
        {
            public string Message { get; set; }
        }
    }
}
