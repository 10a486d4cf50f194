/*
 * Static facade for exam data. Most members pass straight to ManagerService, while the upload
 * members build SQL for a SQL Server reached through IDatabase. For an upload, GetSQLConnection
 * creates the connection object, and the caller passes it as object to UpdateApply,
 * AddErrExaminee, UploadScoreTable, UploadModifyLog and InsertUploadExamMdb_Log.
 * CloseSQLConnection ends it. IsScoreUploaded and testSQLConnection open and close their own
 * connection. Most quoted text values in the built SQL go through SqlText.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using MideVik;
using ObraBex;
using ObraBex.Model;
using VelneTro.DB;

namespace CalreNia
{
    public class DBFunctions
    {
        

        public static bool IsLoginAvailable()
        {
            // Uses a LoginService created for this call rather than ManagerService.
            LoginService lser = new LoginService();
            return lser.LoginAvailable();
        }

        public static void SetLoginAvailable(bool bLoginAvailable)
        {
            ManagerService.SetLoginAvailable(bLoginAvailable);
        }

        public static void CheckDBField()
        {
            ManagerService.CheckDBField();
        }

        public static void UpdateCARDPASS(string sCARDPASS)
        {
            ManagerService.UpdateCARDPASS(sCARDPASS);
        }

        public static void UpdateExamDate(string sExamDate)
        {
            ManagerService.UpdateExamDate(sExamDate);
        }

        public static bool IsDBExists()
        {
            return ManagerService.IsDBExists();
        }

        public static IEnumerable<Examinee> GetExaminees(int mTestVersion)
        {
            return ManagerService.GetExaminees(mTestVersion);
        }

        public static IEnumerable<ExamWorker> GetExamWorkers()
        {
            return ManagerService.GetExamWorkers();
        }

        public static void ClearLogin(object oFilter)
        {
            ManagerService.ClearLogin(oFilter);
        }

        public static void UpdateSkillAutoScore(object oFilter)
        {
            ManagerService.UpdateSkillAutoScore(oFilter);
        }

        public static void UpdateExamTime(object oFilter)
        {
            ManagerService.UpdateExamTime(oFilter);
        }

        public static void ReTest(object oFilter, string sShowScoreOnline)
        {
            // oFilter must be a List<Examinee>; any other type throws InvalidCastException before
            // any examinee is re-tested. Each examinee then goes to ManagerService separately,
            // with the same sShowScoreOnline value.
            List<Examinee> listExaminee = (List<Examinee>)oFilter;
            foreach (Examinee examinee in listExaminee)
            {
                ManagerService.ReTest(examinee, sShowScoreOnline);
            }
        }

        public static void RefreshStatus(object oFilter)
        {
            ManagerService.RefreshStatus(oFilter);
        }

        public static void AddExaminee(object oFilter)
        {
            ManagerService.AddExaminee(oFilter);
        }

        public static void UpdateExaminee(object oFilter)
        {
            ManagerService.UpdateExaminee(oFilter);
        }

        public static void ConvertTestData()
        {
            ManagerService.ConvertTestData();
        }

        public static void ConvertReleasedData()
        {
            ManagerService.ConvertReleasedData();
        }        

        public static void ProcessExamPaperCSV(string sCSVFile, bool bEncode)
        {
            ManagerService.ProcessExamPaperCSV(sCSVFile, bEncode);
        }

        public static List<string> GetAggregationToDoList()
        {
            string sDataFolder = Common.GetExamSetting("ExamMang", "DataFolder", @"C:\ExamMang.belvifen\DATA\");
            // The trailing backslash lets the file name be appended directly.
            if (!sDataFolder.EndsWith(@"\")) sDataFolder += @"\";
            // Without Examinee.mdb the service is never called, and an empty list is returned, so
            // callers can iterate without a null check.
            if (!File.Exists(sDataFolder + "Examinee.mdb"))
                return new List<string>();
            else
                return ManagerService.GetAggregationToDoList();            
        }

        public static void AggreateANSScore(string ID, string EXAMNO)
        {
            ManagerService.AggregateANSScore(ID, EXAMNO);
        }

        public static string[,] GetScoreDetail(string ID, string EXAMNO, string TypeNo)
        {
            return ManagerService.GetScoreDetail(ID, EXAMNO, TypeNo);
        } 


        public static DataTable GetAllScore()
        {
            return ManagerService.GetALLScore();
        }

        public static DataTable GetAllSELANS()
        {
            return ManagerService.GetAllSELANS();
        }

        public static DataTable GetAllOAANS()
        {
            return ManagerService.GetAllOAANS();
        }

        public static DataTable GetAllAPANS()
        {
            return ManagerService.GetAllAPANS();
        }

        public static DataTable GetAllModifyLog()
        {
            return ManagerService.GetAllModifyLog();
        }
        public static DataTable GetLogOfflineScore()
        {
            return ManagerService.GetLogOfflineScore();
        }

        public static IDatabase GetSQLConnection(string sConnectionString)
        {
            // The caller owns the returned object and hands it back to CloseSQLConnection.
            // UploadScoreTable and UploadModifyLog cast its objConn to SqlConnection, so they need
            // an object of this MSSQL type.
            IDatabase tmpDB = DBFunction.GetDBObject(DBFunction.DBType.MSSQL);
            tmpDB.sConnectionString = sConnectionString;
            tmpDB.SetConnection();
            return tmpDB;
        }

        public static void CloseSQLConnection(object tmpDB)
        {
            // A non-IDatabase argument throws here, outside the try; only errors from
            // CloseConnection are swallowed.
            IDatabase DB = (IDatabase)tmpDB;
            try
            {
                DB.CloseConnection();
            }
            catch 
            {
                
            }
        }
        public static void testSQLConnection(string sConnectionString)
        {
            // Nothing is returned, so a failure reaches the caller only as an exception from
            // SetConnection or CloseConnection.
            IDatabase tmpDB = DBFunction.GetDBObject(DBFunction.DBType.MSSQL);
            tmpDB.sConnectionString = sConnectionString;
            tmpDB.SetConnection();
            tmpDB.CloseConnection();
        }
        public static int IsScoreUploaded(string sConnectionString,  string ExamPlaceNo, string ExamDate)
        {
            // -1 means no UploadExamMdb_Log row exists for this place and date; otherwise the
            // result is the subquery's count, which can be 0.
            int IsUpload = -1;
            IDatabase DB = DBFunction.GetDBObject(DBFunction.DBType.MSSQL);
            DB.sConnectionString = sConnectionString;
            DB.SetConnection();

            try
            {
                // The subquery counts Apply rows joined to ExamMT that are flagged IsUploadCertDB
                // = 1 and whose exam has a ScorePubDate. TOP 1 returns at most one log row, and
                // the count column is the same on any row.
                string SqlString = "select Top 1 UserID, (select COUNT(*) from Apply a Inner Join ExamMT b ON b.ExamPlaceNo=a.ExamPlaceNo and b.ExamNo=a.ExamNo where a.IsUploadCertDB = 1 and NOT(b.ScorePubDate IS NULL) and b.ExamPlaceNo = '" + SqlText(ExamPlaceNo) + "' and b.ExamDate = '" + SqlText(ExamDate)+"') as ScorePubCount  from UploadExamMdb_Log where ExamPlaceNo='" + SqlText(ExamPlaceNo) + "' and ExamDate = '" + SqlText(ExamDate) + "'" ;
                int count=0;
                DataRow dr;
                DB.ExecSQL(SqlString, out count, out dr);
                if (count > 0)
                {
                    IsUpload = Convert.ToInt32(dr["ScorePubCount"]);
                }               
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // The connection this method opened is closed on success and on error alike.
                DB.CloseConnection();
            }
            return IsUpload;
        }
        public static int UpdateApply(object tmpDB, Examinee examinee,string UploadUser, string UploadLocation)
        {
            IDatabase DB = (IDatabase)tmpDB;
            // Score3 is the sum of the two scores, e.g. CourseScore 70 and SkillScore 25 give
            // Score3 95. Rows are matched on place, exam number and personal ID, and UpdateDT
            // takes the server's GetDate().
            string sSQLString = "Update Apply Set Score1=" + examinee.CourseScore.ToString() +
                                                ", Score2=" + examinee.SkillScore.ToString() +
                                                ", Score3=" + (examinee.CourseScore + examinee.SkillScore).ToString() +
                                                ", ISABSET=" + examinee.ISABSET +
                                                ", UpdateDT=GetDate(), " +
                                                "UpdateUser='" + SqlText(UploadUser) + "', " +
                                                "UpdateIP='" + SqlText(UploadLocation) + "' " +
                                " Where ExamPlaceNo='" + SqlText(examinee.EXAMPLCNO) + "' and ExamNo='" + SqlText(examinee.EXAMNO) + "' and PersonalID='" + SqlText(examinee.ID) + "'";
            int tmpInt = 0;
            // tmpInt takes ExecSQL's out value and is returned. The connection stays open for the
            // caller's next upload step.
            DB.ExecSQL(sSQLString, out tmpInt);
            return tmpInt;
        }

        public static int AddErrExaminee(object tmpDB, Examinee examinee)
        {
            int tmpInt = 0;
            IDatabase DB = (IDatabase)tmpDB;
            // Deleting any earlier row with the same place, exam number and ID first keeps one
            // ErrExaminee row per examinee when this is called again.
            string sSQLString = "delete from ErrExaminee where ExamPlcNO='" + SqlText(examinee.EXAMPLCNO) + "' and ExamNO='" + SqlText(examinee.EXAMNO) + "' and ID='" + SqlText(examinee.ID) + "'";
            tmpInt = 0;
            DB.ExecSQL(sSQLString, out tmpInt);

            string pUpdateStatus = "";

            // Each UPDATESTATUS character is a flag for one kind of change, with '1' meaning set,
            // and each set flag adds its label followed by "、". E.g. "10100" adds the labels for
            // positions 0 and 2.
            if (examinee.UPDATESTATUS.Length > 1)
                if (examinee.UPDATESTATUS.Substring(0, 1) == "1") pUpdateStatus += "新增考生資料、";
            if (examinee.UPDATESTATUS.Length > 2)
                if (examinee.UPDATESTATUS.Substring(1, 1) == "1") pUpdateStatus += "變更考生身分證統一編號、";
            if (examinee.UPDATESTATUS.Length > 3)
                if (examinee.UPDATESTATUS.Substring(2, 1) == "1") pUpdateStatus += "變更考生姓名、";
            if (examinee.UPDATESTATUS.Length > 4)
                if (examinee.UPDATESTATUS.Substring(3, 1) == "1") pUpdateStatus += "變更考生梯次(含科目、級別)、";
            if (examinee.UPDATESTATUS.Length>4)
                if (examinee.UPDATESTATUS.Substring(4, 1) == "1") pUpdateStatus += "變更考生試卷代碼(原科目、級別，僅試卷代碼變更)";

            // Drops the trailing separator so the labels read as a joined list. This text is
            // stored in MemoData, while the raw flags go to UpdateStatus.
            if (pUpdateStatus != "" && pUpdateStatus.EndsWith("、"))
                pUpdateStatus = pUpdateStatus.Substring(0, pUpdateStatus.Length - 1);

            sSQLString = "INSERT INTO ErrExaminee (";
            sSQLString += "ExamPlcNO, ExamPlcName, ExamNO, ItemNO, ItemName, SubName, ";
            sSQLString += "ClassroomNO, ClassroomName, ClassName, SeatNO, ID, Name, ";
            sSQLString += "Password, ExamDate, DirAdd, FileRouteAdd, Model, CourseNum, SkillNum, ";
            sSQLString += "CourseDis, SkillDis, BgnTime, EndTime, CourseTime, SkillTime, ";
            sSQLString += "IsAbset, CardID, CardPass, PcName, SpendTime, ";
            sSQLString += "Remark1, Remark2, Remark3, Remark4, Remark5, ";
            sSQLString += "Remark6, Remark7, Remark8, Remark9, AutoScore, ";
            sSQLString += "SkillAutoScore, UpdateStatus, SourceData, SubjectNO, StudentID, CEntryName, MemoData) Values(";
            sSQLString += "'" + SqlText(examinee.EXAMPLCNO) + "',";
            sSQLString += "'" + SqlText(examinee.EXAMPLCNAME) + "',";
            sSQLString += "'" + SqlText(examinee.EXAMNO) + "',";
            sSQLString += "'" + SqlText(examinee.ITEMNO) + "',";
            sSQLString += "'" + SqlText(examinee.ITEMNAME) + "',";
            sSQLString += "'" + SqlText(examinee.SUBNAME) + "',";
            sSQLString += "'" + SqlText(examinee.CLASSROOMNO) + "',";
            sSQLString += "'" + SqlText(examinee.CLASSROOMNAME) + "',";
            sSQLString += "'" + SqlText(examinee.CLASSNAME) + "',";
            sSQLString += "'" + examinee.SEATNO.ToString() + "',";
            sSQLString += "'" + SqlText(examinee.ID) + "',";
            sSQLString += "'" + SqlText(examinee.NAME) + "',";
            sSQLString += "'" + SqlText(examinee.PASSWORD) + "',";
            sSQLString += "'" + SqlText(examinee.EXAMDATE) + "',";
            sSQLString += "'" + SqlText(examinee.DIRADD) + "',";
            sSQLString += "'" + SqlText(examinee.FileRouteAdd) + "',";
            sSQLString += "'" + SqlText(examinee.MODEL) + "',";
            sSQLString += "'" + examinee.COURSENUM.ToString() + "',";
            sSQLString += "'" + examinee.SKILLNUM.ToString() + "',";
            sSQLString += "'" + SqlText(examinee.COURSEDIS) + "',";
            sSQLString += "'" + SqlText(examinee.SKILLDIS) + "',";
            sSQLString += "'" + SqlText(examinee.BGNTIME) + "',";
            sSQLString += "'" + SqlText(examinee.ENDTIME) + "',";
            sSQLString += "'" + examinee.COURSETIME.ToString() + "',";
            sSQLString += "'" + examinee.SKILLTIME.ToString() + "',";
            sSQLString += "'" + SqlText(examinee.ISABSET) + "',";
            sSQLString += "'" + SqlText(examinee.CARDID) + "',";
            sSQLString += "'" + SqlText(examinee.CARDPASS) + "',";
            sSQLString += "'" + SqlText(examinee.PCNAME) + "',";
            sSQLString += "'" + examinee.SPENDTIME.ToString() + "',";
            sSQLString += "'" + SqlText(examinee.REMARK1) + "',";
            sSQLString += "'" + SqlText(examinee.REMARK2) + "',";
            sSQLString += "'" + SqlText(examinee.REMARK3) + "',";
            sSQLString += "'" + SqlText(examinee.REMARK4) + "',";
            sSQLString += "'" + SqlText(examinee.REMARK5) + "',";
            sSQLString += "'" + SqlText(examinee.REMARK6) + "',";
            sSQLString += "'" + SqlText(examinee.REMARK7) + "',";
            sSQLString += "'" + SqlText(examinee.REMARK8) + "',";
            sSQLString += "'" + SqlText(examinee.REMARK9) + "',";
            // Booleans are written as '1' or '0'.
            sSQLString += "'" + (examinee.AutoScore ? 1:0).ToString() + "',";
            sSQLString += "'" + (examinee.SkillAutoScore ? 1:0).ToString() + "',";
            sSQLString += "'" + SqlText(examinee.UPDATESTATUS) + "',";
            sSQLString += "'" + SqlText(examinee.SOURCEDATA) + "',";
            sSQLString += "'" + SqlText(examinee.SubjectNo) + "',";
            sSQLString += "'" + SqlText(examinee.StudentID) + "',";
            sSQLString += "'" + SqlText(examinee.CEntryName) + "',";
            sSQLString += "'" + SqlText(pUpdateStatus)  + "')";
            tmpInt = 0;
            // The returned value is the INSERT's count; the earlier delete's count is not kept.
            DB.ExecSQL(sSQLString, out tmpInt);
            return tmpInt;
        }

        public static int UploadScoreTable(object tmpDB, DataTable dt, string SPName)
        {
            int tmpInt = 0;
            // A null or empty table returns 0 without touching the database.
            if (dt == null || dt.Rows.Count == 0) return tmpInt;
            // Needs the wrapper's objConn to be a SqlConnection ready for commands, as
            // GetSQLConnection sets it up.
            SqlConnection sqlCon = (SqlConnection)((IDatabase)tmpDB).objConn;
            SqlCommand sqlCmd = new SqlCommand();
            sqlCmd.Connection = sqlCon;
            sqlCmd.CommandType = CommandType.StoredProcedure;
            sqlCmd.CommandText = SPName;

            // The whole table goes as one table-valued parameter, so its columns must fit the
            // table type that SPName declares. The procedure reports its row count through the
            // @Rows output parameter.
            sqlCmd.Parameters.Add("@dt", SqlDbType.Structured).Value = dt;
            sqlCmd.Parameters.Add("@Rows", SqlDbType.Int);
            sqlCmd.Parameters["@Rows"].Direction = ParameterDirection.Output;

            sqlCmd.ExecuteNonQuery();
            tmpInt = Convert.ToInt32(sqlCmd.Parameters["@Rows"].Value);
            sqlCmd.Parameters.Clear();
            return tmpInt;
        }

        public static int UploadModifyLog(object tmpDB, DataTable dt, string sExamPlaceNo, string myExamDate)
        {
            int tmpInt = 0;
            if (dt == null || dt.Rows.Count == 0) return tmpInt;
            IDatabase DB = (IDatabase)tmpDB;
            //Datatable中沒有修改過的資料.請先強制寫入, ExamMang對Datatable.RowState的判斷會出問題

            string sSQLString = "";
            int tmpint = 0;
            try
            {
                // Distinct (ID, ExamPlaceNo, ExamNo) keys are taken so each examinee's old
                // ModifyLog rows are deleted once, even when dt holds several rows for that
                // examinee.
                DataTable tmmpdt = dt.DefaultView.ToTable(true, new string[] { "ID", "ExamPlaceNo", "ExamNo" });
                foreach (DataRow dr in tmmpdt.Rows)
                {
                    sSQLString = "delete from ModifyLog where ID='" + SqlText(dr["ID"].ToString().Trim()) + "' and ExamPlaceNo='" + SqlText(dr["ExamPlaceNo"].ToString().Trim()) +
                        "' and ExamNo ='" + SqlText(dr["ExamNo"].ToString().Trim()) + "'";
                    tmpint = 0;
                    DB.ExecSQL(sSQLString, out tmpint);
                }
                tmmpdt.Dispose();
            }
            catch (Exception ex)
            {
                // The message carries the last SQL attempted, which names the examinee key where
                // the deletes stopped.
                throw new Exception("x UploadModifyLog(" + sSQLString + "):" + ex.Message);
            }
            SqlConnection sqlCon = (SqlConnection)DB.objConn;
            // The deletes above run outside this transaction, so a rollback here undoes only the
            // bulk insert.
            SqlTransaction readTrans = sqlCon.BeginTransaction();

            // KeepNulls writes nulls from dt as nulls instead of letting column defaults apply.
            using (SqlBulkCopy sqlBulkCopy = new SqlBulkCopy(sqlCon, SqlBulkCopyOptions.KeepNulls, readTrans))
            {
                try
                {
                    // Columns are mapped by name, so dt must contain every source column listed or
                    // WriteToServer fails.
                    sqlBulkCopy.ColumnMappings.Add("ID", "ID");
                    sqlBulkCopy.ColumnMappings.Add("Name", "Name");
                    sqlBulkCopy.ColumnMappings.Add("SubName", "SubName");
                    sqlBulkCopy.ColumnMappings.Add("ExamNo", "ExamNo");
                    sqlBulkCopy.ColumnMappings.Add("BgnTime", "BgnTime");
                    sqlBulkCopy.ColumnMappings.Add("EndTime", "EndTime");
                    sqlBulkCopy.ColumnMappings.Add("CourseTime", "CourseTime");
                    sqlBulkCopy.ColumnMappings.Add("SkillTime", "SkillTime");
                    sqlBulkCopy.ColumnMappings.Add("ExamPlaceNo", "ExamPlaceNo");
                    sqlBulkCopy.ColumnMappings.Add("ClassRoomName", "ClassRoomName");
                    sqlBulkCopy.ColumnMappings.Add("ExamPaperNo", "ExamPaperNo");
                    sqlBulkCopy.ColumnMappings.Add("ISABSET", "ISABSET");

                    sqlBulkCopy.ColumnMappings.Add("N_ID", "N_ID");
                    sqlBulkCopy.ColumnMappings.Add("N_Name", "N_Name");
                    sqlBulkCopy.ColumnMappings.Add("N_SubName", "N_SubName");
                    sqlBulkCopy.ColumnMappings.Add("N_ExamNo", "N_ExamNo");
                    sqlBulkCopy.ColumnMappings.Add("N_BgnTime", "N_BgnTime");
                    sqlBulkCopy.ColumnMappings.Add("N_EndTime", "N_EndTIme");
                    sqlBulkCopy.ColumnMappings.Add("N_CourseTime", "N_CourseTime");
                    sqlBulkCopy.ColumnMappings.Add("N_SkillTime", "N_SkillTime");
                    sqlBulkCopy.ColumnMappings.Add("N_ClassRoomName", "N_ClassRoomName");
                    sqlBulkCopy.ColumnMappings.Add("N_ExamPaperNo", "N_ExamPaperNo");
                    sqlBulkCopy.ColumnMappings.Add("N_ISABSET", "N_ISABSET");
                    sqlBulkCopy.ColumnMappings.Add("ModifyTime", "ModifyTime");
                    sqlBulkCopy.ColumnMappings.Add("UpdateStatus", "UpdateStatus");

                    sqlBulkCopy.DestinationTableName = "ModifyLog";
                    sqlBulkCopy.WriteToServer(dt);
                    readTrans.Commit();
                }
                catch (Exception ex)
                {
                    readTrans.Rollback();
                    throw ex;
                }
            }
            // The result is dt's local row count, not a figure reported by the server.
            tmpInt = dt.Rows.Count;
            return tmpInt;
        }

        public static int InsertUploadExamMdb_Log(object tmpDB, string sExamPlaceNo, string myLoginID, string myIP, string myExamDate)
        {
            int tmpInt = 0;
            IDatabase DB = (IDatabase)tmpDB;
            // myExamDate must be at least eight characters in yyyyMMdd form and is rewritten as
            // yyyy/MM/dd; a shorter value throws from Substring.
            string sExamDate = myExamDate.Substring(0, 4) + "/" + myExamDate.Substring(4, 2) + "/" + myExamDate.Substring(6, 2);
            string sSQLString = "INSERT INTO UploadExamMdb_Log (UserID, UserName, ProcessDate, token, state, ClientIP, ExamPlaceNo, ExamDate, EndProcessDateTime) VALUES(";
            // UserID is the CardID of the first ExamStaff row with StartFlag 1 and TypeID 1 for
            // this login, or 'ADMIN' when there is none. UserName uses the same lookup with no
            // fallback, so it can be NULL.
            sSQLString += "ISNULL((Select TOP 1 CardID From ExamStaff Where SchoolID='" + SqlText(myLoginID) + "' and StartFlag=1 and TypeID=1),'ADMIN'),";
            sSQLString += "(Select TOP 1 NameChi From ExamStaff Where SchoolID='" + SqlText(myLoginID) + "' and StartFlag=1 and TypeID=1),";
            // ProcessDate and EndProcessDateTime both take the server's GetDate(), with fixed
            // token and state text. IsScoreUploaded later looks for a row like this one by place
            // and date.
            sSQLString += "GetDate(),'SQL Service 上傳','已完成','" + SqlText(myIP) + "','" + SqlText(sExamPlaceNo) + "','" + SqlText(sExamDate) + "', GetDate()";
            sSQLString += ")";
            DB.ExecSQL(sSQLString, out tmpInt);
            return tmpInt;
        }

        public static void checkMergeDataIsValid(string sDBFile, string ExamPlaceNo, string ExamDate)
        {
            ManagerService.checkMergeDataIsValid(sDBFile, ExamPlaceNo, ExamDate);
        }

        public static void MergeExaminees(string sDBFile, string ExamPlaceNo, string ExamDate)
        {
            // The service receives the database file last, after place and date, unlike this
            // method's own parameter order.
            ManagerService.MergeExaminees(ExamPlaceNo, ExamDate, sDBFile);
        }

        #region ClientCheck
        public static void RefreshCheckLog()
        {
            string sSCRDir = Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\");
            if (!sSCRDir.EndsWith(@"\")) sSCRDir += @"\";
            // Reads the ConnecTest folder that GetClientCheckLog fills. Directory.GetFiles throws
            // if that folder does not exist yet.
            string[] sLogFiles = Directory.GetFiles(sSCRDir + @"ConnecTest\", "*.log");
            foreach (string sLogFile in sLogFiles)
            {
                string sFileName = Path.GetFileNameWithoutExtension(sLogFile);
                if (sFileName.LastIndexOf("_") > 0 && !sFileName.EndsWith("ok"))
                {
                    MideVik.ManagerService.WritelogClientCheck(sLogFile, sFileName.Substring(0, sFileName.LastIndexOf("_")), sFileName.Substring(sFileName.LastIndexOf("_") + 1));
                    // File.Move fails when the target exists, so an older ok copy is deleted
                    // first. The rename marks this log as recorded, so the next refresh skips it.
                    if (File.Exists(sLogFile.Replace(".log", "ok.log"))) File.Delete(sLogFile.Replace(".log", "ok.log"));
                    File.Move(sLogFile, sLogFile.Replace(".log", "ok.log"));
                }
            }
        }

        public static IEnumerable<ClientCheck> GetClientCheck()
        {
            return ManagerService.GetClientCheck();
        }
        #endregion

        private static string SqlText(object value)
        {
            // null becomes an empty string; otherwise single quotes are doubled, e.g. O'Neil
            // becomes O''Neil, so the value stays inside its quoted SQL literal.
            if (value == null) return "";
            return value.ToString().Replace("'", "''");
        }

    }
}
