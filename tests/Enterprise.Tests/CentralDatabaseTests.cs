/*
 * Checks CalreNia.DBFunctions' upload calls and VelneTro's MSSQL IDatabase against a per-test copy
 * of the central database. Results are read back through ExamServiceHost.Sql, which returns rows
 * as lines of |-separated values. Connections come from GetSQLConnection, or from GetDBObject
 * followed by SetConnection, and are closed at the end of each test. IsScoreUploaded and
 * testSQLConnection take the connection string directly. The last test exports a query to an .xlsx
 * sheet with clsExportExcel and reads it back with NPOI.
 */
using System;
using System.Data;
using System.IO;
using System.Threading;
using CalreNia;
using NPOI.XSSF.UserModel;
using ObraBex.Model;
using VelneTro.DB;
using Xunit;

namespace Enterprise.Tests
{
    /// <summary>
    /// The central exam database on the SQL Server stand-in: CalreNia.DBFunctions' uploads, VelneTro's MSSQL and
    /// MileVik.ExportExcelFileFromSQL. Each test gets its own copy of TQCexamonline.mdf, read back with sqlite3.
    /// </summary>
    public class CentralDatabaseTests
    {
        private readonly string _db;
        private readonly string _conn;

        public CentralDatabaseTests()
        {
            // xUnit creates a new instance for each test, so each test gets its own database copy.
            _db = Path.Combine(ProgramRunner.CopyOutput("TQCexamonline.mdf"), "TQCexamonline.mdf");
            // The catalog is the copy's path without its extension, which ties the connection to
            // this test's copy.
            _conn = "Data Source=127.0.0.1;Initial Catalog=" + Path.ChangeExtension(_db, null) + ";User ID=sa;Password=pw";
        }

        private string Sql(string sql) { return ExamServiceHost.Sql(_db, sql); }

        [Fact]
        public void ScoreUpload_WritesApplyErrExamineeLogAndScoreRows_AndIsScoreUploadedCountsPublishedScores()
        {
            // The setup is one staff row (S01), one exam session at P1 with no score publication
            // date, and two applicants already marked as uploaded.
            Sql("insert into ExamStaff values ('S01', 'C99', 'Lin', 1, 1); insert into ExamMT values ('P1', 'E1', '2026/01/05', '004', null);" +
                "insert into Apply (ExamPlaceNo, ExamNo, PersonalID, IsUploadCertDB) values ('P1', 'E1', 'A1', 1), ('P1', 'E1', 'B2', 1)");
            // IsScoreUploaded gives -1 before any upload log exists for the place and date, 0
            // after the upload is logged, and 2 once ScorePubDate is set, as the end of the test
            // shows.
            Assert.Equal(-1, DBFunctions.IsScoreUploaded(_conn, "P1", "2026/01/05"));

            IDatabase db = DBFunctions.GetSQLConnection(_conn);
            var amy = new Examinee { EXAMPLCNO = "P1", EXAMNO = "E1", ID = "A1", NAME = "Amy", CourseScore = 50, SkillScore = 30.5, ISABSET = "1", UPDATESTATUS = "10100" };
            // A known staff ID is logged with that staff member's user ID and name, while the
            // unknown S99 is logged as ADMIN with an empty name, as the read-back shows.
            Assert.Equal(1, DBFunctions.InsertUploadExamMdb_Log(db, "P1", "S01", "127.0.0.1", "20260105"));
            Assert.Equal(1, DBFunctions.InsertUploadExamMdb_Log(db, "P1", "S99", "127.0.0.1", "20260105"));
            Assert.Equal(1, DBFunctions.UpdateApply(db, amy, "admin", "10.0.0.9"));
            DBFunctions.AddErrExaminee(db, amy);
            // The second add of the same examinee still returns 1, and ErrExaminee ends with a
            // single row for A1.
            Assert.Equal(1, DBFunctions.AddErrExaminee(db, amy));
            var scores = new DataTable();
            scores.Columns.Add("CARDID");
            scores.Columns.Add("SCORE", typeof(double));
            scores.Rows.Add("A1", 2.5);
            scores.Rows.Add("B2", 3);
            // Before the procedure exists, the server's error message reaches the caller
            // unchanged.
            Exception missing = Assert.ThrowsAny<Exception>(() => DBFunctions.UploadScoreTable(db, scores, "dbo.spUploadScore"));
            Assert.Equal("Could not find stored procedure 'spUploadScore'.", missing.Message);
            // The procedure body reads the passed table as [@dt] and returns the inserted count as
            // [@Rows], which UploadScoreTable returns: 2 for the two rows.
            Sql("create table ScoreUpload (CARDID, SCORE); insert into StoredProcedures values ('spUploadScore', " +
                "'INSERT INTO ScoreUpload SELECT CARDID, SCORE FROM [@dt]; SELECT changes() AS [@Rows]')");
            Assert.Equal(2, DBFunctions.UploadScoreTable(db, scores, "dbo.spUploadScore"));
            DBFunctions.CloseSQLConnection(db);

            Assert.Equal("C99|Lin|SQL Service 上傳|P1|2026/01/05|1\nADMIN||SQL Service 上傳|P1|2026/01/05|1",
                Sql("select UserID, UserName, token, ExamPlaceNo, ExamDate, ProcessDate > '2026' from UploadExamMdb_Log"));
            // UpdateApply writes both scores and their sum, 50 + 30.5 = 80.5, along with the
            // absence flag, user and IP; B2's row stays empty.
            Assert.Equal("A1|50.0|30.5|80.5|1|admin|10.0.0.9\nB2||||||", Sql("select PersonalID, Score1, Score2, Score3, ISABSET, UpdateUser, UpdateIP from Apply"));
            // The memo text is derived from the UPDATESTATUS flags 10100.
            Assert.Equal("A1|Amy|10100|新增考生資料、變更考生姓名", Sql("select ID, Name, UpdateStatus, MemoData from ErrExaminee"));
            Assert.Equal("A1|2.5\nB2|3.0", Sql("select * from ScoreUpload"));
            Assert.Equal(0, DBFunctions.IsScoreUploaded(_conn, "P1", "2026/01/05"));
            Sql("update ExamMT set ScorePubDate = '2026-01-20 00:00:00'");
            Assert.Equal(2, DBFunctions.IsScoreUploaded(_conn, "P1", "2026/01/05"));
        }

