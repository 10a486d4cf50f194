/*
 * Runs the ACCESS implementation of IDatabase through Jet SQL. A table is created in an empty
 * file, then filled, altered, queried with Jet functions and copied. Open builds each connection,
 * and the test closes it at the end. Failures come back in two ways: a bad query records its error
 * in sLastError, and a missing file throws when it is opened.
 */
using System;
using System.Data;
using System.IO;
using VelneTro.DB;
using Xunit;

namespace Enterprise.Tests
{
    /// <summary>VelneTro's DBFunction ACCESS on the Access database stand-in, with the Jet SQL the parts send.</summary>
    public class AccessDatabaseTests
    {
        private static IDatabase Open(string file)
        {
            IDatabase db = DBFunction.GetDBObject(DBFunction.DBType.ACCESS);
            // Each connection carries the database password part, and the data source is whatever
            // path the caller passes.
            db.sConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + file + ";Jet OLEDB:Database Password=pw";
            db.SetConnection();
            return db;
        }

        [Fact]
        public void Access_RunsJetSqlAndReturnsRows()
        {
            string file = Path.Combine(Path.GetTempPath(), "access_" + Guid.NewGuid().ToString("N") + ".mdb");
            File.WriteAllBytes(file, new byte[0]); // an empty database
            // The path is handed over with backslashes, in the Windows form a Jet data source
            // uses.
            IDatabase db = Open(file.Replace('/', '\\'));
            int rows;
            db.ExecSQL("create table log_OfflineScore(EXAMPLCNO TEXT(7) WITH COMPRESSION,ID TEXT(255) WITH COMPRESSION,ScoreResult Integer,ScoreTime datetime,Flag BIT DEFAULT 0 NOT NULL)", out rows);
            db.ExecSQL("insert into log_OfflineScore(EXAMPLCNO,[ID],ScoreResult,ScoreTime) values('1234567','B2',10,Now())", out rows);
            // The doubled quote stores the ID A'1, and the # delimiters make the value a Jet date
            // literal.
            db.ExecSQL("insert into log_OfflineScore(EXAMPLCNO,[ID],ScoreResult,ScoreTime) values('1234567','A''1',9,#12/31/2025#)", out rows);
            Assert.Equal(1, rows);
            db.ExecSQL("alter table log_OfflineScore add Remark TEXT(255) WITH COMPRESSION", out rows);

            // Ordering by ScoreResult puts the 9-point row first, so top 1 returns A'1. Remark is
            // null for every row after the alter, so iif gives '0'. val reads the leading number
            // 12.5.
            db.ExecSQL("select top 1 [ID], iif(IsNull(Remark), '0', Remark) as R, val('12.5 points') as V, left(EXAMPLCNO, 3) as L, ScoreTime from log_OfflineScore order by ScoreResult", out rows, out DataTable table);
            Assert.Equal(1, rows);
            Assert.Equal(new object[] { "A'1", "0", 12.5, "123", new DateTime(2025, 12, 31) }, table.Rows[0].ItemArray);
            db.ExecSQL("select * into BK_Log from log_OfflineScore", out rows);
            // count(*) comes back as a 64-bit integer, which is why the expected value is 1L.
            db.ExecSQL("select count(*) as N from BK_Log where ScoreTime > #1/1/2026#", out rows, out DataRow row);
            Assert.Equal(1L, row["N"]);

            // A bad query does not throw: the error lands in sLastError, prefixed with the method
            // name and the statement.
            db.ExecSQL("select nothing from nowhere", out rows, out DataRowCollection none);
            Assert.StartsWith("x GetDataTable：[ select nothing from nowhere", db.sLastError);
            db.CloseConnection();
        }

        [Fact]
        public void Access_RefusesADatabaseThatIsNotThere()
        {
            // The failure surfaces from Open as an exception whose message starts with the
            // connection-failure prefix.
            Exception ex = Assert.ThrowsAny<Exception>(() => Open(Path.Combine(Path.GetTempPath(), "missing.mdb")));
            Assert.StartsWith("無法連線資料庫：", ex.Message);
        }
    }
}
