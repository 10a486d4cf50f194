/*
 * Checks the score-upload program's database jobs, its sheet reading and its Excel export without
 * opening its windows. Central takes the copied database file, seeds it through
 * ExamServiceHost.Sql and opens a connection whose catalog is that file's path without its
 * extension, so con.Database plus ".mdf" leads back to the same file for checks. Procedure builds
 * stored-procedure commands from name, type and value triples. WriteBook makes a temporary
 * workbook for the sheet-reading test, and ReadSheet opens an exported stream. Call reaches the
 * internal classes by reflection, looking up types and methods by name at run time.
 */
using System;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using Eng_Score_Converge;
using FastMember;
using LinqToExcel;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;
using Xunit;

namespace Enterprise.Tests
{
    /// <summary>
    /// 018 Eng_Score_Converge: its windows (WPF) are not run here; its other classes and the stand-ins its jobs
    /// go through are. Crypt, DbCommon and ExportDataToExcel are internal: they are called by name.
    /// </summary>
    public class EngScoreConvergeTests
    {
        /// <summary>
        /// Looks the type up in the assembly that holds ExcelStruct, and GetMethod with just a name
        /// finds only public methods and throws AmbiguousMatchException if the name is overloaded.
        /// An instance method is called on a fresh instance, which Activator may build through a
        /// non-public constructor. An exception inside the called method arrives wrapped in
        /// TargetInvocationException, so rethrowing the inner one lets a test see the real
        /// exception type, though its stack trace is reset.
        /// </summary>
        private static object Call(string type, string method, params object[] args)
        {
            Type t = typeof(ExcelStruct).Assembly.GetType("Eng_Score_Converge." + type);
            MethodInfo m = t.GetMethod(method);
            try { return m.Invoke(m.IsStatic ? null : Activator.CreateInstance(t, true), args); }
            catch (TargetInvocationException e) { throw e.InnerException; }
        }

        private static ISheet ReadSheet(Stream stream, string name)
        {
            // The stream is disposed as soon as the workbook is created, so every later read of
            // the sheet works on what Create loaded; GetSheet returns null when no sheet has that
            // name.
            using (stream) return WorkbookFactory.Create(stream).GetSheet(name);
        }

        private static string WriteBook(string sheetName, params object[][] rows)
        {
            // A GUID in N format (32 hex digits, no dashes) gives each call its own file, so runs
            // can't overwrite each other; nothing deletes the file afterwards.
            string file = Path.Combine(Path.GetTempPath(), "keyin_" + Guid.NewGuid().ToString("N") + ".xlsx");
            IWorkbook book = new XSSFWorkbook();
            ISheet sheet = book.CreateSheet(sheetName);
            for (int r = 0; r < rows.Length; r++)
            {
                IRow row = sheet.CreateRow(r);
                for (int c = 0; c < rows[r].Length; c++)
                {
                    // A double becomes a numeric cell, any other non-null value is cast to string
                    // (an int or bool would throw InvalidCastException), and null makes no cell at
                    // all, so a reader sees a blank.
                    if (rows[r][c] is double) row.CreateCell(c).SetCellValue((double)rows[r][c]);
                    else if (rows[r][c] != null) row.CreateCell(c).SetCellValue((string)rows[r][c]);
                }
            }
            // Writing inside the using closes the file before the path is returned, so a reader
            // can open it at once.
            using (var stream = File.Create(file)) book.Write(stream);
            return file;
        }

        /// <summary>A copy of the central database the build makes, opened as 018 opens it.</summary>
        private static SqlServer.SqlConnection Central(string rows)
        {
            // The folder CopyOutput returns, joined with the file name, is the copied database;
            // the rows SQL runs on that file before any connection is opened.
            string db = Path.Combine(ProgramRunner.CopyOutput("TQCexamonline.mdf"), "TQCexamonline.mdf");
            ExamServiceHost.Sql(db, rows);
            // ChangeExtension with null strips ".mdf", so the catalog is the whole path minus its
            // extension; the tests append ".mdf" to con.Database to reach the file again.
            var con = new SqlServer.SqlConnection("Data Source=127.0.0.1;Initial Catalog=" + Path.ChangeExtension(db, null) + ";Integrated Security=True");
            con.Open();
            return con;
        }