        [Fact]
        public void ModifyLogUpload_ReplacesTheExamineesRowsByColumnName_AndRollsBackWhenAnInsertFails()
        {
            // There are two existing rows, and the upload for A1 should affect only A1's row.
            Sql("insert into ModifyLog (ID, ExamNo, ExamPlaceNo, Name) values ('A1', 'E1', 'P1', 'old'), ('B2', 'E1', 'P1', 'Bob')");
            var log = new DataTable();
            // The columns are added in an order unlike the table's, so the upload has to match
            // them by name.
            foreach (string column in ("UpdateStatus N_ISABSET N_ExamPaperNo N_ClassRoomName N_SkillTime N_CourseTime N_EndTime N_BgnTime N_ExamNo N_SubName N_Name N_ID " +
                "ISABSET ExamPaperNo ClassRoomName ExamPlaceNo SkillTime CourseTime EndTime BgnTime ExamNo SubName Name ID").Split(' '))
                log.Columns.Add(column);
            log.Columns.Add("ModifyTime", typeof(DateTime));
            DataRow amy = log.Rows.Add();
            amy["ID"] = "A1"; amy["ExamNo"] = "E1"; amy["ExamPlaceNo"] = "P1"; amy["Name"] = "Amy"; amy["N_Name"] = "Ann"; amy["N_EndTime"] = "1100";
            amy["ModifyTime"] = new DateTime(2026, 1, 5, 10, 0, 0);

            IDatabase db = DBFunctions.GetSQLConnection(_conn);
            Assert.Equal(1, DBFunctions.UploadModifyLog(db, log, "P1", "20260105"));
            // A1's row now holds the uploaded values, while B2's row is untouched.
            Assert.Equal("A1|Amy|Ann|1100|2026-01-05 10:00:00\nB2|Bob|||", Sql("select ID, Name, N_Name, N_EndTIme, ModifyTime from ModifyLog order by ID"));

            log.Rows.Add()["ExamNo"] = "E2"; // no ID: the insert fails and the copy is rolled back
            Exception ex = Assert.ThrowsAny<Exception>(() => DBFunctions.UploadModifyLog(db, log, "P1", "20260105"));
            // The failure names the ModifyLog.ID column in its message. Afterwards only B2
            // remains: A1's row is gone and none of the new rows stay.
            Assert.Contains("ModifyLog.ID", ex.Message);
            Assert.Equal("B2", Sql("select group_concat(ID) from ModifyLog"));
            DBFunctions.CloseSQLConnection(db);
        }

