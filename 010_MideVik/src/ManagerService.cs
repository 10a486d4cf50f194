/*
 * Runs the exam manager's database work on Examinee.mdb through OleDb, using Dapper for row
 * mapping. Each public method opens its own connection through CommonFunction.GetDbConnection or
 * hands one to an MDBProcess routine through Open, and the private Execute helpers bind values by
 * position to '?' marks. Examinee IDs, names, card numbers and passwords are stored encrypted, so
 * rows are matched on the encrypted ID from Key, and reads decrypt only when asked. Aggregation
 * finds answer databases of finished examinees under the SCRCenter TestResult folder, copies their
 * answers and scores in, and marks them done.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using System.Text;
using Dapper;
using ObraBex.Model;

namespace MideVik
{
    /// <summary>
    /// 考場管理端的資料庫作業
    /// </summary>
    public class ManagerService
    {
        /// <summary>
        /// 更新考生端連線檢測紀錄(log_ClientCheck)的狀態
        /// </summary>
        /// <param name="sIPAddress">考生端 IP</param>
        /// <param name="mStatus">0：檔案傳送成功 -1：傳送失敗</param>
        public static void UpdateStatus_logClientCheck(string sIPAddress, int mStatus)
        {
            using (OleDbConnection conn = CommonFunction.GetDbConnection())
            using (OleDbCommand oCmd = new OleDbCommand("update log_ClientCheck set [UseStatus]=? where [IPAddress]=?", conn))
            {
                // OleDb binds parameters by position, not by name, so values are added in the
                // order of the ? marks: the status first, then the IP.
                oCmd.Parameters.AddWithValue("?", mStatus);
                // A null IP is sent as an empty string, which matches only rows whose IPAddress is
                // empty.
                oCmd.Parameters.AddWithValue("?", sIPAddress ?? "");
                oCmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// 移除考生端的連線檢測紀錄
        /// </summary>
        public static void ClearlogClientCheck(string RealPCName, string IPAddress)
        {
            // Both the PC name and the IP must match, so a machine that changed either one keeps
            // its old row.
            Execute("delete from log_ClientCheck where [PCName]=? and [IPAddress]=?", RealPCName, IPAddress);
        }

        /// <summary>
        /// 將考生端的環境檢測檔寫入 log_ClientCheck：第一行為作業系統版本，其餘為 Office 版本
        /// </summary>
        /// <param name="CheckLog">檢測檔路徑</param>
        public static void WritelogClientCheck(string CheckLog, string RealPCName, string IPAddress)
        {
            // The check file is read in the system's default code page. Its first line becomes the
            // OS version, and the remaining lines, joined with newlines, become the Office
            // version; an empty file gives two empty strings.
            string[] lines = File.ReadAllLines(CheckLog, Encoding.Default);
            string sOSVersion = lines.FirstOrDefault() ?? "";
            string sOfficeVersion = string.Join(Environment.NewLine, lines.Skip(1));
            // The update runs first and the insert only when no row changed, so a repeated check
            // refreshes the existing row instead of adding another.
            if (Execute("update log_ClientCheck set [OSVersion]=?, [OfficeVersion]=? where [PCName]=? and [IPAddress]=?", sOSVersion, sOfficeVersion, RealPCName, IPAddress) == 0)
                Execute("insert into log_ClientCheck([PCName], [IPAddress], [OSVersion], [OfficeVersion]) values(?,?,?,?)", RealPCName, IPAddress, sOSVersion, sOfficeVersion);
        }

        public static IEnumerable<ClientCheck> GetClientCheck()
        {
            // The list is materialised with ToList before the connection is disposed.
            using (OleDbConnection conn = CommonFunction.GetDbConnection())
                return conn.Query<ClientCheck>("select PCName, IPAddress, OSVersion, OfficeVersion, UseStatus from log_ClientCheck order by IPAddress").ToList();
        }

        public static void SetLoginAvailable(bool bLoginAvailable)
        {
            // Open wraps the MDBProcess call in a connection that is disposed when the call
            // returns.
            Open(conn => MDBProcess.SetLoginAvailable(conn, bLoginAvailable));
        }

        public static void CheckDBField()
        {
            Open(MDBProcess.CheckDBField);
        }

        /// <summary>
        /// 變更考試員密碼(所有考生資料列的 CARDPASS)
        /// </summary>
        public static void UpdateCARDPASS(string sCARDPASS)
        {
            // The new password is encrypted before it is stored, and it goes into every Examinee
            // row.
            Execute("update Examinee set CARDPASS=?", CommonFunction.DoEnDecrypt(sCARDPASS, true));
        }

        public static void UpdateExamDate(string sExamDate)
        {
            Execute("update Examinee set EXAMDATE=?", sExamDate);
        }

        public static bool IsDBExists()
        {
            // The data folder comes from the ExamMang setting with a trailing backslash ensured,
            // so "D:\Data" and "D:\Data\" both lead to D:\Data\Examinee.mdb.
            return File.Exists(Folder("DataFolder", @"C:\ExamMang.belvifen\DATA\") + "Examinee.mdb");
        }

        /// <summary>
        /// 所有考生資料；mTestVersion = 1 時 ID、姓名、卡號、密碼解為明文，ID_ENC / NAME_ENC 保留密文
        /// </summary>
        public static IEnumerable<Examinee> GetExaminees(int mTestVersion)
        {
            List<Examinee> examinees;
            using (OleDbConnection conn = CommonFunction.GetDbConnection())
                examinees = conn.Query<Examinee>("select *, ClientStatus as M_ClientStatus, ISExistsAggregation as M_AggregationStatus, " +
                    "ISExistsAnswerFiles as M_ANSFileStatus, ISExistsScoreReport as M_ScorePaperStatus from Examinee order by BGNTIME, CLASSROOMNO, SEATNO").ToList();
            foreach (Examinee o in examinees)
            {
                // The stored encrypted ID and name are saved in ID_ENC and NAME_ENC before
                // decryption, so later updates can still match rows through Key.
                o.ID_ENC = o.ID;
                o.NAME_ENC = o.NAME;
                // With any mTestVersion other than 1, every field stays as stored.
                if (mTestVersion != 1)
                    continue;
                o.ID = CommonFunction.DoEnDecrypt(o.ID, false);
                o.NAME = CommonFunction.DoEnDecrypt(o.NAME, false);
                o.CARDID = CommonFunction.DoEnDecrypt(o.CARDID, false);
                o.CARDPASS = CommonFunction.DoEnDecrypt(o.CARDPASS, false);
                o.SOURCEDATA = CommonFunction.DoEnDecrypt(o.SOURCEDATA, false);
            }
            return examinees;
        }

        /// <summary>
        /// 考試員(考場、考試日期、卡號、密碼)
        /// </summary>
        public static IEnumerable<ExamWorker> GetExamWorkers()
        {
            List<ExamWorker> workers;
            using (OleDbConnection conn = CommonFunction.GetDbConnection())
                workers = conn.Query<ExamWorker>("select distinct EXAMDATE as ExamDate, EXAMPLCNAME, EXAMPLCNO, CARDID, CARDPASS from Examinee").ToList();
            foreach (ExamWorker o in workers)
            {
                o.CARDID = CommonFunction.DoEnDecrypt(o.CARDID, false);
                o.CARDPASS = CommonFunction.DoEnDecrypt(o.CARDPASS, false);
            }
            return workers;
        }

        /// <summary>
        /// 清除考生的登入紀錄，使其可再次登入
        /// </summary>
        public static void ClearLogin(object oFilter)
        {
            // List accepts one Examinee or a sequence of them, and each examinee is updated with
            // its own statement.
            foreach (Examinee o in List(oFilter))
                Execute("update Examinee set ISExaming=0, LoginTime='', IsSecondLogin='' where EXAMNO=? and [ID]=?", o.EXAMNO, Key(o));
        }

        public static void UpdateSkillAutoScore(object oFilter)
        {
            foreach (Examinee o in List(oFilter))
                Execute("update Examinee set SkillAutoScore=? where EXAMNO=? and [ID]=?", o.SkillAutoScore, o.EXAMNO, Key(o));
        }

        public static void UpdateExamTime(object oFilter)
        {
            // All four time fields are written together from the passed objects, so fields that
            // did not change must still hold their current values.
            foreach (Examinee o in List(oFilter))
                Execute("update Examinee set BGNTIME=?, ENDTIME=?, COURSETIME=?, SKILLTIME=? where EXAMNO=? and [ID]=?",
                    o.BGNTIME, o.ENDTIME, o.COURSETIME, o.SKILLTIME, o.EXAMNO, Key(o));
        }

        /// <summary>
        /// 重新測驗：清除考生的登入、狀態、時間與成績，並移除其作答與成績紀錄
        /// </summary>
        public static void ReTest(Examinee examinee, string sShowScoreOnline)
        {
            // The encrypted ID is computed once and used for the Examinee row, the three answer
            // tables and SCORE alike.
            string sID = Key(examinee);
            using (OleDbConnection conn = CommonFunction.GetDbConnection())
            {
                // The statements share one connection and run in order: first the Examinee row is
                // reset, then its answers are deleted, then its scores.
                Execute(conn, "update Examinee set ISExaming=0, LoginTime='', LogoutTime='', IsSecondLogin='', ClientStatus=0, CourseScore=0, SkillScore=0, " +
                    "CourseSPENDTIME=0, SPENDTIME=0, ISExistsAggregation='' where EXAMNO=? and [ID]=?", examinee.EXAMNO, sID);
                foreach (string sTable in new[] { "SELANS", "APANS", "OAANS" })
                    Execute(conn, "delete from " + sTable + " where EXAMNO=? and [ID]=?", examinee.EXAMNO, sID);
                // SCORE identifies examinees by examno and cardid, and cardid holds the encrypted
                // ID here, as in GetScoreDetail.
                Execute(conn, "delete from SCORE where examno=? and cardid=?", examinee.EXAMNO, sID);
            }
        }

        /// <summary>
        /// 以考生的 M_ClientStatus 更新其狀態
        /// </summary>
        public static void RefreshStatus(object oFilter)
        {
            // M_ClientStatus is the status held in memory; it is written into ClientStatus for
            // each examinee.
            foreach (Examinee o in List(oFilter))
                Execute("update Examinee set ClientStatus=? where EXAMNO=? and [ID]=?", o.M_ClientStatus, o.EXAMNO, Key(o));
        }

        /// <summary>
        /// 新增考生(frmExaminee)；ID、姓名、卡號、密碼、SOURCEDATA 加密保存
        /// </summary>
        public static void AddExaminee(object oFilter)
        {
            // oFilter must be a single Examinee; the cast throws for a list.
            Examinee o = (Examinee)oFilter;
            // Values follow the column list in order, because OleDb binds by position. The ID goes
            // in through Key, and the name, card ID, card password and SOURCEDATA are encrypted
            // before they are stored.
            Execute("insert into Examinee(EXAMPLCNO, EXAMPLCNAME, EXAMNO, ITEMNO, ITEMNAME, ITEMCLASSNAME, SUBNAME, SUBJECTNAME, APNAME, EXAMCLASSNAME, " +
                "CLASSROOMNO, CLASSROOMNAME, CLASSNAME, SEATNO, [ID], [NAME], [PASSWORD], EXAMDATE, DIRADD, FileRouteAdd, MODEL, COURSENUM, SKILLNUM, " +
                "COURSEDIS, SKILLDIS, BGNTIME, ENDTIME, COURSETIME, SKILLTIME, ISABSET, CARDID, CARDPASS, REMARK1, REMARK2, REMARK3, REMARK4, REMARK5, " +
                "REMARK6, REMARK7, REMARK8, REMARK9, AutoScore, SkillAutoScore, UPDATESTATUS, SOURCEDATA, SubjectNo, StudentID, CEntryName) " +
                "values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)",
                o.EXAMPLCNO, o.EXAMPLCNAME, o.EXAMNO, o.ITEMNO, o.ITEMNAME, o.ITEMCLASSNAME, o.SUBNAME, o.SUBJECTNAME, o.APNAME, o.EXAMCLASSNAME,
                o.CLASSROOMNO, o.CLASSROOMNAME, o.CLASSNAME, o.SEATNO, Key(o), CommonFunction.DoEnDecrypt(o.NAME, true), o.PASSWORD, o.EXAMDATE, o.DIRADD,
                o.FileRouteAdd, o.MODEL, o.COURSENUM, o.SKILLNUM, o.COURSEDIS, o.SKILLDIS, o.BGNTIME, o.ENDTIME, o.COURSETIME, o.SKILLTIME, o.ISABSET,
                CommonFunction.DoEnDecrypt(o.CARDID, true), CommonFunction.DoEnDecrypt(o.CARDPASS, true), o.REMARK1, o.REMARK2, o.REMARK3, o.REMARK4,
                o.REMARK5, o.REMARK6, o.REMARK7, o.REMARK8, o.REMARK9, o.AutoScore, o.SkillAutoScore, o.UPDATESTATUS,
                CommonFunction.DoEnDecrypt(o.SOURCEDATA, true), o.SubjectNo, o.StudentID, o.CEntryName);
        }

        /// <summary>
        /// 修改考生(frmExaminee 傳入 { 原資料, 新資料 })：新舊值記入 ModifyLog，再更新考生資料
        /// </summary>
        public static void UpdateExaminee(object oFilter)
        {
            // oFilter must be a List holding the original examinee at index 0 and the edited one
            // at index 1.
            List<Examinee> list = (List<Examinee>)oFilter;
            Examinee o = list[0], n = list[1];
            // The paper number is the text after the last backslash of DIRADD, trimmed: "A\B\P01 "
            // gives "P01".
            Func<Examinee, string> paperNo = (e) => e.DIRADD.Substring(e.DIRADD.LastIndexOf(@"\") + 1).Trim();
            using (OleDbConnection conn = CommonFunction.GetDbConnection())
            {
                // The log row is written before the update, with old values first and new values
                // in the N_ columns; ModifyTime comes from the database's Now().
                Execute(conn, "insert into ModifyLog([ID], [Name], SubName, ExamNo, BgnTime, EndTime, CourseTime, SkillTime, ExamPlaceNo, ClassRoomName, " +
                    "ExamPaperNo, SkillAutoScore, ISABSET, N_ID, N_Name, N_SubName, N_ExamNo, N_BgnTime, N_EndTime, N_CourseTime, N_SkillTime, " +
                    "N_ClassRoomName, N_ExamPaperNo, N_SkillAutoScore, N_ISABSET, ModifyTime, UpdateStatus) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,Now(),?)",
                    o.ID, o.NAME, o.SUBNAME, o.EXAMNO, o.BGNTIME, o.ENDTIME, o.COURSETIME.ToString(), o.SKILLTIME.ToString(), o.EXAMPLCNO, o.CLASSROOMNAME,
                    paperNo(o), o.SkillAutoScore, o.ISABSET, n.ID, n.NAME, n.SUBNAME, n.EXAMNO, n.BGNTIME, n.ENDTIME, n.COURSETIME.ToString(),
                    n.SKILLTIME.ToString(), n.CLASSROOMNAME, paperNo(n), n.SkillAutoScore, n.ISABSET, n.UPDATESTATUS);
                // The row is found by the original exam number and the original encrypted ID, so
                // changing either still updates the old row. The new ID goes in through Key and
                // the new name is encrypted.
                Execute(conn, "update Examinee set [ID]=?, [NAME]=?, ISABSET=?, SUBNAME=?, EXAMNO=?, DIRADD=?, FileRouteAdd=?, MODEL=?, COURSENUM=?, " +
                    "SKILLNUM=?, COURSEDIS=?, SKILLDIS=?, SkillAutoScore=?, BGNTIME=?, ENDTIME=?, COURSETIME=?, SKILLTIME=?, CLASSROOMNO=?, CLASSROOMNAME=?, " +
                    "SEATNO=?, UPDATESTATUS=? where EXAMNO=? and [ID]=?",
                    Key(n), CommonFunction.DoEnDecrypt(n.NAME, true), n.ISABSET, n.SUBNAME, n.EXAMNO, n.DIRADD, n.FileRouteAdd, n.MODEL, n.COURSENUM,
                    n.SKILLNUM, n.COURSEDIS, n.SKILLDIS, n.SkillAutoScore, n.BGNTIME, n.ENDTIME, n.COURSETIME, n.SKILLTIME, n.CLASSROOMNO, n.CLASSROOMNAME,
                    n.SEATNO, n.UPDATESTATUS, o.EXAMNO, Key(o));
            }
        }

        public static void ConvertTestData()
        {
            Open(MDBProcess.ConvertTestData);
        }

        public static void ConvertReleasedData()
        {
            Open(MDBProcess.ConvertReleasedData);
        }

        /// <summary>
        /// 試卷 CSV 加密(bEncode)或解密，以讀入時的編碼寫回原檔(不加 BOM)
        /// </summary>
        public static void ProcessExamPaperCSV(string sCSVFile, bool bEncode)
        {
            // Using Encoding.Default for both the read and the write keeps the file's code page,
            // and WriteAllBytes adds no BOM.
            string sText = File.ReadAllText(sCSVFile, Encoding.Default);
            File.WriteAllBytes(sCSVFile, Encoding.Default.GetBytes(CommonFunction.DoEnDecrypt(sText, bEncode)));
        }

        /// <summary>
        /// 待匯總的考生："ID,EXAMNO"(ID 為密文)：已交卷(ClientStatus=9)、尚未匯總，且 SCRCenter\TestResult 已有其作答資料庫
        /// </summary>
        public static List<string> GetAggregationToDoList()
        {
            // Finished examinees (ClientStatus 9) without an aggregation mark are listed in
            // exam-number and seat order, keeping only those whose answer database file exists.
            // Each entry is "ID,EXAMNO" with the ID still encrypted, ready to pass to
            // AggregateANSScore.
            using (OleDbConnection conn = CommonFunction.GetDbConnection())
                return conn.Query("select [ID], EXAMNO from Examinee where ClientStatus=9 and (ISExistsAggregation is null or ISExistsAggregation='') order by EXAMNO, SEATNO")
                    .Where(r => File.Exists(AnswerDatabase((string)r.ID, (string)r.EXAMNO)))
                    .Select(r => (string)r.ID + "," + (string)r.EXAMNO).ToList();
        }

        /// <summary>
        /// 匯總考生的作答資料庫(SCRCenter\TestResult\考號\ANS身分證號.MDB)至 Examinee.mdb：依 MODEL 匯入學科選擇題(SELANS)、
        /// 術科 OA(OAANS) 或申論(APANS) 作答及成績(SCORE)，寫入學科、術科分數並標記已匯總
        /// </summary>
        /// <param name="ID">考生 ID(密文)</param>
        public static void AggregateANSScore(string ID, string EXAMNO)
        {
            using (OleDbConnection conn = CommonFunction.GetDbConnection())
            {
                // Throws when no examinee matches the encrypted ID and exam number.
                DataRow dr = MDBProcess.GetDataTable(conn, "select MODEL, COURSENUM, SKILLNUM, COURSETIME, SKILLTIME, DIRADD from Examinee where [ID]=? and EXAMNO=?", ID, EXAMNO)
                    .Rows.Cast<DataRow>().FirstOrDefault();
                if (dr == null)
                    throw new Exception("Examinee " + EXAMNO + " cannot be found.");
                string sModel = dr["MODEL"].ToString();
                // The item class number is the first folder of DIRADD once the outer backslashes
                // are trimmed: "\C01\P01\" gives "C01". It names the settings section holding the
                // answer database password.
                string sItemClassNo = dr["DIRADD"].ToString().Trim('\\').Split('\\')[0];
                // The aggregation mark is always set, even when neither branch below adds a score.
                string sSet = "ISExistsAggregation='1'";
                var values = new List<object>();
                using (OleDbConnection ans = CommonFunction.GetDbConnection(AnswerDatabase(ID, EXAMNO), ObraBex.Common.GetExamSetting(sItemClassNo, "MDBPassword", "")))
                {
                    // A second MODEL character of 1 turns on the course part, which also needs a
                    // question count and a time above 0. Substring throws when MODEL has fewer
                    // than two characters.
                    if (sModel.Substring(1, 1) == "1" && Convert.ToInt32(dr["COURSENUM"]) > 0 && Convert.ToInt32(dr["COURSETIME"]) > 0)
                    {
                        MDBProcess.AggregateSELANS(ans, conn, ID, EXAMNO);
                        values.Add(MDBProcess.AggregateSCORE(ans, conn, ID, EXAMNO, Convert.ToInt32(dr["COURSENUM"]), "1"));
                        sSet += ", CourseScore=?";
                    }
                    // A MODEL starting with 2 takes OA answers and scores, and one starting with 3
                    // takes APANS answers; either needs a skill count and skill time above 0. For
                    // example, MODEL "21" aggregates both the course part and OA.
                    if ((sModel.StartsWith("2") || sModel.StartsWith("3")) && Convert.ToInt32(dr["SKILLNUM"]) > 0 && Convert.ToInt32(dr["SKILLTIME"]) > 0)
                    {
                        if (sModel.StartsWith("2"))
                        {
                            MDBProcess.AggregateOAANS(ans, conn, ID, EXAMNO);
                            values.Add(MDBProcess.AggregateSCOREfromOA(ans, conn, ID, EXAMNO, Convert.ToInt32(dr["SKILLNUM"]), "2"));
                        }
                        else
                        {
                            MDBProcess.AggregateAPANS(ans, conn, ID, EXAMNO);
                            values.Add(MDBProcess.AggregateSCORE(ans, conn, ID, EXAMNO, Convert.ToInt32(dr["SKILLNUM"]), "2"));
                        }
                        sSet += ", SkillScore=?";
                    }
                }
                // Score values were added in the same order as their ? marks in sSet, and ID and
                // EXAMNO go last to match the where clause.
                values.Add(ID);
                values.Add(EXAMNO);
                Execute(conn, "update Examinee set " + sSet + " where [ID]=? and EXAMNO=?", values.ToArray());
            }
        }

        /// <summary>
        /// 考生一類(TypeNo 1：學科 2：術科)的逐題成績：[題序, answer, ans, 分數]
        /// </summary>
        public static string[,] GetScoreDetail(string ID, string EXAMNO, string TypeNo)
        {
            DataTable dt;
            using (OleDbConnection conn = CommonFunction.GetDbConnection())
                dt = MDBProcess.GetDataTable(conn, "select serialno, answer, ans, score from SCORE where cardid=? and examno=? and typeno=? order by serialno", ID, EXAMNO, TypeNo);
            // Each SCORE row becomes one array row holding the serial number, answer, ans and
            // score as trimmed text; no rows give a 0 x 4 array.
            string[,] ret = new string[dt.Rows.Count, 4];
            for (int j = 0; j < dt.Rows.Count; j++)
                for (int k = 0; k < 4; k++)
                    ret[j, k] = dt.Rows[j][k].ToString().Trim();
            return ret;
        }

        public static DataTable GetALLScore()
        {
            return Open(MDBProcess.GetAllScore);
        }

        public static DataTable GetAllSELANS()
        {
            return Open(MDBProcess.GetAllSELANS);
        }

        public static DataTable GetAllOAANS()
        {
            return Open(MDBProcess.GetAllOAANS);
        }

        public static DataTable GetAllAPANS()
        {
            return Open(MDBProcess.GetAllAPANS);
        }

        public static DataTable GetAllModifyLog()
        {
            return Open(MDBProcess.GetAllModifyLog);
        }

        public static DataTable GetLogOfflineScore()
        {
            return Open(MDBProcess.GetLogOfflineScore);
        }

        /// <summary>
        /// 檢查要合併的考場資料庫(另一部考場主機的 Examinee.mdb)屬於同一考場與考試日期
        /// </summary>
        public static void checkMergeDataIsValid(string sDBFile, string ExamPlaceNo, string ExamDate)
        {
            using (OleDbConnection src = OpenExamineeDb(sDBFile))
            {
                DataTable dt = MDBProcess.GetDataTable(src, "select count(*) from Examinee where EXAMPLCNO<>? or EXAMDATE<>?", ExamPlaceNo, ExamDate);
                // A single row from another exam place or date fails the whole check.
                if (Convert.ToInt32(dt.Rows[0][0]) > 0)
                    throw new Exception(sDBFile + " is not of exam place " + ExamPlaceNo + " on " + ExamDate + ".");
            }
        }

        /// <summary>
        /// 合併另一部考場主機的 Examinee.mdb：到考考生及其作答、成績、異動紀錄
        /// </summary>
        public static void MergeExaminees(string ExamPlaceNo, string ExamDate, string sDBFile)
        {
            // The check runs on its own connection before the merge opens new ones.
            checkMergeDataIsValid(sDBFile, ExamPlaceNo, ExamDate);
            using (OleDbConnection src = OpenExamineeDb(sDBFile))
            using (OleDbConnection conn = CommonFunction.GetDbConnection())
                MDBProcess.MergeDB(src, conn);
        }

        /// <summary>
        /// 另一個 Examinee.mdb，以與本機 Examinee.mdb 相同的密碼開啟
        /// </summary>
        private static OleDbConnection OpenExamineeDb(string sDBFile)
        {
            // Other Examinee.mdb files are opened with this fixed password, not with a setting
            // value.
            return CommonFunction.GetDbConnection(sDBFile, "YOUR_DB_PASSWORD");
        }

        private static string Folder(string sSetting, string sDefault)
        {
            string sFolder = ObraBex.Common.GetExamSetting("ExamMang", sSetting, sDefault);
            // A trailing backslash is ensured so file names can be appended directly.
            return sFolder.EndsWith(@"\") ? sFolder : sFolder + @"\";
        }

        private static string AnswerDatabase(string ID, string EXAMNO)
        {
            // The file name holds the decrypted ID while callers pass the encrypted one, so ID X
            // in exam E maps to ...\TestResult\E\ANS followed by the plain form of X and .MDB.
            return Folder("SCRCenterFolder", @"C:\SCRCenter\") + @"TestResult\" + EXAMNO + @"\ANS" + CommonFunction.DoEnDecrypt(ID, false) + ".MDB";
        }

        /// <summary>
        /// 考生在 Examinee.mdb 中的 ID(密文)
        /// </summary>
        private static string Key(Examinee o)
        {
            // ID_ENC, set by GetExaminees, is the stored value; otherwise the plain ID is
            // encrypted through DoEnDecrypt.
            return o.ID_ENC ?? CommonFunction.DoEnDecrypt(o.ID, true);
        }

        private static IEnumerable<Examinee> List(object oFilter)
        {
            // A sequence is used as it is; anything else is cast to a single Examinee, and a wrong
            // type throws InvalidCastException.
            return oFilter as IEnumerable<Examinee> ?? new[] { (Examinee)oFilter };
        }

        /// <summary>
        /// 開啟 Examinee.mdb 交由 MDBProcess 處理
        /// </summary>
        private static T Open<T>(Func<OleDbConnection, T> process)
        {
            // The result is produced before the using block disposes the connection, so it must
            // not read lazily from that connection.
            using (OleDbConnection conn = CommonFunction.GetDbConnection())
                return process(conn);
        }

        private static void Open(Action<OleDbConnection> process)
        {
            using (OleDbConnection conn = CommonFunction.GetDbConnection())
                process(conn);
        }

        private static int Execute(string sSQL, params object[] values)
        {
            using (OleDbConnection conn = CommonFunction.GetDbConnection())
                return Execute(conn, sSQL, values);
        }

        private static int Execute(OleDbConnection conn, string sSQL, params object[] values)
        {
            using (OleDbCommand oCmd = new OleDbCommand(sSQL, conn))
            {
                foreach (object value in values)
                    oCmd.Parameters.AddWithValue("?", value ?? "");
                // Returns the number of affected rows, which WritelogClientCheck uses to choose
                // between update and insert.
                return oCmd.ExecuteNonQuery();
            }
        }
    }
}