        /// <summary>A stored procedure's command as 018 builds it: name, then parameter name, type and value by threes.</summary>
        private static SqlServer.SqlCommand Procedure(SqlServer.SqlConnection con, string name, params object[] parameters)
        {
            var cmd = new SqlServer.SqlCommand { Connection = con, CommandType = CommandType.StoredProcedure, CommandText = name };
            // Parameters come in triples of name, SqlDbType and value; a count that is not a
            // multiple of three throws IndexOutOfRangeException on the last group, and a wrong
            // type in a slot throws InvalidCastException.
            for (int i = 0; i < parameters.Length; i += 3)
                cmd.Parameters.Add((string)parameters[i], (SqlDbType)parameters[i + 1]).Value = parameters[i + 2];
            return cmd;
        }

        /// <summary>
        /// Runs the two procedures in the upload's order: first make the session and get its
        /// number, then add the sheet's examinees under that number.
        /// </summary>
        [Fact]
        public void UploadToANewSession_MakesTheSessionNumberedOn_AndAddsTheUploadedExamineesToApply()
        {
            using (var con = Central("insert into ExamMT (ExamPlaceNo, ExamNo, ExamDate, APNo) values ('P003', 'P003NB001', '2024/11/12', '005'), ('P003', 'P003EN004', '2024/11/12', '004')"))
            {
                // AddExamMT
                var session = Procedure(con, "spInsertExamMT_KeyInUpload", "@ExamPlaceNo", SqlDbType.NVarChar, "P003", "@ExamDate", SqlDbType.NVarChar, "2024/11/13",
                    "@UseExamID", SqlDbType.Int, 2, "@APNo", SqlDbType.NVarChar, "005", "@SubjectNo", SqlDbType.NVarChar, "NUM");
                // The output parameter is sized to nine characters, the exact length of a number
                // such as P003NB002.
                session.Parameters.Add("@ExamNo", SqlDbType.NVarChar, 9);
                session.Parameters["@ExamNo"].Direction = ParameterDirection.Output;
                // ExecuteNonQuery returns the rows affected, so the procedure must insert exactly
                // one session row.
                Assert.Equal(1, session.ExecuteNonQuery());
                // With P003NB001 seeded for the same place, the next number handed out is
                // P003NB002; the seeded P003EN004 has another prefix and leaves the count at 002.
                Assert.Equal("P003NB002", session.Parameters["@ExamNo"].Value.ToString());

                // bkw_DoWork's #temp table, then AddPersonalData(con, tempTableName, …): its rows as @dt
                var temp = new SqlServer.SqlCommand("SELECT * INTO #temp_1 FROM KeyinApplyTemp", con);
                // SELECT INTO copies the KeyinApplyTemp columns into an empty table prefixed with
                // #, which exists only on this open connection, so the inserts and the select must
                // all go through this same command's connection.
                temp.ExecuteNonQuery();
                // The second row has no score, ratio or grade and IsAbset 0; these must come
                // through as empty fields in Apply.
                temp.CommandText = "INSERT INTO #temp_1 (Name, Score3, ErrRatio3, result, Grade, ExamName, PersonID, IsAbset, insertUser, UpdateIP, APNo) VALUES " +
                    "('黃數一', 310, 1, '專業級', '3', 'NUM', 'H123456784', 1, 'U001', '10.0.0.1', '005'), ('鄭數三', null, null, '缺考', null, 'NUM', 'J123456786', 0, 'U001', '10.0.0.1', '005')";
                temp.ExecuteNonQuery();
                temp.CommandText = "SELECT * FROM #temp_1";
                var rows = new DataTable();
                new SqlServer.SqlDataAdapter(temp).Fill(rows);
                // The filled DataTable goes in as a table-valued parameter (Structured), and its
                // columns must line up with the procedure's table type; building it from
                // KeyinApplyTemp's own shape gives that order.
                var add = Procedure(con, "spInsertPersonalDataByDT_KeyInUpload", "@dt", SqlDbType.Structured, rows, "@OSubjectNo", SqlDbType.NVarChar, "NUM",
                    "@ExamPlaceNo", SqlDbType.NVarChar, "P003", "@ExamDate", SqlDbType.NVarChar, "2024/11/13", "@ExamNo", SqlDbType.NVarChar, "P003NB002",
                    "@ExampaperNo", SqlDbType.NVarChar, "N001", "@UserID", SqlDbType.NVarChar, "U001", "@UserIP", SqlDbType.NVarChar, "10.0.0.1");
                add.Parameters.Add("@Rows", SqlDbType.Int);
                add.Parameters["@Rows"].Direction = ParameterDirection.Output;
                add.ExecuteNonQuery();

                // Two rows were in @dt and both are counted, the absent examinee included.
                Assert.Equal("2", add.Parameters["@Rows"].Value.ToString());
                // TrimEnd drops the trailing separators that empty columns after APNo leave, so
                // only the four filled values are compared.
                Assert.Equal("P003|P003NB002|2024/11/13|005", ExamServiceHost.Sql(con.Database + ".mdf", "select * from ExamMT where ExamNo = 'P003NB002'").TrimEnd('|'));
                // sqlite3 prints Score3 310 as 310.0, and null score and grade print as empty
                // fields between the separators.
                Assert.Equal("H123456784|005|310.0|3|專業級|1|U001\nJ123456786|005|||缺考|0|U001",
                    ExamServiceHost.Sql(con.Database + ".mdf", "select PersonalID, APNo, Score3, Grade, Result, ISABSET, UpdateUser from Apply where ExamNo = 'P003NB002' order by PersonalID"));
            }
        }

