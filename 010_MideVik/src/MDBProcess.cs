/*
 * Maintains an Access examinee database over OleDb. It adds missing Examinee columns and support
 * tables, seeds lookup rows, turns examinee rows into test data and restores them from a backup,
 * and reads and writes the answer, score and log tables. Schema work goes through CreateTable and
 * CreateColumn, which check a snapshot from GetOleDbSchemaTable and run DDL only when the name is
 * missing, so CheckDBField can be run again and only fills in what a database lacks. Reads go
 * through GetDataTable or Dapper's Query, and writes through OleDbCommand or Dapper's Execute on
 * the caller's connection. The Aggregate methods copy one examinee's rows between two connections,
 * while MergeDB loads whole source tables into memory and merges them into the target examinee by
 * examinee.
 */
using ObraBex;
using ObraBex.Model;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Linq;

namespace MideVik
{
    /// <summary>
    /// Holds only static helpers. Every member takes the OleDbConnection it works on, so the caller
    /// picks which database file each call touches. The connection has to be open for the
    /// ExecuteNonQuery calls, because ExecuteNonQuery does not open it.
    /// </summary>
    class MDBProcess
    {
        /// <summary>
        /// Returns true when the schema snapshot dt, as returned by GetOleDbSchemaTable with
        /// OleDbSchemaGuid.Tables, has a row whose TABLE_NAME equals sTableName. The answer comes
        /// only from that snapshot and not from a new query, so a table created after dt was taken
        /// is reported as missing.
        /// </summary>
        private static bool IsTableExist(OleDbConnection mdbConn, DataTable dt, string sTableName)
        {
            bool bResult = false;
            if (dt.Select("TABLE_NAME='" + sTableName + "'").Length > 0)
            {
                bResult = true;
            }

            return bResult;
        }
        
        
        /// <summary>
        /// Drops sTableName when the snapshot dt lists it, then hands off to CreateTable. The table
        /// therefore ends up rebuilt from sCreateSQL whether or not it existed, which is how a
        /// select-into copy replaces an older copy of itself.
        /// </summary>
        private static void CreateTableOverwrite(OleDbConnection mdbConn, DataTable dt, string sTableName, string sCreateSQL)
        {
            if (dt.Select("TABLE_NAME='" + sTableName + "'").Length > 0)
            {
                OleDbCommand oCmd = new OleDbCommand("drop table " + sTableName, mdbConn);
                try
                {
                    oCmd.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    throw ex;
                }
                finally
                {
                    oCmd.Dispose();
                }
            }
            // A fresh schema snapshot is fetched here instead of reusing dt. dt still lists the
            // table that was just dropped, and with it CreateTable would see the table as present,
            // skip the create and leave the table missing.
            CreateTable(mdbConn, mdbConn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, null), sTableName, sCreateSQL);
        }

        /// <summary>
        /// Runs sCreateSQL only when dt has no row for sTableName. sCreateSQL may be a create table
        /// statement or a select ... into that copies data; in both cases an existing table is left
        /// exactly as it is. DDL errors are rethrown so the callers can wrap them with the table
        /// name.
        /// </summary>
        private static void CreateTable(OleDbConnection mdbConn, DataTable dt, string sTableName, string sCreateSQL)
        {
            if (dt.Select("TABLE_NAME='" + sTableName + "'").Length == 0)
            {
                OleDbCommand oCmd = new OleDbCommand(sCreateSQL, mdbConn);
                try
                {
                    oCmd.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    throw ex;
                }
                finally
                {
                    oCmd.Dispose();
                }

                // The ClientVersion seed rows are inserted only on the call that actually creates
                // the table. Running the schema check again therefore does not add the version
                // rows a second time.
                if (sTableName == "ClientVersion")
                {
                    initClientVersion(mdbConn);
                }
            }
        }

        /// <summary>
        /// Same pattern for columns. dt must be a Columns schema snapshot restricted to the target
        /// table, because the filter matches COLUMN_NAME alone: an unrestricted snapshot would
        /// count a same-named column in any other table as present and skip the alter.
        /// </summary>
        private static void CreateColumn(OleDbConnection mdbConn, DataTable dt, string sColumnName, string sCreateSQL)
        {
            if (dt.Select("COLUMN_NAME='" + sColumnName + "'").Length == 0)
            {
                OleDbCommand oCmd = new OleDbCommand(sCreateSQL, mdbConn);
                try
                {
                    oCmd.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    throw ex;
                }
                finally
                {
                    oCmd.Dispose();
                }
            }
        }


        /// <summary>
        /// Brings an Examinee database up to the schema the rest of this class reads and writes.
        /// The order is: first the added Examinee columns, then the ClientStatus backfill, then the
        /// extra tables. Each step is skipped when its object already exists, so the method can run
        /// repeatedly.
        /// </summary>
        public static void CheckDBField(OleDbConnection mdbConn)
        {
            string SQLString = "";
            string sTableName = "";
            string sColumnName = "";
            // One snapshot of Examinee's columns serves every CreateColumn call in the block
            // below. It is not refreshed, which works because each call checks a different column
            // name.
            DataTable dtColumn = mdbConn.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, new object[] { null, null, "Examinee", null });
            // sColumnName is set before each CreateColumn so the catch can report which column
            // failed. The first failure stops the block, and the columns after it are not
            // attempted.
            try
            {
                sColumnName = "SkillSubNum";
                SQLString = "alter table Examinee add SkillSubNum Integer DEFAULT 0 ";
                CreateColumn(mdbConn, dtColumn, sColumnName, SQLString);

                sColumnName = "ISExaming";
                // ISExaming is declared NOT NULL with a default of 0. MergeExaminee casts this
                // column straight to bool, and that cast throws on a null value.
                SQLString = "alter table Examinee add ISExaming BIT DEFAULT 0 NOT NULL";
                CreateColumn(mdbConn, dtColumn, sColumnName, SQLString);

                sColumnName = "LoginTime";
                // TEXT(255) WITH COMPRESSION declares a Unicode-compressed text column in Access
                // SQL. LoginTime and LogoutTime are stored as text, not datetime, and
                // ConvertTestData resets them to empty strings.
                SQLString = "alter table Examinee add LoginTime TEXT(255) WITH COMPRESSION";
                CreateColumn(mdbConn, dtColumn, sColumnName, SQLString);
                
                sColumnName = "LogoutTime";
                SQLString = "alter table Examinee add LogoutTime TEXT(255) WITH COMPRESSION";
                CreateColumn(mdbConn, dtColumn, sColumnName, SQLString);

                sColumnName = "tmpID";
                SQLString = "alter table Examinee add tmpID TEXT(255) WITH COMPRESSION";
                CreateColumn(mdbConn, dtColumn, sColumnName, SQLString);

                sColumnName = "tmpName";
                SQLString = "alter table Examinee add tmpName TEXT(255) WITH COMPRESSION";
                CreateColumn(mdbConn, dtColumn, sColumnName, SQLString);

                sColumnName = "ISExistsScoreReport";
                // The three ISExists columns are text, not bit, so MergeExaminee copies them as
                // quoted strings.
                SQLString = "alter table Examinee add ISExistsScoreReport TEXT(255) WITH COMPRESSION";
                CreateColumn(mdbConn, dtColumn, sColumnName, SQLString);

                sColumnName = "ISExistsAnswerFiles";
                SQLString = "alter table Examinee add ISExistsAnswerFiles TEXT(255) WITH COMPRESSION";
                CreateColumn(mdbConn, dtColumn, sColumnName, SQLString);

                sColumnName = "ISExistsAggregation";
                SQLString = "alter table Examinee add ISExistsAggregation TEXT(255) WITH COMPRESSION";
                CreateColumn(mdbConn, dtColumn, sColumnName, SQLString);

                sColumnName = "ClientStatus";
                // ClientStatus has no default, so existing rows get null in it. initClientStatus
                // and the empty-to-0 handling in MergeExaminee deal with those nulls.
                SQLString = "alter table Examinee add ClientStatus integer";
                CreateColumn(mdbConn, dtColumn, sColumnName, SQLString);

                sColumnName = "IsSecondLogin";
                // MergeDB and MergeExaminee select and write every column this block adds. A
                // source database passed to MergeDB must therefore have been through this method
                // too.
                SQLString = "alter table Examinee add IsSecondLogin TEXT(255) WITH COMPRESSION";
                CreateColumn(mdbConn, dtColumn, sColumnName, SQLString);

            }
            catch (Exception ex)
            {
                // The wrapped message names the column that was being added, e.g.
                // "[Examinee].[LoginTime]:" followed by the provider's own text.
                throw new Exception("Examinee.mdb cannot Append [Examinee].[" + sColumnName + "]:" + ex.Message);
            }
            finally
            {
                dtColumn.Dispose();
            }

            // Runs after the column block because it updates ClientStatus, which may have just
            // been added. Any error inside it is swallowed, so this call never stops the table
            // block below.
            initClientStatus(mdbConn);