        [Fact]
        public void MSSQL_RetriesAStatementThatFails_AndLeavesTheErrorInsLastError()
        {
            IDatabase db = DBFunction.GetDBObject(DBFunction.DBType.MSSQL);
            db.sConnectionString = _conn;
            db.SetConnection();
            int rows;
            // Creates table Later after 300 ms, after ExecSQL's first attempt has failed and
            // before its retry.
            var later = new Thread(() => { Thread.Sleep(300); Sql("create table Later (X int)"); });
            later.Start();
            db.ExecSQL("insert into Later values (1)", out rows); // fails, waits a second, tries again
            later.Join();
            Assert.Equal(1, rows);
            // The first failure stays in sLastError even though the retry succeeded.
            Assert.StartsWith("x ExecSQL：[ insert into Later values (1)  ] ", db.sLastError);
            string lastError = db.sLastError;
            db.ExecSQL("select * into LaterCopy from Later", out rows); // counts the rows copied, so it is not run again
            Assert.Equal(1, rows);
            // sLastError is unchanged, so the copy was not treated as a failure.
            Assert.Equal(lastError, db.sLastError);

            db.ExecSQL("select top 1 X from Later", out rows, out DataRow row);
            Assert.Equal("1", row["X"].ToString());
            db.ExecSQL("select nothing from nowhere", out rows, out DataTable table);
            // A failing query returns 0 rows and records the error instead of throwing.
            Assert.Equal(0, rows);
            Assert.StartsWith("x GetDataTable：[ select nothing from nowhere", db.sLastError);
            db.CloseConnection();

            // An unopenable catalog makes testSQLConnection throw, with the server's message after
            // the connection-failure prefix.
            Exception ex = Assert.ThrowsAny<Exception>(() => DBFunctions.testSQLConnection("Data Source=127.0.0.1;Initial Catalog=NoSuchDatabase"));
            Assert.StartsWith("無法連線資料庫：Cannot open database \"NoSuchDatabase\"", ex.Message);
        }

        [Fact]
        public void ExportExcelFileFromSQL_WritesTheQueryToASheet_AndReportsAFailingStatement()
        {
            Sql("insert into Apply (ExamPlaceNo, ExamNo, PersonalID, Score3) values ('P1', 'E1', 'B2', 70), ('P1', 'E1', 'A1', 80.5)");
            string xlsx = Path.ChangeExtension(_db, ".xlsx");
            var export = new MileVik.clsExportExcel();
            string catalog = Path.ChangeExtension(_db, null);

            // The arguments are the file, sheet name and query, then server, catalog, user and
            // password. ErrorMessage is shown if the export fails.
            Assert.True(export.ExportExcelFileFromSQL(xlsx, "Scores", "select top 1 PersonalID, Score3 from Apply order by PersonalID", "127.0.0.1", catalog, "sa", "pw"), export.ErrorMessage);
            var sheet = new XSSFWorkbook(xlsx).GetSheet("Scores");
            // Row 0 holds the column names and row 1 the single top-1 row (A1 sorts before B2).
            // LastRowNum 1 means no rows follow, and Score3 is written as a number.
            Assert.Equal(new object[] { "PersonalID", "A1", 80.5, 1 }, new object[] { sheet.GetRow(0).GetCell(0).StringCellValue,
                sheet.GetRow(1).GetCell(0).StringCellValue, sheet.GetRow(1).GetCell(1).NumericCellValue, sheet.LastRowNum });

            Assert.False(export.ExportExcelFileFromSQL(xlsx, "Scores", "select nothing from nowhere", "127.0.0.1", catalog, "sa", "pw"));
            // A failing statement returns false and fills ErrorMessage rather than throwing.
            Assert.StartsWith("ExportExcelFileFromSQL():指令執行失敗，", export.ErrorMessage);
        }
    }
}