        [Fact]
        public void ExamineesWhoHadNotApplied_AreKeptForTheUser_ListedUnpaid_ExportedAndCleared()
        {
            // This already-paid row belongs to user U002; it must survive the clearing done for
            // U001 below.
            using (var con = Central("insert into KeyinApply (Name, PersonID, IsApply, paydate, insertUser) values ('林已付', 'K123456785', 1, '2024-11-01 00:00:00', 'U002')"))
            {
                // AddErrExamineeAndScore, for a row of the sheet whose examinee had not applied
                Procedure(con, "spInsertErrExamineeAndScore_KeyInUpload", "@ExamPlaceNo", SqlDbType.NVarChar, "P001", "@ExamDate", SqlDbType.NVarChar, "2024/11/12",
                    "@PersonalID", SqlDbType.NVarChar, "D123456783", "@NameChi", SqlDbType.NVarChar, "陳大同", "@Apno", SqlDbType.NVarChar, "004",
                    "@ExampaperNo", SqlDbType.NVarChar, "E001", "@Score1", SqlDbType.NVarChar, "30", "@Err1", SqlDbType.NVarChar, "1",
                    "@Score2", SqlDbType.NVarChar, "", "@Err2", SqlDbType.NVarChar, "", "@UserID", SqlDbType.NVarChar, "U001").ExecuteNonQuery();
                // With the connection closed, each adapter's Fill opens it and closes it again
                // afterwards.
                con.Close();

                // NoUpdateRoster: 未付款名單, then 未登打資料's export (a data adapter on the closed connection) and clearing
                var unpaid = new DataTable();
                // Only the examinee the procedure just added is expected here, not the seeded paid
                // row.
                new SqlServer.SqlDataAdapter(new SqlServer.SqlCommand("SELECT * FROM KeyinApply WHERE paystatus='0'", con)).Fill(unpaid);
                var export = Procedure(con, "sp_ExportKeyinApplyNotYetUpdate", "@userid", SqlDbType.NVarChar, "U001");
                var notYet = new DataTable("問題名單");
                new SqlServer.SqlDataAdapter(export).Fill(notYet);
                // The command object is reused with its @userid parameter still attached, so the
                // clearing procedure also runs for U001.
                export.CommandText = "sp_DeleteApplyTempByUserID";
                // Unlike Fill, ExecuteNonQuery does not open the connection itself, so it is
                // opened here.
                con.Open();
                export.ExecuteNonQuery();

                Assert.Equal("D123456783", unpaid.Rows.Cast<DataRow>().Single()["PersonID"]);
                DataRow kept = notYet.Rows.Cast<DataRow>().Single();
                // Convert.ToString turns DBNull into an empty string, so Score2 reads "" whether
                // the procedure stored the empty string it was given or a null; IsApply reads 0
                // for an examinee who had not applied.
                Assert.Equal(new[] { "陳大同", "P001", "2024/11/12", "004", "30", "", "0" },
                    new[] { "Name", "ExamPlaceNo", "dt_ExamDate", "APNo", "Score1", "Score2", "IsApply" }.Select(c => Convert.ToString(kept[c])));
                // group_concat over all rows that remain prints only U002: the U001 rows are gone,
                // and the other user's row is still there.
                Assert.Equal("U002", ExamServiceHost.Sql(con.Database + ".mdf", "select group_concat(insertUser) from KeyinApply"));
            }
        }