            // A single table snapshot serves all the CreateTable calls below. Tables created
            // during this method are not in it, so each name may appear only once in the sequence.
            DataTable dtTable = mdbConn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, null);
            try
            {
                // BK_ReleasedData is a select-into copy of Examinee made only when it is missing.
                // It names tmpID and tmpName, which is why the column block above must run first.
                // Because CreateTable skips existing tables, the copy keeps Examinee as it was on
                // the run that first created it.
                sTableName = "BK_ReleasedData";
                SQLString = "SELECT [EXAMPLCNO], [EXAMPLCNAME], [EXAMNO], [ITEMNO], [ITEMNAME], [ITEMCLASSNAME], [SUBNAME], [SUBJECTNAME], [APNAME], [EXAMCLASSNAME], [CLASSROOMNO], [CLASSROOMNAME], [CLASSNAME], [SEATNO], [ID], [NAME], [PASSWORD], [EXAMDATE], [DIRADD], [FileRouteAdd], [MODEL], [COURSENUM], [SKILLNUM], [COURSEDIS], [SKILLDIS], [BGNTIME], [ENDTIME], [COURSETIME], [SKILLTIME], [CourseScore], [SkillScore], [ISABSET], [CARDID], [CARDPASS], [PCNAME], [CourseSPENDTIME], [SPENDTIME], [REMARK1], [REMARK2], [REMARK3], [REMARK4], [REMARK5], [REMARK6], [REMARK7], [REMARK8], [REMARK9], [autoscore], [SkillAutoScore], [UPDATESTATUS], [SOURCEDATA], [SubjectNo], [StudentID], [CEntryName], [tmpID], [tmpName] INTO BK_ReleasedData FROM Examinee";
                CreateTable(mdbConn, dtTable, sTableName, SQLString);

                sTableName = "TeamingLog";
                SQLString = "create table TeamingLog(" +
                            "[ItemNo] TEXT(50) WITH COMPRESSION," +
                            "[ItemName] TEXT(200) WITH COMPRESSION," +
                            "[Status] TEXT(50) WITH COMPRESSION," +
                            "[UpdateDate] datetime," +
                            "[DataSource] TEXT(200) WITH COMPRESSION," +
                            "[Memo] TEXT(200) WITH COMPRESSION)";
                CreateTable(mdbConn, dtTable, sTableName, SQLString);

                sTableName = "ModifyLog";
                // ModifyLog stores each edited field twice, in a plain column and in an N_
                // prefixed column. MergeModifyLog and GetAllModifyLog use these same column names.
                SQLString = "create table ModifyLog(" +
                            "[ID] TEXT(50) WITH COMPRESSION," +
                            "[Name] TEXT(20) WITH COMPRESSION," +
                            "[SubName] TEXT(50) WITH COMPRESSION," +
                            "[ExamNo] TEXT(20) WITH COMPRESSION," +
                            "[BgnTime] TEXT(4) WITH COMPRESSION," +
                            "[EndTime] TEXT(4) WITH COMPRESSION," +
                            "[CourseTime] TEXT(3) WITH COMPRESSION," +
                            "[SkillTime] TEXT(3) WITH COMPRESSION," +
                            "[ExamPlaceNo] TEXT(7) WITH COMPRESSION," +
                            "[ClassRoomName] TEXT(100) WITH COMPRESSION," +
                            "[ExamPaperNo] TEXT(8) WITH COMPRESSION," +
                            "[SkillAutoScore] BIT DEFAULT 0 NOT NULL," +
                            "[ISABSET] TEXT(20) WITH COMPRESSION," +
                            "[N_ID] TEXT(20) WITH COMPRESSION," +
                            "[N_Name] TEXT(20) WITH COMPRESSION," +
                            "[N_SubName] TEXT(50) WITH COMPRESSION," +
                            "[N_ExamNo] TEXT(11) WITH COMPRESSION," +
                            "[N_BgnTime] TEXT(4) WITH COMPRESSION," +
                            "[N_EndTime] TEXT(4) WITH COMPRESSION," +
                            "[N_CourseTime] TEXT(3) WITH COMPRESSION," +
                            "[N_SkillTime] TEXT(3) WITH COMPRESSION," +
                            "[N_ClassRoomName] TEXT(100) WITH COMPRESSION," +
                            "[N_ExamPaperNo] TEXT(8) WITH COMPRESSION," +
                            "[N_SkillAutoScore] BIT DEFAULT 0 NOT NULL," +
                            "[N_ISABSET] TEXT(20) WITH COMPRESSION," +
                            "[ModifyTime] datetime," +
                            "[UpdateStatus] TEXT(8) WITH COMPRESSION)";
                CreateTable(mdbConn, dtTable, sTableName, SQLString);

                sTableName = "ExamProcessLog";
                SQLString = "create table ExamProcessLog(" +
                            "[PersonalID] TEXT(50) WITH COMPRESSION," +
                            "[ExamPlaceNo] TEXT(7) WITH COMPRESSION ," +
                            "[ExamNo] TEXT(9) WITH COMPRESSION ," +
                            "[LoginType] TEXT(20) WITH COMPRESSION ," +
                            "[LogTime] datetime," +
                            "[ClientIP] TEXT(100) WITH COMPRESSION ," +
                            "[WindowsVersion] TEXT(250) WITH COMPRESSION ," +
                            "[ClientVersion] TEXT(10) WITH COMPRESSION )";
                            CreateTable(mdbConn, dtTable, sTableName, SQLString);

                 // Creating ClientVersion also inserts its two seed rows through the ClientVersion
                 // branch in CreateTable.
                 sTableName = "ClientVersion";
                 SQLString = "create table ClientVersion(" +
                             "[ClientVersion] TEXT(50) WITH COMPRESSION," +
                             "[UseStatus] BIT DEFAULT 0 NOT NULL)";
                     CreateTable(mdbConn, dtTable, sTableName, SQLString);

                 sTableName = "ExamPaperRelation";
                 // ExamPaperRelation is filled with the distinct combinations of these
                 // paper-related Examinee columns at the moment it is first created. Later changes
                 // to Examinee are not carried over, because the table is never rebuilt here.
                 SQLString = "SELECT Distinct SubName, " +
                                "APName, ExamClassName, ExamNo, ExamDate," +
                                "DirAdd, FileRouteAdd, BgnTime, EndTime, " +
                                "CourseTime, SkillTime INTO ExamPaperRelation FROM Examinee";
                 CreateTable(mdbConn, dtTable, sTableName, SQLString);

                 // log_OfflineScore is the table WriteLogOfflineScore inserts into and
                 // GetLogOfflineScore reads, so this method must have run before either is used.
                 sTableName = "log_OfflineScore";
                 SQLString = "create table log_OfflineScore(" +
                                "EXAMPLCNO TEXT(7) WITH COMPRESSION," +
                                "EXAMNO TEXT(9) WITH COMPRESSION," +
                                "ID TEXT(255) WITH COMPRESSION," +
                                "ScoreResult Integer,ScoreTime datetime," +
                                "Message Memo)";
                 CreateTable(mdbConn, dtTable, sTableName, SQLString);



                 // log_ClientCheck is created with UseStatus, yet the column check after it still
                 // runs. The column snapshot is read after the create, so for a fresh table the
                 // column is found and skipped, and for an older table without UseStatus it is
                 // added.
                 sTableName = "log_ClientCheck";
                 SQLString = "create table log_ClientCheck(" +
                               "[PCName] TEXT(50) WITH COMPRESSION," +
                               "[IPAddress] TEXT(50) WITH COMPRESSION," +
                               "[OSVersion] TEXT(255) WITH COMPRESSION," +
                               "[OfficeVersion] Memo,[UseStatus] BIT DEFAULT 0 )";
                 CreateTable(mdbConn, dtTable, sTableName, SQLString);

                 DataTable dtColumnLogClientCheck = mdbConn.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, new object[] { null, null, "log_ClientCheck", null });
                 sColumnName = "UseStatus";
                 SQLString = "alter table log_ClientCheck add [UseStatus] BIT DEFAULT 0";
                 CreateColumn(mdbConn, dtColumnLogClientCheck, sColumnName, SQLString);
                 

            }
            catch (Exception ex)
            {
                // Wraps failures with the name of the table being created, in the same way as the
                // column block above.
                throw new Exception("Examinee.mdb cannot Append [" + sTableName + "]:" + ex.Message);
            }
            finally
            {
                dtTable.Dispose();
            }
        }
        
        
        /// <summary>
        /// Seeds ClientVersion with two rows, '2.0' with UseStatus 1 and '1.0' with UseStatus 0. It
        /// is called only from CreateTable, right after that table is made. If the second insert
        /// fails, the first row stays inserted.
        /// </summary>
        private static void initClientVersion(OleDbConnection mdbConn)
        {
             OleDbCommand oCmd = new OleDbCommand();
                    oCmd.Connection = mdbConn;
                    try
                    {
                        oCmd.CommandText = "insert into ClientVersion(ClientVersion, UseStatus) Values('2.0',1)";
                        oCmd.ExecuteNonQuery();

                        oCmd.CommandText = "Insert into ClientVersion(ClientVersion, UseStatus) Values('1.0',0)";
                        oCmd.ExecuteNonQuery();
                    }
                    catch (Exception ex)
                    {
                        throw new Exception("Examinee.mdb cannot insert rows into [ClientVersion]:" + ex.Message);
                    }
                    finally
                    {
                        oCmd.Dispose();
                    }
                }


        /// <summary>
        /// Sets ClientStatus to 9 on rows whose IsAbset is '1' and whose ClientStatus is still
        /// null. Rows that already hold a status are untouched, so repeated runs change nothing
        /// further. Errors are ignored here, unlike in the other schema helpers.
        /// </summary>
        private static void initClientStatus(OleDbConnection mdbConn)
        {
            OleDbCommand oCmd = new OleDbCommand("update Examinee set clientStatus=9 where " +
                                                "IsAbset='1' and clientStatus is null", mdbConn);
            try
            {
                oCmd.ExecuteNonQuery();
            }
            catch { }
            finally
            {
                oCmd.Dispose();
            }
        }

        
        /// <summary>
        /// Inserts one ConfigData key/value pair through positional ? parameters and maps a null
        /// key or value to an empty string. It does not look for an existing key first, so callers
        /// that need one row per key go through SetLoginAvailable's update-first path.
        /// </summary>
        public static void AddConfigData(OleDbConnection mdbConn, string sKey, string sValue)
        {
            string sSQLString = "insert into ConfigData(ConfigKey,ConfigValue) Values(?,?)";
            OleDbCommand oCmd = new OleDbCommand(sSQLString, mdbConn);
            oCmd.Parameters.AddWithValue("?", sKey ?? "");
            oCmd.Parameters.AddWithValue("?", sValue ?? "");
            try
            {
                oCmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                throw new Exception("Examinee.mdb cannot add to ConfigData(" + sSQLString + "):" + ex.Message);
            }
            finally
            {
                oCmd.Dispose();
            }
        }

        /// <summary>
        /// Stores the flag as the text '1' or '0' under the M_LoginAvailable key.
        /// </summary>
        public static void SetLoginAvailable(OleDbConnection mdbConn, bool bLoginAvailable)
        {
            OleDbCommand oCmd = new OleDbCommand("update ConfigData set ConfigValue='" +
                (bLoginAvailable ? "1" : "0") + "' where ConfigKey = 'M_LoginAvailable'", mdbConn);
            try
            {
                // ExecuteNonQuery returns the number of rows updated, and zero means the key is
                // absent. The pair is then inserted and the same update runs once more on the new
                // row. Example: on an empty ConfigData, SetLoginAvailable(conn, true) updates 0
                // rows, inserts ('M_LoginAvailable','1'), then updates that row to '1' again.
                if (oCmd.ExecuteNonQuery() == 0)
                {
                  
                  AddConfigData(mdbConn, "M_LoginAvailable", (bLoginAvailable ? "1" : "0"));
                    oCmd.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw new Exception("Examinee.mdb cannot Set [ConfigData].LoginAvailable = " 
                        + (bLoginAvailable ? "1" : "0") + " :" + ex.Message);
            }
            finally
            {
                oCmd.Dispose();
            }
        }

        /// <summary>
        /// Turns the current examinees into test data. It saves backups, gives each examinee a
        /// generated code and resets their session and score fields. BK_ReleasedData is made only
        /// when missing, while BK_Examinee is dropped and copied again on each call, so it holds
        /// Examinee exactly as it was just before this conversion.
        /// </summary>
        public static void ConvertTestData(OleDbConnection mdbConn)
        {
            string sTableName = "BK_ReleasedData";
            // Same select-into as in CheckDBField. Whichever of the two runs first creates
            // BK_ReleasedData, and the other then leaves it alone.
            string sCreateSQL = "SELECT [EXAMPLCNO], [EXAMPLCNAME], [EXAMNO], [ITEMNO], [ITEMNAME], [ITEMCLASSNAME], [SUBNAME], [SUBJECTNAME], [APNAME], [EXAMCLASSNAME], [CLASSROOMNO], [CLASSROOMNAME], [CLASSNAME], [SEATNO], [ID], [NAME], [PASSWORD], [EXAMDATE], [DIRADD], [FileRouteAdd], [MODEL], [COURSENUM], [SKILLNUM], [COURSEDIS], [SKILLDIS], [BGNTIME], [ENDTIME], [COURSETIME], [SKILLTIME], [CourseScore], [SkillScore], [ISABSET], [CARDID], [CARDPASS], [PCNAME], [CourseSPENDTIME], [SPENDTIME], [REMARK1], [REMARK2], [REMARK3], [REMARK4], [REMARK5], [REMARK6], [REMARK7], [REMARK8], [REMARK9], [autoscore], [SkillAutoScore], [UPDATESTATUS], [SOURCEDATA], [SubjectNo], [StudentID], [CEntryName], [tmpID], [tmpName] INTO BK_ReleasedData FROM Examinee";
            CreateTable(mdbConn, mdbConn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, null), sTableName, sCreateSQL);

            sTableName = "BK_Examinee";
            sCreateSQL = "select * into " + sTableName + " from Examinee";
            // CreateTableOverwrite rebuilds BK_Examinee on every call. ConvertReleasedData throws
            // if this table does not exist.
            CreateTableOverwrite(mdbConn, mdbConn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, null), sTableName, sCreateSQL);


            // iTmp is the character code of the letter prefix and starts at 65, which
            // Convert.ToChar turns into 'A'. iSeat counts the rows given codes under the current
            // letter.
            int iTmp = 65;
            int iSeat = 0;
            string sTmp = "";
            // Rows are visited sorted by subject, room, start time and seat, so the codes follow
            // that order. DISTINCT removes only rows that are identical in all six columns.
            string SQLString = "select Distinct SubName, ClassRoomNo, BGNTime, SeatNo, ID, ExamNo from Examinee Order By SubName, ClassRoomNo, BGNTime, SeatNo";
            // GetDataTable reads the whole list before the first update runs, so the updates
            // inside the loop do not change which rows are visited.
            foreach (DataRow dr in GetDataTable(mdbConn, SQLString).Rows)
            {
                iSeat = iSeat + 1;
                // The code is the letter followed by the counter padded to three digits: the first
                // row gets A001 and the 999th gets A999.
                sTmp = (Convert.ToChar(iTmp).ToString()) + iSeat.ToString("000");
                // ID and NAME receive the DoEnDecrypt(..., true) result for the code, while tmpID
                // and tmpName keep the plain code. The same row therefore holds both forms.
                SQLString = "update Examinee set ID='" + CommonFunction.DoEnDecrypt(sTmp, true) + "'";
                SQLString = SQLString + ", NAME='" + CommonFunction.DoEnDecrypt(sTmp, true) + "'";
                // EXAMDATE becomes today's date as yyyyMMdd. The next statement sets BGNTIME to
                // 0100, ENDTIME to 2300, PassWord to '0' and ClientStatus to 0, and clears PCNAME,
                // the scores, the spend times, ISABSET, the login and logout times and
                // ISExistsAggregation.
                SQLString = SQLString + ", EXAMDATE='" + DateTime.Now.ToString("yyyyMMdd") + "'";
                SQLString = SQLString + ", [PassWord]='0', BGNTIME='0100', ENDTIME='2300', PCNAME=NULL, CourseScore=NULL, SkillScore=NULL" +
                                        ", ISABSET=NULL, CourseSPENDTIME=NULL, SPENDTIME=NULL, ClientStatus=0, LoginTime='', LogoutTime='' , ISExistsAggregation=''"; ;
                SQLString = SQLString + ", tmpID='" + sTmp + "'";
                SQLString = SQLString + ", tmpName='" + sTmp + "'";
                // The row is found by the ID and ExamNo that were read before the loop, not by the
                // values just written.
                SQLString = SQLString + " where ID='" + dr["ID"].ToString() + "' and EXAMNO='" + dr["ExamNo"].ToString() + "'";
                mdbConn.Execute(SQLString);
                // After the 999th code for a letter, the counter restarts at 1 under the next
                // letter, so A999 is followed by B001. This advance happens only while iTmp is at
                // most 90.
                if (iSeat == 999 && iTmp <= 90 )
                {
                    iTmp = iTmp + 1;
                    iSeat = 0;
                }
            }
        }

        /// <summary>
        /// Restores Examinee from BK_Examinee. It removes answers and scores for the examinees now
        /// in Examinee, then replaces Examinee with the saved rows. It throws before touching any
        /// table when BK_Examinee does not exist.
        /// </summary>
        public static void ConvertReleasedData(OleDbConnection mdbConn)
        {
            // The check uses a fresh table snapshot, so a BK_Examinee made earlier on this
            // connection is seen.
            if (IsTableExist(mdbConn, mdbConn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, null), "BK_Examinee") == true)
            {
             
                string SQLString = "";
                // The answer and score deletes come first because their subqueries read IDs from
                // Examinee; after Examinee is emptied they would match nothing. SCORE identifies
                // examinees by CardID, while APANS, OAANS and SELANS use ID.
                SQLString = "Delete From APANS where ID in(select ID from Examinee)";
                mdbConn.Execute(SQLString);

                SQLString = "Delete From OAANS where ID in(select ID from Examinee)";
                mdbConn.Execute(SQLString);

                SQLString = "Delete From SELANS where ID in(select ID from Examinee)";
                mdbConn.Execute(SQLString);

                SQLString = "Delete From SCORE where CardID in(select ID from Examinee)";
                mdbConn.Execute(SQLString);

                SQLString = "DELETE FROM Examinee";
                mdbConn.Execute(SQLString);
                
                // INSERT ... SELECT * maps columns by position, so BK_Examinee must have
                // Examinee's column layout, as the select * into in ConvertTestData gives it. The
                // statements run one by one with no transaction, so if one fails, the earlier
                // deletes stay applied.
                SQLString = "INSERT INTO Examinee SELECT * FROM BK_Examinee";
                mdbConn.Execute(SQLString);
            }
            else
            {
                throw new Exception("[BK_Examinee] does not exist.");
            }
        }

        /// <summary>
        /// Loads the CSFAP rows into CSFAP objects through Dapper, which maps each selected column
        /// to a member of the same name. val([NO]) sorts by numeric value, so '10' comes after '9'
        /// and not after '1'.
        /// </summary>
        public static List<CSFAP> GetCSFAPData(OleDbConnection mdbConn)
        {
            string sSQLString = @"select [NO],[TYPE],ANSWER,EPSILON,ERRDSCR,AP_ExamID,AP_NO from CSFAP order by val([NO])";

            // ToList materializes the results, so the returned list does not depend on the
            // connection afterwards.
            var tmpList = mdbConn.Query<CSFAP>(sSQLString).ToList();
            return tmpList;
        }


        /// <summary>
        /// Same loading for CSFSEL, ordered by the numeric value of sortID. The bracketed names are
        /// read as column names.
        /// </summary>
        public static List<CSFSEL> GetCSFSELData(OleDbConnection mdbConn)
        {
            string sSQLString = @"select TNO,TBMP,TOPIC,PROG1,PROG2,PROG3,PROG4,[LEVEL],[TYPE],ANSWER,TNODB,[Attribute],sortID from CSFSEL order by val(sortID)";

            var tmpList = mdbConn.Query<CSFSEL>(sSQLString).ToList();
            return tmpList;
        }

        /// <summary>
        /// Returns one examinee's APANS rows for an exam, ordered by EXAMID. The anonymous object
        /// supplies the two ? values, with ExamNo as p1 for EXAMNO=? and ID as p2 for [ID]=?. Null
        /// arguments become empty strings, which match only rows that hold an empty string.
        /// </summary>
        public static List<APANS> GetAPANSData(OleDbConnection mdbConn, string ID, string ExamNo)
        {
            string sSQLString = "select EXAMPLCNO,EXAMNO,[ID],EXAMID,TNO,ANSWER,SPENDTIME from APANS where EXAMNO=? and [ID]=? order by EXAMID";

            var tmpList = mdbConn.Query<APANS>(sSQLString, new { p1 = ExamNo ?? "", p2 = ID ?? "" }).ToList();
            return tmpList;
        }


        /// <summary>
        /// Same query as GetAPANSData, run against the SELANS table.
        /// </summary>
        public static List<SELANS> GetSELANSData(OleDbConnection mdbConn, string ID, string ExamNo)
        {
            string sSQLString = "select EXAMPLCNO,EXAMNO,[ID],EXAMID,TNO,ANSWER,SPENDTIME from SELANS where EXAMNO=? and [ID]=? order by EXAMID";

            var tmpList = mdbConn.Query<SELANS>(sSQLString, new { p1 = ExamNo ?? "", p2 = ID ?? "" }).ToList();
            return tmpList;
        }

        /// <summary>
        /// Saves a list of APANS answers for one examinee and exam. The probe uses only the first
        /// item's ID and EXAMNO, so all items should share them, and the list must not be empty,
        /// since FirstOrDefault would then return null. Each stored ID is first passed through
        /// DoEnDecrypt(..., true).
        /// </summary>
        public static void WriteSCRAPANS(OleDbConnection mdbConn, List<APANS> tmpList)
        {

            string sSQLString = "select EXAMPLCNO from APANS Where [ID]=? and EXAMNO=?";

            // The probe ID is passed through DoEnDecrypt(..., true) so it matches the form in
            // which the inserts below store IDs.
            DataTable dtTmp = MDBProcess.GetDataTable(mdbConn, sSQLString, CommonFunction.DoEnDecrypt(tmpList.FirstOrDefault().ID, true), tmpList.FirstOrDefault().EXAMNO);
            // When no rows exist yet for this examinee and exam, every item is inserted without
            // per-row checks. For APANS, TNO is always written as a single space.
            if (dtTmp.Rows.Count == 0)
            {
                foreach (APANS apans in tmpList)
                {
                    sSQLString = "insert into APANS(EXAMPLCNO,EXAMNO,[ID],EXAMID,TNO,ANSWER,SPENDTIME) values(?,?,?,?,' ',?,?)";
                    mdbConn.Execute(sSQLString, new
                    {
                        p1 = apans.EXAMPLCNO ?? "",
                        p2 = apans.EXAMNO ?? "",
                        p3 = CommonFunction.DoEnDecrypt(apans.ID, true),
                        p4 = apans.EXAMID,
                        p5 = apans.ANSWER ?? "",
                        p6 = apans.SPENDTIME
                    });
                }
            }
            else
            {
                // When rows already exist, each item updates ANSWER and SPENDTIME on the row with
                // the same ID, EXAMNO and EXAMID. If the update touches no row, the item is
                // inserted instead, so new EXAMIDs are added and existing ones are overwritten.
                // Table rows whose EXAMID is not in the list stay as they are.
                foreach (APANS apans in tmpList)
                {
                    sSQLString = "update APANS set ";
                    sSQLString = sSQLString + "ANSWER = ?, SPENDTIME = ? ";
                    sSQLString = sSQLString + "where [ID]=? and EXAMNO = ? ";
                    sSQLString = sSQLString + "and EXAMID = ?";

                    if (mdbConn.Execute(sSQLString, new
                    {
                        p1 = apans.ANSWER ?? "",
                        p2 = apans.SPENDTIME,
                        p3 = CommonFunction.DoEnDecrypt(apans.ID, true),
                        p4 = apans.EXAMNO ?? "",
                        p5 = apans.EXAMID
                    }) == 0)
                    {
                        //-- Insert into APANS
                        sSQLString = "insert into APANS(EXAMPLCNO,EXAMNO,[ID],EXAMID,TNO,ANSWER,SPENDTIME) values(?,?,?,?,' ',?,?)";
                        mdbConn.Execute(sSQLString, new
                        {
                            p1 = apans.EXAMPLCNO ?? "",
                            p2 = apans.EXAMNO ?? "",
                            p3 = CommonFunction.DoEnDecrypt(apans.ID, true),
                            p4 = apans.EXAMID,
                            p5 = apans.ANSWER ?? "",
                            p6 = apans.SPENDTIME
                        });
                    }
                }
            }
        }

        /// <summary>
        /// Same upsert as WriteSCRAPANS, for SELANS. The difference is that TNO comes from each
        /// item and goes through GetFinalString, so a null or empty TNO is stored as one space.
        /// </summary>
        public static void WriteSCRSELANS(OleDbConnection mdbConn, List<SELANS> tmpList)
        {
            string sSQLString = "select EXAMPLCNO from SELANS Where [ID]=? and EXAMNO=?";

            DataTable dtTmp = MDBProcess.GetDataTable(mdbConn, sSQLString, CommonFunction.DoEnDecrypt(tmpList.FirstOrDefault().ID, true), tmpList.FirstOrDefault().EXAMNO);
            if (dtTmp.Rows.Count == 0)
            {
                foreach (SELANS selans in tmpList)
                {
                    sSQLString = "insert into SELANS(EXAMPLCNO,EXAMNO,[ID],EXAMID,TNO,ANSWER,SPENDTIME) values(?,?,?,?,?,?,?)";
                    mdbConn.Execute(sSQLString, new
                    {
                        p1 = selans.EXAMPLCNO ?? "",
                        p2 = selans.EXAMNO ?? "",
                        p3 = CommonFunction.DoEnDecrypt(selans.ID, true),
                        p4 = selans.EXAMID,
                        p5 = GetFinalString(selans.TNO),
                        p6 = selans.ANSWER ?? "",
                        p7 = selans.SPENDTIME
                    });
                }
            }
            else
            {
                foreach (SELANS selans in tmpList)
                {
                    sSQLString = "update SELANS set ";
                    sSQLString = sSQLString + "ANSWER = ?, SPENDTIME = ?  ";
                    sSQLString = sSQLString + "where [ID]=? and EXAMNO = ? ";
                    sSQLString = sSQLString + "and EXAMID = ?";

                    if (mdbConn.Execute(sSQLString, new
                    {
                        p1 = selans.ANSWER ?? "",
                        p2 = selans.SPENDTIME,
                        p3 = CommonFunction.DoEnDecrypt(selans.ID, true),
                        p4 = selans.EXAMNO ?? "",
                        p5 = selans.EXAMID
                    }) == 0)
                    {
                        //-- Insert into SELANS
                        sSQLString = "insert into SELANS(EXAMPLCNO,EXAMNO,[ID],EXAMID,TNO,ANSWER,SPENDTIME) values(?,?,?,?,?,?,?)";
                        mdbConn.Execute(sSQLString, new
                        {
                            p1 = selans.EXAMPLCNO ?? "",
                            p2 = selans.EXAMNO ?? "",
                            p3 = CommonFunction.DoEnDecrypt(selans.ID, true),
                            p4 = selans.EXAMID,
                            p5 = GetFinalString(selans.TNO),
                            p6 = selans.ANSWER ?? "",
                            p7 = selans.SPENDTIME
                        });
                    }
                }
            }
        }

        /// <summary>
        /// Replaces one examinee's SCORE rows for an exam and type. Rows matching the first item's
        /// cardid, examno and TypeNo are deleted, then every item is inserted. Unlike the answer
        /// writers, this is delete-then-insert, so scores not in the list are removed.
        /// </summary>
        public static void WriteSCRSCORE(OleDbConnection mdbConn, List<SCORE> tmpList)
        {
            string sSQLString = "select examno from SCORE Where cardid=? and examno=? and typeno=?";

            // The probe and the delete use only the first item's keys. Items with a different
            // cardid, examno or TypeNo are inserted without their earlier rows being cleared.
            DataTable dtTmp = MDBProcess.GetDataTable(mdbConn, sSQLString, CommonFunction.DoEnDecrypt(tmpList.FirstOrDefault().cardid, true),
                                tmpList.FirstOrDefault().examno, tmpList.FirstOrDefault().TypeNo);

            // The delete runs only when the probe found rows; the insert loop runs either way. The
            // "+ \"\"" and "?? \"\"" turn a null examno or TypeNo into an empty string, which is
            // also what GetDataTable sends for a null probe value.
            if (dtTmp.Rows.Count > 0)
            {
                sSQLString = "delete from SCORE Where cardid=? and examno=? and typeno=?";
                mdbConn.Execute(sSQLString, new
                {
                    p1 = CommonFunction.DoEnDecrypt(tmpList.FirstOrDefault().cardid, true),
                    p2 = tmpList.FirstOrDefault().examno + "",
                    p3 = tmpList.FirstOrDefault().TypeNo ?? ""
                });
            }

            foreach (SCORE score in tmpList)
            {
                sSQLString = "INSERT INTO SCORE (cardid, examno, examplaceno, serialno, typeno, tno, answer, ans, score, updatedt, updateid, errflag) values(?,?,?,?,?,?,?,?,?,?,?,?)";
                // Each row's values: cardid goes through DoEnDecrypt(..., true), TypeNo, tno and
                // errflag go through GetFinalString so empty values become a space, score and
                // updatedt are written as strings, and updateid falls back to the processed cardid
                // when it is null or empty.
                mdbConn.Execute(sSQLString, new
                {
                    p1 = CommonFunction.DoEnDecrypt(score.cardid, true),
                    p2 = score.examno + "",
                    p3 = score.examplaceno + "",
                    p4 = score.SerialNo,
                    p5 = GetFinalString(score.TypeNo),
                    p6 = GetFinalString(score.tno),
                    p7 = score.answer + "",
                    p8 = score.ans + "",
                    p9 = score.score.ToString(),
                    p10 = score.updatedt + "",
                    p11 = ((score.updateid ?? "") == "") ? CommonFunction.DoEnDecrypt(score.cardid, true) : score.updateid,
                    p12 = GetFinalString(score.errflag)
                });
            }
        }

        /// <summary>
        /// Copies one examinee's APANS rows for an exam from the source connection to the target,
        /// replacing what the target had. The target rows are deleted even when the source has
        /// none, so the target then has no rows for that ID and exam. ID and ExamNo are compared as
        /// given, so they must be in stored form.
        /// </summary>
        public static void AggregateAPANS(OleDbConnection mdbConnScouce, OleDbConnection mdbConnTarget, string ID, string ExamNo)
        {
            string SQLString = "select EXAMPLCNO,EXAMNO,[ID],EXAMID,TNO,ANSWER,SPENDTIME from APANS Where [ID]='" + ID + "' and EXAMNO='" + ExamNo + "'";
            // The source rows are read into memory before the target delete, so the method also
            // works when both arguments are the same connection.
            DataTable tmpDT = GetDataTable(mdbConnScouce, SQLString);
            SQLString = "delete from APANS where ID='" + ID + "' and EXAMNO='" + ExamNo + "'";
            mdbConnTarget.Execute(SQLString);
            foreach (DataRow tmpDR in tmpDT.Rows)
            {
                // Values are built into the SQL text. EXAMID and SPENDTIME are unquoted numbers,
                // ANSWER goes through SqlText so a quote inside an answer is doubled, and the
                // remaining fields are quoted as they are.
                SQLString = "insert into APANS(EXAMPLCNO,EXAMNO,[ID],EXAMID,TNO,ANSWER,SPENDTIME) values(";
                SQLString = SQLString + "'" + tmpDR["EXAMPLCNO"].ToString() + "',";
                SQLString = SQLString + "'" + tmpDR["EXAMNO"].ToString() + "',";
                SQLString = SQLString + "'" + tmpDR["ID"].ToString() + "',";
                SQLString = SQLString + tmpDR["EXAMID"].ToString() + ",";
                SQLString = SQLString + "'" + tmpDR["TNO"].ToString() + "',";
                SQLString = SQLString + "'" + SqlText(tmpDR["ANSWER"].ToString()) + "',";
                SQLString = SQLString + tmpDR["SPENDTIME"].ToString() + ")";
                mdbConnTarget.Execute(SQLString);
            }
        }
        /// <summary>
        /// Same copy as AggregateAPANS, for SELANS.
        /// </summary>
        public static void AggregateSELANS(OleDbConnection mdbConnScouce, OleDbConnection mdbConnTarget, string ID, string ExamNo)
        {
            string SQLString = "select EXAMPLCNO,EXAMNO,[ID],EXAMID,TNO,ANSWER,SPENDTIME from SELANS Where [ID]='" + ID + "' and EXAMNO='" + ExamNo + "'";
            DataTable tmpDT = GetDataTable(mdbConnScouce, SQLString);
            SQLString = "delete from SELANS where ID='" + ID + "' and EXAMNO='" + ExamNo + "'";
            mdbConnTarget.Execute(SQLString);
            foreach (DataRow tmpDR in tmpDT.Rows)
            {
                SQLString = "insert into SELANS(EXAMPLCNO,EXAMNO,[ID],EXAMID,TNO,ANSWER,SPENDTIME) values(";
                SQLString = SQLString + "'" + tmpDR["EXAMPLCNO"].ToString() + "',";
                SQLString = SQLString + "'" + tmpDR["EXAMNO"].ToString() + "',";
                SQLString = SQLString + "'" + tmpDR["ID"].ToString() + "',";
                SQLString = SQLString + tmpDR["EXAMID"].ToString() + ",";
                SQLString = SQLString + "'" + tmpDR["TNO"].ToString() + "',";
                SQLString = SQLString + "'" + SqlText(tmpDR["ANSWER"].ToString()) + "',";
                SQLString = SQLString + tmpDR["SPENDTIME"].ToString() + ")";
                mdbConnTarget.Execute(SQLString);
            }
        }

        /// <summary>
        /// Same copy for OAANS. Every value, including Score, is written as quoted text.
        /// </summary>
        public static void AggregateOAANS(OleDbConnection mdbConnScouce, OleDbConnection mdbConnTarget, string ID, string ExamNo)
        {
            string SQLString = "select ExamplaceNo,ExamNo,[ID],ExamID,Score,[Status] from OAANS Where [ID]='" + ID + "' and EXAMNO='" + ExamNo + "'";
            DataTable tmpDT = GetDataTable(mdbConnScouce, SQLString);
            SQLString = "delete from OAANS where ID='" + ID + "' and EXAMNO='" + ExamNo + "'";
            mdbConnTarget.Execute(SQLString);
            foreach (DataRow tmpDR in tmpDT.Rows)
            {
                SQLString = "insert into OAANS(ExamplaceNo,ExamNo,[ID],ExamID,Score,Status) values(";
                SQLString = SQLString + "'" + tmpDR["ExamplaceNo"].ToString() + "',";
                SQLString = SQLString + "'" + tmpDR["ExamNo"].ToString() + "',";
                SQLString = SQLString + "'" + tmpDR["ID"].ToString() + "',";
                SQLString = SQLString + "'" + tmpDR["ExamID"].ToString() + "',";
                SQLString = SQLString + "'" + tmpDR["Score"].ToString() + "',";
                SQLString = SQLString + "'" + tmpDR["Status"].ToString() + "')";
                mdbConnTarget.Execute(SQLString);
            }
        }

        /// <summary>
        /// Builds SCORE rows of type TypeNo from the source's OAANS rows for one examinee and exam,
        /// and returns the sum of their Score. When the source has no OAANS rows, the target's
        /// SCORE is left alone and 0 is returned. Otherwise the target rows for that ID, exam and
        /// type are replaced by one row per OAANS row, plus a zero row for each item number from 1
        /// to ItemCount that had no row.
        /// </summary>
        public static double AggregateSCOREfromOA(OleDbConnection mdbConnScouce, OleDbConnection mdbConnTarget, string ID, string ExamNo, int ItemCount, string TypeNo)
        {
            double dScore = 0;
            string SQLString = "select ExamplaceNo,ExamNo,[ID],ExamID,Score,[Status] from OAANS Where [ID]='" + ID + "' and EXAMNO='" + ExamNo + "'";
            DataTable tmpDT = GetDataTable(mdbConnScouce, SQLString);

            if (tmpDT != null && tmpDT.Rows.Count > 0)
            {
                // intCount marks which ExamID values were seen. It has ItemCount + 1 slots, so
                // indexes 1 through ItemCount are used directly. An ExamID outside 0 through
                // ItemCount throws IndexOutOfRangeException.
                int[] intCount = new int[ItemCount + 1];
                // The delete happens only on this branch, so an examinee with no OAANS rows keeps
                // any SCORE rows of this type that the target already has.
                SQLString = "delete from SCORE where CardID='" + ID + "' and EXAMNO='" + ExamNo + "' and TypeNo='" + TypeNo + "'";
                mdbConnTarget.Execute(SQLString);
                string sExamplaceNo = "";
                foreach (DataRow tmpDR in tmpDT.Rows)
                {
                    intCount[Convert.ToInt32(tmpDR["ExamID"])] = 1;
                    // The exam place of the last row read is kept for the filler rows below.
                    sExamplaceNo = tmpDR["ExamplaceNo"].ToString() + "";
                    SQLString = "INSERT INTO SCORE (cardid, examno, examplaceno, serialno, typeno, tno, answer, ans, score, updatedt, updateid, errflag) values(";
                    SQLString = SQLString + "'" + tmpDR["ID"].ToString() + "',";
                    SQLString = SQLString + "'" + tmpDR["ExamNo"].ToString() + "',";
                    SQLString = SQLString + "'" + tmpDR["ExamplaceNo"].ToString() + "',";
                    // ExamID becomes serialno. tno, answer, ans, updateid and errflag are each
                    // filled with a full-width space, and updatedt is today's date as yyyy/MM/dd
                    // text.
                    SQLString = SQLString + "'" + tmpDR["ExamID"].ToString() + "',";
                    SQLString = SQLString + "'" + TypeNo + "', '　', '　', '　',";
                    SQLString = SQLString + "'" + tmpDR["Score"].ToString() + "',";
                    SQLString = SQLString + "'" + DateTime.Now.ToString("yyyy/MM/dd") + "', '　', '　')";
                    mdbConnTarget.Execute(SQLString);
                    dScore = dScore + Convert.ToDouble(tmpDR["Score"].ToString() + "");
                }

                // Example: ItemCount 3 with OAANS rows ExamID 1 (score 5) and ExamID 3 (score 2)
                // gives SCORE serials 1 and 3 with those scores, then serial 2 with score 0; the
                // method returns 7.
                for (int itmp = 1; itmp <= ItemCount; itmp++)
                {
                    if (intCount[itmp] != 1)
                    {
                        SQLString = "INSERT INTO SCORE (cardid, examno, examplaceno, serialno, typeno, tno, answer, ans, score, updatedt, updateid, errflag) values(";
                        SQLString = SQLString + "'" + ID + "',";
                        SQLString = SQLString + "'" + ExamNo + "',";
                        SQLString = SQLString + "'" + sExamplaceNo + "',";
                        SQLString = SQLString + "'" + itmp.ToString() + "',";
                        SQLString = SQLString + "'" + TypeNo + "', '　', '　', '　',";
                        SQLString = SQLString + "'" + "0" + "',";
                        SQLString = SQLString + "'" + DateTime.Now.ToString("yyyy/MM/dd") + "', '　', '　')";
                        mdbConnTarget.Execute(SQLString);
                    }
                }
            }

            // dScore is 0 when no OAANS rows were found. The zero filler rows add nothing to it.
            return dScore;
        }

        /// <summary>
        /// Copies the SCORE rows of one type for an examinee and exam from source to target, and
        /// returns the sum of their Score. As in the other Aggregate methods, the target rows are
        /// deleted first even when the source has none, which returns 0 and leaves the target empty
        /// for that key.
        /// </summary>
        public static double AggregateSCORE(OleDbConnection mdbConnScouce, OleDbConnection mdbConnTarget, string ID, string ExamNo, int ItemCount, string TypeNo)
        {
            double dScore = 0;
            string SQLString = "select cardid, examno, examplaceno, serialno, typeno, tno, answer, ans, score, updatedt, updateid, errflag from SCORE Where [cardid]='"
                                + ID + "' and examno='" + ExamNo + "' and typeno='" + TypeNo + "'";
            // The rows are read before the delete, so the same connection may be passed as source
            // and target.
            DataTable tmpDT = GetDataTable(mdbConnScouce, SQLString);
            SQLString = "delete from SCORE where [cardid]='" + ID + "' and examno='" + ExamNo + "' and typeno='" + TypeNo + "'";
            mdbConnTarget.Execute(SQLString);
            foreach (DataRow tmpDR in tmpDT.Rows)
            {
                SQLString = "INSERT INTO SCORE (cardid, examno, examplaceno, serialno, typeno, tno, answer, ans, score, updatedt, updateid, errflag) values(";
                SQLString = SQLString + "'" + tmpDR["cardid"].ToString() + "',";
                SQLString = SQLString + "'" + tmpDR["examno"].ToString() + "',";
                SQLString = SQLString + "'" + tmpDR["examplaceno"].ToString() + "',";
                // serialno and Score are written unquoted as numbers. typeno is taken from the
                // TypeNo argument, which equals the source value because the select filters on it.
                SQLString = SQLString + tmpDR["serialno"].ToString() + ",";
                SQLString = SQLString + "'" + TypeNo + "', '" + tmpDR["tno"].ToString() + "', '" + tmpDR["answer"].ToString() + "', '" + tmpDR["ans"].ToString() + "',";
                SQLString = SQLString + tmpDR["Score"].ToString() + ",";
                // updatedt is rewritten as yyyy/MM/dd HH:mm:ss. Convert.ToDateTime throws on a
                // null updatedt, which stops the copy partway, after the delete.
                SQLString = SQLString + "'" + Convert.ToDateTime(tmpDR["updatedt"]).ToString("yyyy/MM/dd HH:mm:ss") + "', '" + tmpDR["updateid"].ToString() + "', '" + tmpDR["errflag"].ToString() + "')";
                mdbConnTarget.Execute(SQLString);
                dScore = dScore + Convert.ToDouble(tmpDR["Score"].ToString() + "");
            }


            return dScore;
        }

        /// <summary>
        /// Returns all SCORE rows under upper-case column names. It adds two empty columns, OLDANS
        /// and EXAMPAPERNO, and cuts ERRFLAG to its first character with spaces trimmed, so 'AB'
        /// comes back as 'A'. CARDID and UPDATEID are then converted in memory with
        /// DoEnDecrypt(..., false); the database is not changed.
        /// </summary>
        public static DataTable GetAllScore(OleDbConnection mdbConn)
        {
            string SQLString = "select cardid as CARDID, examno as EXAMNO, examplaceno as EXAMPLACENO, serialno as SERIALNO, typeno as TYPENO, tno as TNO, answer as ANSWER, ans as ANS, '' as OLDANS, score as SCORE, updatedt as UPDATEDT, updateid as UPDATEID, trim(left(errflag,1)) as ERRFLAG, '' as EXAMPAPERNO from SCORE";

            DataTable tmpDT = GetDataTable(mdbConn, SQLString);
            // Blank or whitespace-only values are left as they are and not passed to DoEnDecrypt.
            // The edits mark the rows as Modified in the returned table.
            foreach (DataRow tmpDR in tmpDT.Rows)
            {
                tmpDR.BeginEdit();
                if ((tmpDR["CARDID"].ToString() ?? "").Trim() != "")
                {
                    tmpDR["CARDID"] = CommonFunction.DoEnDecrypt(tmpDR["CARDID"].ToString(), false);
                }
                if((tmpDR["UPDATEID"].ToString() ?? "").Trim() != "")
                {
                    tmpDR["UPDATEID"] = CommonFunction.DoEnDecrypt(tmpDR["UPDATEID"].ToString(), false);
                }
                tmpDR.EndEdit();
              
            }
            return tmpDT;
        }

        /// <summary>
        /// Returns all SELANS rows, with ID converted in memory by DoEnDecrypt(..., false) and an
        /// empty EXAMPAPERNO column added.
        /// </summary>
        public static DataTable GetAllSELANS(OleDbConnection mdbConn)
        {
            string SQLString = "select EXAMPLCNO,EXAMNO,[ID],EXAMID,TNO,ANSWER,SPENDTIME, '' as EXAMPAPERNO from SELANS";
            DataTable tmpDT = GetDataTable(mdbConn, SQLString);
            foreach (DataRow tmpDR in tmpDT.Rows)
            {
                tmpDR.BeginEdit();
                if ((tmpDR["ID"].ToString() ?? "").Trim() != "")
                {
                    tmpDR["ID"] = CommonFunction.DoEnDecrypt(tmpDR["ID"].ToString(), false);
                }
                tmpDR.EndEdit();
            }
            return tmpDT;
        }

        /// <summary>
        /// Returns all OAANS rows with the same ID conversion. Empty TNO and EXAMPAPERNO columns
        /// are added, so the result has those two columns like GetAllSELANS and GetAllAPANS.
        /// </summary>
        public static DataTable GetAllOAANS(OleDbConnection mdbConn)
        {
            string SQLString = "select ExamplaceNo,ExamNo,[ID],ExamID,'' as TNO,Score,Status, '' as EXAMPAPERNO from OAANS";
            DataTable tmpDT = GetDataTable(mdbConn, SQLString);
            foreach (DataRow tmpDR in tmpDT.Rows)
            {
                tmpDR.BeginEdit();
                if ((tmpDR["ID"].ToString() ?? "").Trim() != "")
                {
                    tmpDR["ID"] = CommonFunction.DoEnDecrypt(tmpDR["ID"].ToString(), false);
                }
                tmpDR.EndEdit();
            }
            return tmpDT;
        }

        /// <summary>
        /// Returns all APANS rows, with ID converted in memory in the same way as GetAllSELANS.
        /// </summary>
        public static DataTable GetAllAPANS(OleDbConnection mdbConn)
        {
            string SQLString = "select EXAMPLCNO,EXAMNO,[ID],EXAMID,TNO,ANSWER,SPENDTIME, '' as EXAMPAPERNO from APANS";
            DataTable tmpDT = GetDataTable(mdbConn, SQLString);
            foreach (DataRow tmpDR in tmpDT.Rows)
            {
                tmpDR.BeginEdit();
                if ((tmpDR["ID"].ToString() ?? "").Trim() != "")
                {
                    tmpDR["ID"] = CommonFunction.DoEnDecrypt(tmpDR["ID"].ToString(), false);
                }
                tmpDR.EndEdit();
            }
            return tmpDT;
        }

        /// <summary>
        /// Returns ModifyLog as stored, with no ID conversion. SkillAutoScore and N_SkillAutoScore
        /// are not part of the select.
        /// </summary>
        public static DataTable GetAllModifyLog(OleDbConnection mdbConn)
        {
            string SQLString = "select [ID], [Name], SubName, ExamNo, BgnTime, EndTime, CourseTime, SkillTime, ExamPlaceNo, ClassRoomName, ExamPaperNo, ISABSET, N_ID, N_Name, N_SubName, N_ExamNo, N_BgnTime, N_EndTime, N_CourseTime, N_SkillTime, N_ClassRoomName, N_ExamPaperNo, N_ISABSET,ModifyTime, UpdateStatus from ModifyLog";
            return GetDataTable(mdbConn, SQLString);
        }
        
        /// <summary>
        /// Appends one row to log_Examinee, first creating that table if the database lacks it, so
        /// the table appears on first use and not in CheckDBField. LogTime comes from the
        /// database's Now() at insert time.
        /// </summary>
        public static void WriteLogTable(OleDbConnection mdbConn, string PID, string ExamPlaceNo, string ExamNo, string ID, int ClientStatus, string sActionTime)
        {
            try
            {
                string sCreateSQL = "create table log_Examinee(" +
                                    "PID TEXT(255) WITH COMPRESSION," +
                                    "EXAMPLCNO TEXT(7) WITH COMPRESSION," +
                                    "EXAMNO TEXT(9) WITH COMPRESSION," +
                                    "ID TEXT(255) WITH COMPRESSION," +
                                    "ClientStatus Integer,LogTime datetime)";

                // A new table snapshot is taken on every call, so each log entry costs one schema
                // read.
                DataTable dt_1 = mdbConn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, null);
                CreateTable(mdbConn, dt_1, "log_Examinee", sCreateSQL);
                
                dt_1.Dispose();
            }
            catch (Exception ex)
            {
                throw new Exception("Examinee.mdb cannot Append [log_Examinee]:" + ex.Message);
            }

            // The five ? parameters are added in the order of the column list. Nulls become empty
            // strings, and ClientStatus is bound as an integer.
            OleDbCommand oCmd = new OleDbCommand("insert into log_Examinee(PID,EXAMPLCNO,EXAMNO,ID,ClientStatus,LogTime) "
                                                      + "values(?,?,?,?,?,Now())", mdbConn);
            oCmd.Parameters.AddWithValue("?", PID ?? "");
            oCmd.Parameters.AddWithValue("?", ExamPlaceNo ?? "");
            oCmd.Parameters.AddWithValue("?", ExamNo ?? "");
            oCmd.Parameters.AddWithValue("?", ID ?? "");
            oCmd.Parameters.AddWithValue("?", ClientStatus);

            try
            {
                oCmd.ExecuteNonQuery();   
            }
            catch (Exception ex)
            {
                throw new Exception("Examinee.mdb cannot add Log to [log_Examinee]:" + ex.Message);
            }
            finally
            {
                oCmd.Dispose();
            }
        }

        /// <summary>
        /// Appends one log_OfflineScore row with ScoreTime taken from Now(). Because CheckDBField
        /// creates log_OfflineScore, it must have run on this database first.
        /// </summary>
        public static void WriteLogOfflineScore(OleDbConnection mdbConn, string ExamPlaceNo, string ExamNo, string ID, int ScoreResult, string message)
        {
            OleDbCommand oCmd = new OleDbCommand("insert into log_OfflineScore(EXAMPLCNO,EXAMNO,[ID],ScoreResult,ScoreTime,Message) values(" +
                "?,?,?,?,Now(),?)", mdbConn);
            oCmd.Parameters.AddWithValue("?", ExamPlaceNo ?? "");
            oCmd.Parameters.AddWithValue("?", ExamNo ?? "");
            oCmd.Parameters.AddWithValue("?", ID ?? "");
            oCmd.Parameters.AddWithValue("?", ScoreResult);
            oCmd.Parameters.AddWithValue("?", message ?? "");
            try
            {
                oCmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                throw new Exception("Examinee.mdb cannot add Log to [log_OfflineScore]:" + ex.Message);
            }
            finally
            {
                oCmd.Dispose();
            }

        }

        /// <summary>
        /// Returns every log_OfflineScore row, unfiltered and in no particular order.
        /// </summary>
        public static DataTable GetLogOfflineScore(OleDbConnection mdbConn)
        {
            string SQLString = "select EXAMPLCNO,EXAMNO,[ID],ScoreResult,ScoreTime,Message from log_OfflineScore";
            return GetDataTable(mdbConn, SQLString);
        }

        /// <summary>
        /// Runs strSQL and returns the rows in a new DataTable owned by the caller. Each extra
        /// value becomes a positional ? parameter in the order given, and null is sent as an empty
        /// string, so the values must follow the order of the ? marks in strSQL.
        /// </summary>
        internal static DataTable GetDataTable(OleDbConnection mdbConn, string strSQL, params object[] values)
        {
            OleDbCommand oCmd = new OleDbCommand();
            OleDbDataAdapter oDA = new OleDbDataAdapter();
            DataTable oDT = new DataTable();
            try
            {
                oCmd.CommandText = strSQL;
                oCmd.Connection = mdbConn;
                foreach (object value in values)
                {
                    oCmd.Parameters.AddWithValue("?", value ?? "");
                }
                oDA.SelectCommand = oCmd;
                // Fill opens the connection if it is closed and closes it again afterwards, so
                // this helper also works on a closed connection.
                oDA.Fill(oDT);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // The command and adapter are disposed here. The filled DataTable is returned and
                // must be disposed by the caller, as MergeDB does.
                oDA.Dispose();
                oCmd.Dispose();
            }
            return oDT;
        }
        /// <summary>
        /// Returns a single space for null or an empty string and returns any other input
        /// unchanged: "" becomes " " and "A" stays "A". The SCORE and SELANS inserts use it so
        /// those text columns get at least one character.
        /// </summary>
        private static string GetFinalString(string sInput)
        {
            string sResult = sInput;
            try
            {
                if ((sResult == null) || (sResult == ""))
                {
                    sResult = " ";
                }
            }
            catch { }
            return sResult;
        }

        /// <summary>
        /// Escapes text for a single-quoted SQL literal by doubling each quote, so it's becomes
        /// it''s. Null becomes an empty string.
        /// </summary>
        private static string SqlText(string sInput)
        {
            return (sInput ?? "").Replace("'", "''");
        }

        /// <summary>
        /// Merges examinees and their results from mdbSource into mdbConn. Only source Examinee
        /// rows whose ISABSET is '1' are merged, but SELANS, OAANS, SCORE, APANS and the distinct
        /// ModifyLog rows are read whole into memory once and filtered per examinee. For each
        /// examinee, the Examinee row is upserted first, then the tables chosen by Model, then
        /// ModifyLog.
        /// </summary>
        public static void MergeDB(OleDbConnection mdbSource, OleDbConnection mdbConn)
        {
            string strCMD = "";
            string drID = "";
            string drEncyID = "";
            string exampNo = "";

            
            // This column list matches what MergeExaminee reads, including every column
            // CheckDBField adds, so the source database must already have them.
            string sSQLString = "select EXAMPLCNO, EXAMPLCNAME, ExamNo, ItemNo, ItemName, ItemClassName, SUBNAME, SubjectName, APName, EXAMCLASSNAME, ClassroomNo, ClassroomName, classname, SeatNo, [ID], [NAME], [PASSWORD], ExamDate, DIRADD, FileRouteAdd, Model, CourseNum, SkillNum, CourseDis, SkillDis, bgntime, endtime, Coursetime, SkillTime, CourseScore, SkillScore, ISABSET, CARDID, CARDPASS,PCNAME, CourseSPENDTIME, SPENDTIME, REMARK1, REMARK2, REMARK3, REMARK4, REMARK5, REMARK6, REMARK7, REMARK8, REMARK9, AutoScore, SkillAutoScore,[UPDATESTATUS], SOURCEDATA, SubjectNo, studentid, CEntryName, SkillSubNum, IsExaming, LoginTime, LogoutTime, tmpID, tmpName, ISExistsScoreReport, ISExistsAnswerFiles, ISExistsAggregation, ClientStatus, IsSecondLogin from Examinee where ISABSET='1' ";
            DataTable myDT = GetDataTable(mdbSource, sSQLString);

            sSQLString = "select EXAMPLCNO,EXAMNO,[ID],EXAMID,TNO,ANSWER,SPENDTIME from SELANS";
            DataTable mySelDT = GetDataTable(mdbSource, sSQLString);

            sSQLString = "select ExamplaceNo,ExamNo,[ID],ExamID,Score,[Status] from OAANS";
            DataTable myOAscDT = GetDataTable(mdbSource, sSQLString);

            sSQLString = "select cardid, examno, examplaceno, serialno, typeno, tno, answer, ans, score, updatedt, updateid, errflag from SCORE";
            DataTable myScrDT = GetDataTable(mdbSource, sSQLString);
            
            sSQLString = "select EXAMPLCNO,EXAMNO,[ID],EXAMID,TNO,ANSWER,SPENDTIME from APANS";
            DataTable myAScrDT = GetDataTable(mdbSource, sSQLString);

            sSQLString = "select Distinct [ID], [Name], SubName, ExamNo, BgnTime, EndTime, CourseTime, SkillTime, ExamPlaceNo, ClassRoomName, ExamPaperNo, SkillAutoScore, ISABSET, N_ID, N_Name, N_SubName, N_ExamNo, N_BgnTIme, N_EndTIme, N_CourseTime, N_SkillTime, N_ClassRoomName, N_ExamPaperNo, N_SkillAutoScore, N_ISABSET, ModifyTime, UpdateStatus from ModifyLog";
            DataTable myMLDT = GetDataTable(mdbSource, sSQLString);

            try
            {
                // Examinees are processed one at a time. An exception stops the loop, and the
                // examinees merged before it stay merged.
                foreach (DataRow dr in myDT.Rows)
                {
                    MergeExaminee(dr, mdbConn);
                    strCMD = dr["Model"].ToString();
                    drEncyID = dr["ID"].ToString();
                    // drEncyID is the ID exactly as stored in Examinee. drID is its
                    // DoEnDecrypt(..., false) form and is used only for ModifyLog.
                    drID = CommonFunction.DoEnDecrypt(drEncyID, false);
                    exampNo = dr["ExamNo"].ToString();
                    // Model is read one character at a time, so it must be at least two characters
                    // long for Substring(1, 1). A second character of '1' merges SELANS and SCORE
                    // type '1', but only when CourseNum and Coursetime are both above 0.
                    if (strCMD.Substring(1, 1) == "1")
                    {
                        // An empty CourseNum or Coursetime counts as 0, so Convert.ToInt32 does
                        // not fail on it. A non-numeric value still throws.
                        if (Convert.ToInt32(dr["CourseNum"].ToString() == "" ? "0" : dr["CourseNum"].ToString()) > 0)
                        {
                            if (Convert.ToInt32(dr["Coursetime"].ToString() == "" ? "0" : dr["Coursetime"].ToString()) > 0)
                            {
                                MergeSELANS(mySelDT, mdbConn, drEncyID, exampNo);
                                MergeSCORE(myScrDT, mdbConn, drEncyID, exampNo, "1");
                            }
                        }
                    }
                    // The first character picks the skill part: '2' merges OAANS and '3' merges
                    // APANS, each together with SCORE type '2', and only when SkillNum and
                    // SkillTime are above 0. Example: Model '21' with all four counts positive
                    // merges SELANS, SCORE type 1, OAANS and SCORE type 2.
                    if (strCMD.Substring(0, 1) == "2")
                    {
                        if (Convert.ToInt32(dr["SkillNum"].ToString() == "" ? "0" : dr["SkillNum"].ToString()) > 0)
                        {
                            if (Convert.ToInt32(dr["SkillTime"].ToString() == "" ? "0" : dr["SkillTime"].ToString()) > 0)
                            {
                                MergeOAANS(myOAscDT, mdbConn, drEncyID, exampNo);
                                MergeSCORE(myScrDT, mdbConn, drEncyID, exampNo, "2");
                            }
                        }
                    }
                    if (strCMD.Substring(0, 1) == "3")
                    {
                        if (Convert.ToInt32(dr["SkillNum"].ToString() == "" ? "0" : dr["SkillNum"].ToString()) > 0)
                        {
                            if (Convert.ToInt32(dr["SkillTime"].ToString() == "" ? "0" : dr["SkillTime"].ToString()) > 0)
                            {
                                MergeAPANS(myAScrDT, mdbConn, drEncyID, exampNo);
                                MergeSCORE(myScrDT, mdbConn, drEncyID, exampNo, "2");
                            }
                        }
                    }

                    // ModifyLog is matched on drID, while the answer and score tables are matched
                    // on the stored ID. Source ModifyLog rows must therefore carry the converted
                    // form of the ID to be merged.
                    MergeModifyLog(myMLDT, mdbConn, drID, exampNo);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {

                // Every in-memory source table is disposed whether or not the merge finished. Rows
                // already written to mdbConn before a failure stay written.
                if (myMLDT != null)
                {
                    myMLDT.Dispose();
                }
                if (myAScrDT != null)
                {
                    myAScrDT.Dispose();
                }
                if (myScrDT != null)
                {
                    myScrDT.Dispose();
                }
                if (myOAscDT != null)
                {
                    myOAscDT.Dispose();
                }
                if (mySelDT != null)
                {
                    mySelDT.Dispose();
                }
                if (myDT != null)
                {
                    myDT.Dispose();
                }
            }
        }
        
        /// <summary>
        /// Upserts one Examinee row into mdbConn, keyed by EXAMPLCNO, EXAMNO and ID. An existing
        /// row is updated but keeps its EXAMPLCNAME, ItemClassName, classname, SeatNo, PASSWORD,
        /// ExamDate, FileRouteAdd, CARDID, CARDPASS, SOURCEDATA, studentid and CEntryName. A
        /// missing row is inserted with every column.
        /// </summary>
        public static void MergeExaminee(DataRow dr, OleDbConnection mdbConn)
        {
            string SQLString = "select [ID] from Examinee where EXAMPLCNO='" + SqlText(dr["EXAMPLCNO"].ToString()) +
                               "' and EXAMNO='" + SqlText(dr["ExamNo"].ToString()) + "' and ID='" + SqlText(dr["ID"].ToString()) + "'";
            try
            {
                // One or more matching rows leads to an update, and the update's where clause uses
                // the same three keys, so it changes exactly the rows found.
                if (MDBProcess.GetDataTable(mdbConn, SQLString).Rows.Count > 0)
                {
                    SQLString = "update Examinee set ";
                    SQLString = SQLString + "EXAMNO='" + SqlText(dr["ExamNo"].ToString()) + "',";
                    SQLString = SQLString + "ITEMNO='" + SqlText(dr["ITEMNO"].ToString()) + "',";
                    SQLString = SQLString + "ITEMNAME='" + SqlText(dr["ITEMNAME"].ToString()) + "',";
                    SQLString = SQLString + "SUBNAME='" + SqlText(dr["SUBNAME"].ToString()) + "',";
                    SQLString = SQLString + "SubjectName='" + SqlText(dr["SubjectName"].ToString()) + "',";
                    SQLString = SQLString + "APName='" + SqlText(dr["APName"].ToString()) + "',";
                    SQLString = SQLString + "EXAMCLASSNAME='" + SqlText(dr["EXAMCLASSNAME"].ToString()) + "',";
                    SQLString = SQLString + "ClassroomNo='" + SqlText(dr["ClassroomNo"].ToString()) + "',";
                    SQLString = SQLString + "ClassroomName='" + SqlText(dr["ClassroomName"].ToString()) + "',";
                    SQLString = SQLString + "[NAME]='" + SqlText(dr["NAME"].ToString()) + "',";
                    SQLString = SQLString + "DIRADD='" + SqlText(dr["DIRADD"].ToString()) + "',";
                    SQLString = SQLString + "MODEL='" + SqlText(dr["MODEL"].ToString()) + "',";
                    // Numeric columns are written unquoted, and an empty value is replaced by 0,
                    // so a blank COURSENUM becomes COURSENUM=0. DBNull's string form is empty, so
                    // a null also becomes 0.
                    SQLString = SQLString + "COURSENUM=" + (((dr["COURSENUM"].ToString() ?? "") == "") ? "0" : dr["COURSENUM"].ToString()) + ",";
                    SQLString = SQLString + "SKILLNUM=" + (((dr["SKILLNUM"].ToString() ?? "") == "") ? "0" : dr["SKILLNUM"].ToString()) + ",";
                    SQLString = SQLString + "COURSEDIS='" + SqlText(dr["COURSEDIS"].ToString()) + "',";
                    SQLString = SQLString + "SkillDis='" + SqlText(dr["SkillDis"].ToString()) + "',";
                    SQLString = SQLString + "BGNTIME='" + SqlText(dr["BGNTIME"].ToString()) + "',";
                    SQLString = SQLString + "ENDTIME='" + SqlText(dr["ENDTIME"].ToString()) + "',";
                    SQLString = SQLString + "COURSETIME=" + (((dr["COURSETIME"].ToString() ?? "") == "") ? "0" : dr["COURSETIME"].ToString()) + ",";
                    SQLString = SQLString + "SKILLTIME=" + (((dr["SKILLTIME"].ToString() ?? "") == "") ? "0" : dr["SKILLTIME"].ToString()) + ",";
                    SQLString = SQLString + "CourseScore=" + (((dr["CourseScore"].ToString() ?? "") == "") ? "0" : dr["CourseScore"].ToString()) + ",";
                    SQLString = SQLString + "SkillScore=" + (((dr["SkillScore"].ToString() ?? "") == "") ? "0" : dr["SkillScore"].ToString()) + ",";
                    SQLString = SQLString + "ISABSET='" + SqlText(dr["ISABSET"].ToString()) + "',";
                    // PCNAME and the REMARK columns get a single space when they are empty.
                    SQLString = SQLString + "PCNAME='" + SqlText((((dr["PCNAME"].ToString() ?? "") == "") ? " " : dr["PCNAME"].ToString())) + "',";
                    SQLString = SQLString + "CourseSPENDTIME=" + (((dr["CourseSPENDTIME"].ToString() ?? "") == "") ? "0" : dr["CourseSPENDTIME"].ToString()) + ",";
                    SQLString = SQLString + "SPENDTIME=" + (((dr["SPENDTIME"].ToString() ?? "") == "") ? "0" : dr["SPENDTIME"].ToString()) + ",";
                    SQLString = SQLString + "REMARK1='" + SqlText((((dr["REMARK1"].ToString() ?? "") == "") ? " " : dr["REMARK1"].ToString())) + "',";
                    SQLString = SQLString + "REMARK2='" + SqlText((((dr["REMARK2"].ToString() ?? "") == "") ? " " : dr["REMARK2"].ToString())) + "',";
                    SQLString = SQLString + "REMARK3='" + SqlText((((dr["REMARK3"].ToString() ?? "") == "") ? " " : dr["REMARK3"].ToString())) + "',";
                    SQLString = SQLString + "REMARK4='" + SqlText((((dr["REMARK4"].ToString() ?? "") == "") ? " " : dr["REMARK4"].ToString())) + "',";
                    SQLString = SQLString + "REMARK5='" + SqlText((((dr["REMARK5"].ToString() ?? "") == "") ? " " : dr["REMARK5"].ToString())) + "',";
                    SQLString = SQLString + "REMARK6='" + SqlText((((dr["REMARK6"].ToString() ?? "") == "") ? " " : dr["REMARK6"].ToString())) + "',";
                    SQLString = SQLString + "REMARK7='" + SqlText((((dr["REMARK7"].ToString() ?? "") == "") ? " " : dr["REMARK7"].ToString())) + "',";
                    SQLString = SQLString + "REMARK8='" + SqlText((((dr["REMARK8"].ToString() ?? "") == "") ? " " : dr["REMARK8"].ToString())) + "',";
                    SQLString = SQLString + "REMARK9='" + SqlText((((dr["REMARK9"].ToString() ?? "") == "") ? " " : dr["REMARK9"].ToString())) + "',";
                    // The three bit columns are cast straight to bool and written as 1 or 0. A
                    // null in any of them makes the cast throw, and the catch then reports the SQL
                    // built up to that point.
                    SQLString = SQLString + "autoscore=" + ((bool)dr["autoscore"] ? "1" : "0") + ",";
                    SQLString = SQLString + "SkillAutoScore=" + ((bool)dr["SkillAutoScore"] ? "1" : "0") + ",";
                    SQLString = SQLString + "[UPDATESTATUS]='" + SqlText(dr["UPDATESTATUS"].ToString()) + "',";
                    SQLString = SQLString + "SubjectNo='" + SqlText(dr["SubjectNo"].ToString()) + "',";
                    SQLString = SQLString + "IsExaming=" + ((bool)dr["IsExaming"] ? "1" : "0") + ",";
                    SQLString = SQLString + "LoginTime='" + SqlText(dr["LoginTime"].ToString()) + "',";
                    SQLString = SQLString + "LogoutTime='" + SqlText(dr["LogoutTime"].ToString()) + "',";
                    SQLString = SQLString + "tmpID='" + SqlText(dr["tmpID"].ToString()) + "',";
                    SQLString = SQLString + "tmpName='" + SqlText(dr["tmpName"].ToString()) + "',";
                    // SkillSubNum may be DBNull in the source. Both branches write 0 in that case:
                    // the explicit check here, and the empty-string fallback in the else branch.
                    if (dr["SkillSubNum"] == System.DBNull.Value)
                    {
                        SQLString = SQLString + "SkillSubNum=0,";
                    }
                    else
                    {
                        SQLString = SQLString + "SkillSubNum=" + (((dr["SkillSubNum"].ToString() ?? "") == "") ? "0" : dr["SkillSubNum"].ToString()) + ",";
                    }

                    SQLString = SQLString + "ISExistsScoreReport='" + SqlText(dr["ISExistsScoreReport"].ToString()) + "',";
                    SQLString = SQLString + "ISExistsAnswerFiles='" + SqlText(dr["ISExistsAnswerFiles"].ToString()) + "',";
                    SQLString = SQLString + "ISExistsAggregation='" + SqlText(dr["ISExistsAggregation"].ToString()) + "',";
                    SQLString = SQLString + "ClientStatus=" + (((dr["ClientStatus"].ToString() ?? "") == "") ? "0" : dr["ClientStatus"].ToString()) + ",";
                    SQLString = SQLString + "IsSecondLogin='" + SqlText(dr["IsSecondLogin"].ToString()) + "' ";
                    SQLString = SQLString + "where EXAMPLCNO='" + SqlText(dr["EXAMPLCNO"].ToString()) + "' " +
                                "and EXAMNO='" + SqlText(dr["ExamNo"].ToString()) + "' and [ID]='" + SqlText(dr["ID"].ToString()) + "'";
                }
                else
                {
                    // The insert lists every column in the same order as MergeDB's select, and
                    // each value below follows that order.
                    SQLString = "insert into Examinee(" +
                                "EXAMPLCNO, EXAMPLCNAME, ExamNo, ItemNo, ItemName, ItemClassName, " +
                                "SUBNAME, SubjectName, APName, EXAMCLASSNAME, ClassroomNo, ClassroomName, classname, " +
                                "SeatNo, [ID], [NAME], [PASSWORD], ExamDate, DIRADD, FileRouteAdd, Model, CourseNum, SkillNum, " +
                                "CourseDis, SkillDis, bgntime, endtime, Coursetime, SkillTime, CourseScore, SkillScore, ISABSET, CARDID, CARDPASS," +
                                "PCNAME, CourseSPENDTIME, SPENDTIME, REMARK1, REMARK2, REMARK3, REMARK4, REMARK5, REMARK6, REMARK7, REMARK8, REMARK9, AutoScore, SkillAutoScore," +
                                "[UPDATESTATUS], SOURCEDATA, SubjectNo, studentid, CEntryName, SkillSubNum, IsExaming, LoginTime, LogoutTime, tmpID, tmpName, ISExistsScoreReport, ISExistsAnswerFiles, ISExistsAggregation, ClientStatus, IsSecondLogin)" +
                                " values(";
                    SQLString = SQLString + "'" + SqlText(dr["EXAMPLCNO"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["EXAMPLCNAME"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["ExamNo"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["ITEMNO"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["ITEMNAME"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["ItemClassName"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["SUBNAME"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["SubjectName"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["APName"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["EXAMCLASSNAME"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["ClassroomNo"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["ClassroomName"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["classname"].ToString()) + "',";
                    // SeatNo is written unquoted as a number with no empty-value fallback, so the
                    // source row must hold a SeatNo.
                    SQLString = SQLString + dr["SeatNo"].ToString() + ",";
                    SQLString = SQLString + "'" + SqlText(dr["ID"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["NAME"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["PASSWORD"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["ExamDate"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["DIRADD"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["FileRouteAdd"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["MODEL"].ToString()) + "',";
                    SQLString = SQLString + ((dr["COURSENUM"].ToString() ?? "") == "" ? "0" : dr["COURSENUM"].ToString()) + ",";
                    SQLString = SQLString + ((dr["SKILLNUM"].ToString() ?? "") == "" ? "0" : dr["SKILLNUM"].ToString()) + ",";
                    SQLString = SQLString + "'" + SqlText(dr["COURSEDIS"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["SkillDis"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["BGNTIME"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["ENDTIME"].ToString()) + "',";
                    SQLString = SQLString + ((dr["COURSETIME"].ToString() ?? "") == "" ? "0" : dr["COURSETIME"].ToString()) + ",";
                    SQLString = SQLString + ((dr["SKILLTIME"].ToString() ?? "") == "" ? "0" : dr["SKILLTIME"].ToString()) + ",";
                    SQLString = SQLString + ((dr["CourseScore"].ToString() ?? "") == "" ? "0" : dr["CourseScore"].ToString()) + ",";
                    SQLString = SQLString + ((dr["SkillScore"].ToString() ?? "") == "" ? "0" : dr["SkillScore"].ToString()) + ",";
                    SQLString = SQLString + "'" + SqlText(dr["ISABSET"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["CARDID"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["CARDPASS"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(((dr["PCNAME"].ToString() ?? "") == "") ? " " : dr["PCNAME"].ToString()) + "',";
                    SQLString = SQLString + ((dr["CourseSPENDTIME"].ToString() ?? "") == "" ? "0" : dr["CourseSPENDTIME"].ToString()) + ",";
                    SQLString = SQLString + ((dr["SPENDTIME"].ToString() ?? "") == "" ? "0" : dr["SPENDTIME"].ToString()) + ",";
                    SQLString = SQLString + "'" + SqlText(((dr["REMARK1"].ToString() ?? "") == "") ? " " : dr["REMARK1"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(((dr["REMARK2"].ToString() ?? "") == "") ? " " : dr["REMARK2"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(((dr["REMARK3"].ToString() ?? "") == "") ? " " : dr["REMARK3"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(((dr["REMARK4"].ToString() ?? "") == "") ? " " : dr["REMARK4"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(((dr["REMARK5"].ToString() ?? "") == "") ? " " : dr["REMARK5"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(((dr["REMARK6"].ToString() ?? "") == "") ? " " : dr["REMARK6"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(((dr["REMARK7"].ToString() ?? "") == "") ? " " : dr["REMARK7"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(((dr["REMARK8"].ToString() ?? "") == "") ? " " : dr["REMARK8"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(((dr["REMARK9"].ToString() ?? "") == "") ? " " : dr["REMARK9"].ToString()) + "',";
                    SQLString = SQLString + ((bool)dr["autoscore"] ? "1" : "0") + ",";
                    SQLString = SQLString + ((bool)dr["SkillAutoScore"] ? "1" : "0") + ",";
                    SQLString = SQLString + "'" + SqlText(dr["UPDATESTATUS"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["SOURCEDATA"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["SubjectNo"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["studentid"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["CEntryName"].ToString()) + "',";
                    if (dr["SkillSubNum"] == System.DBNull.Value)
                    {
                        SQLString = SQLString + "0,";
                    }
                    else
                    {
                        SQLString = SQLString + ((dr["SkillSubNum"].ToString() ?? "") == "" ? "0" : dr["SkillSubNum"].ToString()) + ",";
                    }
                    SQLString = SQLString + ((bool)dr["IsExaming"] ? "1" : "0") + ",";
                    SQLString = SQLString + "'" + SqlText(dr["LoginTime"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["LogoutTime"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["tmpID"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["tmpName"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["ISExistsScoreReport"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["ISExistsAnswerFiles"].ToString()) + "',";
                    SQLString = SQLString + "'" + SqlText(dr["ISExistsAggregation"].ToString()) + "',";
                    SQLString = SQLString + ((dr["ClientStatus"].ToString() ?? "") == "" ? "0" : dr["ClientStatus"].ToString()) + ",";
                    SQLString = SQLString + "'" + SqlText(dr["IsSecondLogin"].ToString()) + "' ";
                    SQLString = SQLString + ")";
                }
                // Either statement runs through Dapper's Execute on mdbConn, and the number of
                // affected rows is not checked.
                mdbConn.Execute(SQLString);
            }
            catch (Exception ex)
            {
                // The exception message puts the statement ahead of the provider error, so the
                // caller can see which row's SQL was rejected.
                throw new Exception(SQLString + " : " + ex.Message);
            }
        }

        /// <summary>
        /// Replaces the target's SELANS rows for ID and ExamNo with the matching rows of the
        /// preloaded table dt. The filter runs in memory with DataTable.Select. When no source row
        /// matches, the target is left untouched, unlike AggregateSELANS, which clears it.
        /// </summary>
        public static void MergeSELANS(DataTable dt, OleDbConnection mdbConn, string ID, string ExamNo)
        {
            if ((dt == null) || (dt.Rows.Count == 0))
            {
                return;
            }
            DataRow[] tmpDR = dt.Select("ID='" + ID + "' and EXAMNO='" + ExamNo + "'");
            if ((tmpDR != null) && (tmpDR.Length > 0))
            {
                string sSQLString = "delete from SELANS where ID='" + ID + "' and EXAMNO='" + ExamNo + "'";
                mdbConn.Execute(sSQLString);
                foreach (DataRow myDataRow in tmpDR)
                {
                    sSQLString = "insert into SELANS(EXAMPLCNO,EXAMNO,[ID],EXAMID,TNO,ANSWER,SPENDTIME) values(";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["EXAMPLCNO"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["EXAMNO"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["ID"].ToString()) + "',";
                    // EXAMID and SPENDTIME are unquoted numbers; the text fields go through
                    // SqlText.
                    sSQLString = sSQLString + myDataRow["EXAMID"].ToString() + ",";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["TNO"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["ANSWER"].ToString()) + "',";
                    sSQLString = sSQLString + myDataRow["SPENDTIME"].ToString() + ")";
                    mdbConn.Execute(sSQLString);
                }
            }
        }
        /// <summary>
        /// Same replacement as MergeSELANS, for APANS.
        /// </summary>
        public static void MergeAPANS(DataTable dt, OleDbConnection mdbConn, string ID, string ExamNo)
        {
            if ((dt == null) || (dt.Rows.Count == 0))
            {
                return;
            }
            DataRow[] tmpDR = dt.Select("ID='" + ID + "' and EXAMNO='" + ExamNo + "'");
            if ((tmpDR != null) && (tmpDR.Length > 0))
            {
                string sSQLString = "delete from APANS where ID='" + ID + "' and EXAMNO='" + ExamNo + "'";
                mdbConn.Execute(sSQLString);
                foreach (DataRow myDataRow in tmpDR)
                {
                    sSQLString = "insert into APANS(EXAMPLCNO,EXAMNO,[ID],EXAMID,TNO,ANSWER,SPENDTIME) values(";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["EXAMPLCNO"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["EXAMNO"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["ID"].ToString()) + "',";
                    sSQLString = sSQLString + myDataRow["EXAMID"].ToString() + ",";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["TNO"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["ANSWER"].ToString()) + "',";
                    sSQLString = sSQLString + myDataRow["SPENDTIME"].ToString() + ")";
                    mdbConn.Execute(sSQLString);
                }
            }
        }

        /// <summary>
        /// Same pattern for OAANS. All six values are written as quoted text through SqlText.
        /// </summary>
        public static void MergeOAANS(DataTable dt, OleDbConnection mdbConn, string ID, string ExamNo)
        {
            if ((dt == null) || (dt.Rows.Count == 0))
            {
                return;
            }
            DataRow[] tmpDR = dt.Select("ID='" + ID + "' and EXAMNO='" + ExamNo + "'");
            if ((tmpDR != null) && (tmpDR.Length > 0))
            {
                string sSQLString = "delete from OAANS where ID='" + ID + "' and EXAMNO='" + ExamNo + "'";
                mdbConn.Execute(sSQLString);
                foreach (DataRow myDataRow in tmpDR)
                {
                    sSQLString = "insert into OAANS(ExamplaceNo,ExamNo,[ID],ExamID,Score,Status) values(";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["ExamplaceNo"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["ExamNo"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["ID"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["ExamID"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["Score"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["Status"].ToString()) + "')";
                    mdbConn.Execute(sSQLString);
                }
            }
        }

        /// <summary>
        /// Same pattern for SCORE, filtered by cardid, examno and typeno. The typeno written is the
        /// TypeNo argument. updatedt is rewritten as yyyy/MM/dd HH:mm:ss, so a null updatedt makes
        /// Convert.ToDateTime throw after the delete has run.
        /// </summary>
        public static void MergeSCORE(DataTable dt, OleDbConnection mdbConn, string ID, string ExamNo, string TypeNo)
        {
            if ((dt == null) || (dt.Rows.Count == 0))
            {
                return;
            }
            DataRow[] tmpDR = dt.Select("cardid='" + ID + "' and examno='" + ExamNo + "' and typeno='" + TypeNo + "'");
            if ((tmpDR != null) && (tmpDR.Length > 0))
            {
                string sSQLString = "delete from SCORE where [cardid]='" + ID + "' and examno='" + ExamNo + "' and typeno='" + TypeNo + "'";
                mdbConn.Execute(sSQLString);
                foreach (DataRow myDataRow in tmpDR)
                {
                    sSQLString = "INSERT INTO SCORE (cardid, examno, examplaceno, serialno, typeno, tno, answer, ans, score, updatedt, updateid, errflag) values(";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["cardid"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["examno"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["examplaceno"].ToString()) + "',";
                    // serialno and Score are unquoted numbers; the text columns go through
                    // SqlText.
                    sSQLString = sSQLString + myDataRow["serialno"].ToString() + ",";
                    sSQLString = sSQLString + "'" + TypeNo + "', '" + SqlText(myDataRow["tno"].ToString()) + "', '" + SqlText(myDataRow["answer"].ToString()) + "', '" + SqlText(myDataRow["ans"].ToString()) + "',";
                    sSQLString = sSQLString + myDataRow["Score"].ToString() + ",";
                    sSQLString = sSQLString + "'" + Convert.ToDateTime(myDataRow["updatedt"]).ToString("yyyy/MM/dd HH:mm:ss") + "', '" + SqlText(myDataRow["updateid"].ToString()) + "', '" + SqlText(myDataRow["errflag"].ToString()) + "')";
                    mdbConn.Execute(sSQLString);
                }
            }
        }

        /// <summary>
        /// Replaces the target's ModifyLog rows for ID and ExamNo with the matching preloaded rows.
        /// MergeDB read dt with DISTINCT, so exact duplicate rows in the source are written only
        /// once.
        /// </summary>
        public static void MergeModifyLog(DataTable dt, OleDbConnection mdbConn, string ID, string ExamNo)
        {
            if ((dt == null) || (dt.Rows.Count == 0))
            {
                return;
            }
            DataRow[] tmpDR = dt.Select("ID='" + ID + "' and EXAMNO='" + ExamNo + "'");
            if ((tmpDR != null) && (tmpDR.Length > 0))
            {
                string sSQLString = "delete from ModifyLog where [ID]='" + ID + "' and EXAMNO='" + ExamNo + "'";
                mdbConn.Execute(sSQLString);
                foreach (DataRow myDataRow in tmpDR)
                {
                    sSQLString = "insert into ModifyLog([ID], [Name], SubName, ExamNo, BgnTime, EndTime, CourseTime, SkillTime, ExamPlaceNo, ClassRoomName, ExamPaperNo, SkillAutoScore, ISABSET, N_ID, N_Name, N_SubName, N_ExamNo, N_BgnTIme, N_EndTIme, N_CourseTime, N_SkillTime, N_ClassRoomName, N_ExamPaperNo, N_SkillAutoScore, N_ISABSET, ModifyTime, UpdateStatus) values(";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["ID"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["Name"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["SubName"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["ExamNo"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["BgnTime"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["EndTime"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["CourseTime"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["SkillTime"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["ExamPlaceNo"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["ClassRoomName"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["ExamPaperNo"].ToString()) + "',";
                    // SkillAutoScore arrives as a boolean whose string form is True or False.
                    // Comparing in lower case turns it into 1 or 0 for the bit column, and any
                    // other value, including null, becomes 0.
                    sSQLString = sSQLString + ((myDataRow["SkillAutoScore"].ToString().ToLower()=="true")?"1":"0") + ",";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["ISABSET"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["N_ID"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["N_Name"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["N_SubName"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["N_ExamNo"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["N_BgnTIme"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["N_EndTIme"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["N_CourseTime"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["N_SkillTime"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["N_ClassRoomName"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["N_ExamPaperNo"].ToString()) + "',";
                    sSQLString = sSQLString + ((myDataRow["N_SkillAutoScore"].ToString().ToLower() == "true") ? "1" : "0") + ",";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["N_ISABSET"].ToString()) + "',";
                    // ModifyTime is written as the text of its default ToString form, which
                    // follows the current culture, and the database converts that text to its
                    // datetime column.
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["ModifyTime"].ToString()) + "',";
                    sSQLString = sSQLString + "'" + SqlText(myDataRow["UpdateStatus"].ToString()) + "')";
                    mdbConn.Execute(sSQLString);
                }
            }
        }
        
    }
}
