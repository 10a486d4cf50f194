/*
 * Moves exam content and answer data between client requests and Access databases on disk. Every
 * public method deserializes a JSON ExamDataFilter and builds a database path from a configured
 * base folder plus filter values (DIRADD, ExamNo, ID). IsInsideFolder then checks that the
 * resolved path stays under that base. The method opens a connection with a password looked up by
 * ItemClassNo and hands it to MDBProcess for the actual reads or writes. Readers return null when
 * the path is rejected or the file is absent. The answer uploaders first create a per-examinee
 * answer database by copying a blank ANS.MDB.
 */
using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.IO;
using System.Runtime.CompilerServices;

using ObraBex;
using ObraBex.Model;
using ObraBex.Filter;

using System.Web.Script.Serialization;
using ObraBex.TTSModel;

namespace MideVik
{
    public class ExamDataService
    {
        /// <summary>
        /// 取得CSF坎試卷
        /// </summary>
        /// <param name="sQuery"></param>
        /// <returns></returns>
        public static List<CSFAP> GetCSFAP(string sQuery)
        {
            // Stays null when the path check or the existence check fails, so callers must handle
            // null as well as a list.
            List<CSFAP> belvifenAP = null;
            // Raising MaxJsonLength lifts the serializer's default size limit, so large filter
            // payloads still deserialize.
            var filter = new JavaScriptSerializer { MaxJsonLength = Int32.MaxValue }.Deserialize<ExamDataFilter>(sQuery);

            var DataFolder = ObraBex.Common.GetExamSetting("ExamMang", "DataFolder", @"C:\ExamMang.belvifen\DATA\");
            if (DataFolder.EndsWith(@"\") == false)
                DataFolder = DataFolder + @"\";

            // For example, DIRADD "01" gives DataFolder + EXAMCENTER.BELVIFEN01\EXAM\EXAM.MDB.
            var sAccess = DataFolder + @"EXAMCENTER.BELVIFEN" + filter.DIRADD + @"\EXAM\EXAM.MDB";
            // The folder check runs first. A DIRADD whose ..\ segments resolve outside DataFolder
            // returns null without touching the file system.
            if (IsInsideFolder(DataFolder, sAccess) && System.IO.File.Exists(sAccess))
            {
                // The MDB password is looked up per item class, under the key MDBPassword.
                var sPassword = ObraBex.Common.GetExamSetting(filter.ItemClassNo, "MDBPassword", "");                
                using (OleDbConnection conn = CommonFunction.GetDbConnection(sAccess, sPassword))
                {
                    belvifenAP = MDBProcess.GetCSFAPData(conn);
                }
            }
            return belvifenAP;
        }
        /// <summary>
        /// 取得CSF坎試選擇題
        /// </summary>
        /// <param name="sQuery"></param>
        /// <returns></returns>
        public static List<CSFSEL> GetCSFSEL(string sQuery)
        {
            List<CSFSEL> belvifenSEL = null;
            var filter = new JavaScriptSerializer { MaxJsonLength = Int32.MaxValue }.Deserialize<ExamDataFilter>(sQuery);

            var DataFolder = ObraBex.Common.GetExamSetting("ExamMang", "DataFolder", @"C:\ExamMang.belvifen\DATA\");
            if (DataFolder.EndsWith(@"\") == false)
                DataFolder = DataFolder + @"\";

            // Same path layout and checks as GetCSFAP; only the MDBProcess reader differs.
            var sAccess = DataFolder + @"EXAMCENTER.BELVIFEN" + filter.DIRADD + @"\EXAM\EXAM.MDB";
            if (IsInsideFolder(DataFolder, sAccess) && System.IO.File.Exists(sAccess))
            {
                var sPassword = ObraBex.Common.GetExamSetting(filter.ItemClassNo, "MDBPassword", "");
                using (OleDbConnection conn = CommonFunction.GetDbConnection(sAccess, sPassword))
                {
                    belvifenSEL = MDBProcess.GetCSFSELData(conn);
                }
            }
            return belvifenSEL;
        }
        /// <summary>
        /// 取得SCR作答資料(申論題)
        /// </summary>
        /// <param name="sQuery"></param>
        /// <returns></returns>
        public static List<APANS> GetSCRAPANS(string sQuery)
        {
            List<APANS> aPANS = null;
            var filter = new JavaScriptSerializer { MaxJsonLength = Int32.MaxValue }.Deserialize<ExamDataFilter>(sQuery);

            var SCRCenterFolder = ObraBex.Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\");
            if (SCRCenterFolder.EndsWith(@"\") == false)
                SCRCenterFolder = SCRCenterFolder + @"\";

            // For example, ExamNo "A1" and ID "X" give SCRCenterFolder + TestResult\A1\ANSX.MDB.
            // The file is named by the ID exactly as the filter sends it.
            var sAccess = SCRCenterFolder + @"TestResult\" + filter.ExamNo + @"\ANS" + filter.ID + ".MDB";
            // The base for the check is the TestResult folder, not SCRCenterFolder, so ExamNo or
            // ID cannot reach sibling folders of TestResult.
            if (IsInsideFolder(SCRCenterFolder + @"TestResult\", sAccess) && System.IO.File.Exists(sAccess))
            {
                var sPassword = ObraBex.Common.GetExamSetting(filter.ItemClassNo, "MDBPassword", "");
                using (OleDbConnection conn = CommonFunction.GetDbConnection(sAccess, sPassword))
                {
                    // The file name uses the ID as sent, but MDBProcess receives the encrypted ID
                    // (true selects encryption), which it uses together with ExamNo.
                    aPANS = MDBProcess.GetAPANSData(conn, CommonFunction.DoEnDecrypt(filter.ID, true), filter.ExamNo);
                }
            }
            return aPANS;
        }
        /// <summary>
        /// 取得SCR作答資料(選擇題)
        /// </summary>
        /// <param name="sQuery"></param>
        /// <returns></returns>
        public static List<SELANS> GetSCRSELANS(string sQuery)
        {
            List<SELANS> sELANS = null;
            var filter = new JavaScriptSerializer { MaxJsonLength = Int32.MaxValue }.Deserialize<ExamDataFilter>(sQuery);

            var SCRCenterFolder = ObraBex.Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\");
            if (SCRCenterFolder.EndsWith(@"\") == false)
                SCRCenterFolder = SCRCenterFolder + @"\";

            var sAccess = SCRCenterFolder + @"TestResult\" + filter.ExamNo + @"\ANS" + filter.ID + ".MDB";
            // Same path and checks as GetSCRAPANS, so both readers open the same per-examinee
            // file.
            if (IsInsideFolder(SCRCenterFolder + @"TestResult\", sAccess) && System.IO.File.Exists(sAccess))
            {
                var sPassword = ObraBex.Common.GetExamSetting(filter.ItemClassNo, "MDBPassword", "");
                using (OleDbConnection conn = CommonFunction.GetDbConnection(sAccess, sPassword))
                {
                    // As in GetSCRAPANS, the reader receives the encrypted ID.
                    sELANS = MDBProcess.GetSELANSData(conn, CommonFunction.DoEnDecrypt(filter.ID, true), filter.ExamNo);
                }
            }
            return sELANS;
        }
        /// <summary>
        /// 上傳SCR作答資料(申論題)
        /// </summary>
        /// <param name="oInputFilter"></param>
        public static void UploadSCRAPANS(object oInputFilter)
        {
            //參數：
            var filter = new JavaScriptSerializer { MaxJsonLength = Int32.MaxValue }.Deserialize<ExamDataFilter>(oInputFilter.ToString());

            //SCR 作答空白庫
            var SCRCenterFolder = ObraBex.Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\");
            if (SCRCenterFolder.EndsWith(@"\") == false)
                SCRCenterFolder = SCRCenterFolder + @"\";

            // Built exactly as in the readers, so an upload and a later read reach the same file.
            var sAccessANS = SCRCenterFolder + @"TestResult\" + filter.ExamNo + @"\ANS" + filter.ID + ".MDB";
            // Unlike the readers, a path outside TestResult throws instead of being skipped.
            if (IsInsideFolder(SCRCenterFolder + @"TestResult\", sAccessANS) == false)
                throw new Exception("Invalid answer database path.");
            // Only the first upload for an examinee creates the file; later uploads write into the
            // existing one. The exam-number folder is created before the copy because File.Copy
            // needs the target directory to exist. The overwrite flag only matters if the file
            // appears between the check and the copy.
            if (System.IO.File.Exists(sAccessANS) == false)
            {
                //密埋資料夾
                var DataFolder = ObraBex.Common.GetExamSetting("ExamMang", "DataFolder", @"C:\ExamMang.belvifen\DATA\");
                if (DataFolder.EndsWith(@"\") == false)
                    DataFolder = DataFolder + @"\";

                //Access 資料庫
                var sAccessSrc = DataFolder + @"EXAMCENTER.BELVIFEN" + filter.DIRADD + @"\ANS\ANS.MDB";
                // Checked before any directory is created or any file is copied, so a rejected
                // DIRADD leaves nothing behind.
                if (IsInsideFolder(DataFolder, sAccessSrc) == false)
                    throw new Exception("Invalid source database path.");

                //建立以考號為名的資料夾
                if (System.IO.Directory.Exists(SCRCenterFolder + @"TestResult\" + filter.ExamNo + @"\") == false)
                    System.IO.Directory.CreateDirectory(SCRCenterFolder + @"TestResult\" + filter.ExamNo + @"\");

                //複製資料庫
                System.IO.File.Copy(sAccessSrc, sAccessANS, true);
            }

            // Connects to the answer file, whether it was just copied or already existed.
            var sPassword = ObraBex.Common.GetExamSetting(filter.ItemClassNo, "MDBPassword", "");
            using (OleDbConnection conn = CommonFunction.GetDbConnection(sAccessANS, sPassword))
            {
                // Only the uploaded essay rows are passed; no ID is given to the writer here.
                MDBProcess.WriteSCRAPANS(conn, filter.uploadAPANS);
            }
        }
        /// <summary>
        /// 上傳SCR作答資料(選擇題)
        /// </summary>
        /// <param name="oInputFilter"></param>
        public static void UploadSCRSELANS(object oInputFilter)
        {
            //參數：
            var filter = new JavaScriptSerializer { MaxJsonLength = Int32.MaxValue }.Deserialize<ExamDataFilter>(oInputFilter.ToString());

            //SCR 作答空白庫
            var SCRCenterFolder = ObraBex.Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\");
            if (SCRCenterFolder.EndsWith(@"\") == false)
                SCRCenterFolder = SCRCenterFolder + @"\";

            // Same path and guard as UploadSCRAPANS, so essay and selection answers go into one
            // file per examinee.
            var sAccessANS = SCRCenterFolder + @"TestResult\" + filter.ExamNo + @"\ANS" + filter.ID + ".MDB";
            if (IsInsideFolder(SCRCenterFolder + @"TestResult\", sAccessANS) == false)
                throw new Exception("Invalid answer database path.");
            // Creates the file from the same blank ANS.MDB template when it does not exist yet.
            if (System.IO.File.Exists(sAccessANS) == false)
            {
                //密埋資料夾
                var DataFolder = ObraBex.Common.GetExamSetting("ExamMang", "DataFolder", @"C:\ExamMang.belvifen\DATA\");
                if (DataFolder.EndsWith(@"\") == false)
                    DataFolder = DataFolder + @"\";

                //Access 資料庫
                var sAccessSrc = DataFolder + @"EXAMCENTER.BELVIFEN" + filter.DIRADD + @"\ANS\ANS.MDB";
                if (IsInsideFolder(DataFolder, sAccessSrc) == false)
                    throw new Exception("Invalid source database path.");

                //建立以考號為名的資料夾
                if (System.IO.Directory.Exists(SCRCenterFolder + @"TestResult\" + filter.ExamNo + @"\") == false)
                    System.IO.Directory.CreateDirectory(SCRCenterFolder + @"TestResult\" + filter.ExamNo + @"\");

                //複製資料庫
                System.IO.File.Copy(sAccessSrc, sAccessANS, true);
            }

            var sPassword = ObraBex.Common.GetExamSetting(filter.ItemClassNo, "MDBPassword", "");
            using (OleDbConnection conn = CommonFunction.GetDbConnection(sAccessANS, sPassword))
            {
                // Writes the selection-answer rows from filter.uploadSELANS.
                MDBProcess.WriteSCRSELANS(conn, filter.uploadSELANS);
            }
        }
        /// <summary>
        /// 上傳SCR作答資料(測驗成績記錄)
        /// </summary>
        /// <param name="oInputFilter"></param>
        public static void UploadSCRSCORE(object oInputFilter)
        {
            //參數：
            var filter = new JavaScriptSerializer { MaxJsonLength = Int32.MaxValue }.Deserialize<ExamDataFilter>(oInputFilter.ToString());

            //SCR 作答空白庫
            var SCRCenterFolder = ObraBex.Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\");
            if (SCRCenterFolder.EndsWith(@"\") == false)
                SCRCenterFolder = SCRCenterFolder + @"\";

            // Same answer-file path as the other SCR methods.
            var sAccessANS = SCRCenterFolder + @"TestResult\" + filter.ExamNo + @"\ANS" + filter.ID + ".MDB";
            // This method never creates the file. If no answer upload has created it yet, the
            // score is silently dropped and no error is raised.
            if (IsInsideFolder(SCRCenterFolder + @"TestResult\", sAccessANS) && System.IO.File.Exists(sAccessANS))
            {
                var sPassword = ObraBex.Common.GetExamSetting(filter.ItemClassNo, "MDBPassword", "");
                using (OleDbConnection conn = CommonFunction.GetDbConnection(sAccessANS, sPassword))
                {
                    // The score rows come from filter.uploadSCORE.
                    MDBProcess.WriteSCRSCORE(conn, filter.uploadSCORE);
                }
            }
        }
        /// <summary>
        /// 檢查路徑是否位於指定資料夾內
        /// </summary>
        /// <param name="baseFolder"></param>
        /// <param name="path"></param>
        /// <returns></returns>
        private static bool IsInsideFolder(string baseFolder, string path)
        {
            // GetFullPath resolves ..\ segments before the comparison. For example, base
            // C:\SCRCenter\TestResult\ and path C:\SCRCenter\TestResult\..\x.MDB resolve to
            // C:\SCRCenter\x.MDB, so the check returns false.
            string sBase = Path.GetFullPath(baseFolder);
            // The trailing separator stops a sibling such as C:\SCRCenter\TestResult2\ from
            // passing as a prefix match of C:\SCRCenter\TestResult.
            if (sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) == false)
                sBase = sBase + Path.DirectorySeparatorChar;
            // The comparison ignores case because Windows paths are case-insensitive.
            return Path.GetFullPath(path).StartsWith(sBase, StringComparison.OrdinalIgnoreCase);
        }
    }
}