        [Fact]
        public void Crypt_DecryptsTheConfiguredConnectionString_ToTheCentralDatabase()
        {
            // how MainWindow and NoUpdateRoster open the database: Crypt.Decrypt of the config's sqlstring
            string stored = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Eng_Score_Converge.exe.config"))
                .Descendants("add").Single(e => (string)e.Attribute("name") == "sqlstring").Attribute("connectionString").Value;

            // The value passed in is the connectionString of the add element named sqlstring in
            // the program's config file, copied next to the test assembly.
            string plain = (string)Call("Crypt", "Decrypt", stored);

            // Encrypting the decrypted text must give back the stored string unchanged, so the two
            // are exact inverses for this value.
            Assert.Equal(stored, Call("Crypt", "Encrypt", plain));
            using (var con = new SqlServer.SqlConnection(plain))
            {
                con.Open();
                Assert.Equal("TQCexamonline", con.Database);
                Assert.Equal("127.0.0.1", con.DataSource);
            }
        }

        [Fact]
        public void DbCommon_GetDbCon_ReachesTheKeyinTables()
        {
            // The test opens the connection itself, so GetDbCon must return it unopened; the using
            // disposes it even when an assertion fails.
            using (DbConnection con = (DbConnection)Call("DbCommon", "GetDbCon"))
            {
                con.Open();
                DbCommand cmd = con.CreateCommand();
                cmd.CommandText = "SELECT * INTO #temp_018 FROM KeyinApplyTemp"; // the upload's first statement
                // The temp table holds KeyinApplyTemp's columns with no rows, so the count below
                // is zero.
                cmd.ExecuteNonQuery();
                cmd.CommandText = "SELECT count(*) FROM #temp_018";
                // Convert.ToInt64 accepts whatever integer type the provider returns for count(*).
                Assert.Equal(0L, Convert.ToInt64(cmd.ExecuteScalar()));
            }
        }

        [Fact]
        public void ScoreSheet_IsReadIntoExcelStruct_AndTakesTheUploadsValues()
        {
            // Btn_openfile_Click's mappings, then Btn_upload_Click's query into a DataTable
            string file = WriteBook("成績",
                new object[] { "姓名", "測驗一", "錯誤一", "覆核成績", "覆核錯誤率", "輸入法", "身分證統一編號", "試卷編號" },
                new object[] { "王小明", 48.0, 0.5, 52.0, 1.5, "ENG", "A123456789", "E001" },
                new object[] { "李小華", null, null, "缺", null, "ENG", "B223456789", "E001" });
            // Each AddMapping ties an ExcelStruct property to the header text of that column in
            // the sheet's first row.
            var excelFile = new ExcelQueryFactory(file);
            excelFile.AddMapping<ExcelStruct>(p => p.Name, "姓名");
            excelFile.AddMapping<ExcelStruct>(p => p.Score1, "測驗一");
            excelFile.AddMapping<ExcelStruct>(p => p.Errratio1, "錯誤一");
            excelFile.AddMapping<ExcelStruct>(p => p.Score3, "覆核成績");
            excelFile.AddMapping<ExcelStruct>(p => p.Errratio3, "覆核錯誤率");
            excelFile.AddMapping<ExcelStruct>(p => p.Apno, "輸入法");
            excelFile.AddMapping<ExcelStruct>(p => p.Personid, "身分證統一編號");
            excelFile.AddMapping<ExcelStruct>(p => p.Exampaper, "試卷編號");
            // The workbook holds only the one sheet that WriteBook made.
            Assert.Equal(new[] { "成績" }, excelFile.GetWorksheetNames());

            var exceldt = new DataTable();
            // ObjectReader exposes every public member of ExcelStruct as a column, so Load also
            // creates columns no header maps, such as Grade, Isapply, IsAbset and Paydate, which
            // the rows are given below.
            using (ObjectReader reader = ObjectReader.Create(from x in excelFile.Worksheet<ExcelStruct>("成績") select x))
                exceldt.Load(reader);

            Assert.Equal(2, exceldt.Rows.Count);
            DataRow present = exceldt.Rows[0], absent = exceldt.Rows[1];
            // Score3 comes back as the text "52" although the cell held 52.0, so that property
            // takes text; the other scores and ratios stay doubles.
            Assert.Equal(new object[] { "王小明", 48.0, 0.5, "52", 1.5, "ENG", "A123456789", "E001" },
                new[] { "Name", "Score1", "Errratio1", "Score3", "Errratio3", "Apno", "Personid", "Exampaper" }.Select(c => present[c]));
            // Empty cells load as DBNull, while the text in the absent row's Score3 stays as a
            // string.
            Assert.Equal(DBNull.Value, absent["Score1"]);
            Assert.Equal("缺", absent["Score3"]);
            // what bkw_DoWork writes into the rows, and the rows it selects
            absent["Score3"] = DBNull.Value;
            absent["IsAbset"] = false;
            // Grade takes a number and then DBNull, so the column accepts both.
            present["Grade"] = 2;
            present["Grade"] = DBNull.Value;
            present["Isapply"] = true;
            present["Paydate"] = "2026/12/14";
            // The filter matches only the absent row, because the present row was set true; it
            // needs Isapply to be a boolean column.
            Assert.Same(absent, exceldt.Select("Isapply=false").Single());
            Assert.Equal(52.0, Convert.ToDouble(present["Score3"]));
        }
    
        [Fact]
        public void RenderDataTableToExcel_WritesTheErrorListAsText()
        {
            // ExportData's 匯出Excel: the rows of the upload that were not taken, as one sheet
            var dt = new DataTable();
            // Columns added without a type hold strings, so "52" is exported as text.
            dt.Columns.Add("身分證統一編號");
            dt.Columns.Add("覆核成績");
            dt.Rows.Add("A123456789", "52");
            // The DBNull cell is expected as an empty string in the export, which the row 2
            // assertion checks.
            dt.Rows.Add("B223456789", DBNull.Value);

            // The stream the export returns is read back; its only sheet is named Sheet0.
            ISheet sheet = ReadSheet((Stream)Call("ExportDataToExcel", "RenderDataTableToExcel", dt), "Sheet0");

            // Row 0 holds the column names, and data starts at row 1.
            Assert.Equal(new[] { "身分證統一編號", "覆核成績" }, sheet.GetRow(0).Cells.Select(c => c.StringCellValue));
            Assert.Equal(new[] { "A123456789", "52" }, sheet.GetRow(1).Cells.Select(c => c.StringCellValue));
            Assert.Equal("", sheet.GetRow(2).GetCell(1).StringCellValue);
            // LastRowNum is zero-based, so 2 means one header row and two data rows.
            Assert.Equal(2, sheet.LastRowNum);
        }
    }
}
