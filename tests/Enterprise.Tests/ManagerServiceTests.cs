/*
 * Exercises CalreNia.DBFunctions and CheckFunctions against a copy of Examinee.mdb made for each
 * test. The constructor copies the database, writes the settings ini that points at it, and seeds
 * one examinee with SCORE and SELANS rows, storing IDs, names and passwords encrypted through
 * ExamServiceHost.Enc. Each test drives DBFunctions as a screen would. It then checks the outcome
 * through DBFunctions or with raw SQL via ExamServiceHost.Sql, whose result joins the column
 * values with '|'. The ini is shared with other test classes, so this class sits in their
 * "Settings ini" collection.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using CalreNia;
using ObraBex;
using ObraBex.Model;
using Xunit;

namespace Enterprise.Tests
{
    /// <summary>
    /// MideVik.ManagerService through CalreNia.DBFunctions, as ValdaLor's screens call it: each test gets its own Examinee.mdb,
    /// named by the settings ini beside the tests.
    /// </summary>
    [Collection("Settings ini")]
    public class ManagerServiceTests
    {
        /// <summary>
        /// xUnit builds a new instance for every test, so every test gets its own fresh database
        /// copy at this path.
        /// </summary>
        private readonly string _db;

        public ManagerServiceTests()
        {
            string dir = ProgramRunner.CopyOutput("DATA/Examinee.mdb");
            _db = Path.Combine(dir, "DATA", "Examinee.mdb");
            ScoreProcessTests.WriteSettings(AppDomain.CurrentDomain.BaseDirectory, dir);
            // Seeds the examinee on seat 1 with two type-1 answers (serial 2 unscored, serial 1
            // scored 2.5) and one type-2 answer. It also adds SCORE and SELANS rows for B2, who
            // has no Examinee row, so later checks can tell whose rows remain.
            Sql("insert into Examinee (EXAMPLCNO, EXAMNO, SEATNO, ID, NAME, CARDID, CARDPASS, DIRADD, SUBNAME, BGNTIME, ENDTIME, COURSETIME, UPDATESTATUS, ClientStatus, LoginTime, CourseScore, ISExistsAggregation) " +
                "values ('P1', 'E1', 1, '" + Enc("A1") + "', '" + Enc("Amy") + "', '" + Enc("W1") + "', '" + Enc("1234") + "', '\\TQC\\P01', 'Word', '0900', '1000', 30, '', 9, '0905', 80, '1');" +
                "insert into SCORE (cardid, examno, serialno, typeno, answer, ans, score) values ('" + Enc("A1") + "', 'E1', 2, '1', 'C', ' ', 0), " +
                "('" + Enc("A1") + "', 'E1', 1, '1', 'B', 'B', 2.5), ('" + Enc("A1") + "', 'E1', 1, '2', '　', '　', 40), ('" + Enc("B2") + "', 'E1', 1, '1', 'A', 'A', 2.5);" +
                "insert into SELANS (EXAMNO, ID, EXAMID, ANSWER) values ('E1', '" + Enc("A1") + "', 1, 'B'), ('E1', '" + Enc("B2") + "', 1, 'A');");
        }

        private static string Enc(string s) { return ExamServiceHost.Enc(s); }

        private string Sql(string sql) { return ExamServiceHost.Sql(_db, sql); }

        [Fact]
        public void Examinees_AreListedInPlainText_AddedEncrypted_AndUpdatesLogTheirChangeMask()
        {
            Examinee amy = DBFunctions.GetExaminees(1).Single();
            // GetExaminees returns the fields decrypted and keeps the stored encrypted ID in
            // ID_ENC.
            Assert.Equal(new[] { "A1", Enc("A1"), "Amy", "W1", "1234" }, new[] { amy.ID, amy.ID_ENC, amy.NAME, amy.CARDID, amy.CARDPASS });

            DBFunctions.AddExaminee(new Examinee { EXAMPLCNO = "P1", EXAMNO = "E1", SEATNO = 2, BGNTIME = "0900", ID = "B2", NAME = "Bob", CARDID = "W1", CARDPASS = "1234", DIRADD = @"\TQC\P01", UPDATESTATUS = "10000", SkillAutoScore = true });
            // The stored ID, name and password are encrypted, UPDATESTATUS is kept as given, and
            // SkillAutoScore true is stored as 1.
            Assert.Equal(Enc("B2") + "|" + Enc("Bob") + "|" + Enc("1234") + "|10000|1", Sql("select ID, NAME, CARDPASS, UPDATESTATUS, SkillAutoScore from Examinee where SEATNO = 2"));
            Assert.Equal(new[] { "A1", "B2" }, DBFunctions.GetExaminees(1).Select(e => e.ID));

            Examinee changed = DBFunctions.GetExaminees(1).First();
            changed.ID_ENC = null;
            changed.NAME = "Ann";
            changed.DIRADD = @"\TQC\P02";
            changed.UPDATESTATUS = "00101";
            DBFunctions.UpdateExaminee(new List<Examinee> { amy, changed });
            Assert.Equal(Enc("Ann") + "|\\TQC\\P02|00101", Sql("select NAME, DIRADD, UPDATESTATUS from Examinee where SEATNO = 1"));
            // The ModifyLog row holds the plain ID, the old and new names, and the last folder of
            // the old and new DIRADD (\TQC\P01 becomes P01), along with the course time and the
            // change mask.
            Assert.Equal("A1|Amy|Ann|P01|P02|30|00101", Sql("select ID, Name, N_Name, ExamPaperNo, N_ExamPaperNo, N_CourseTime, UpdateStatus from ModifyLog"));
            Assert.Equal("Ann", DBFunctions.GetAllModifyLog().Rows[0]["N_Name"]);
        }

        [Fact]
        public void ScoreDetail_ListsOneTypesScoresInOrder_AndReTestClearsTheExamineesAnswersScoresAndLogin()
        {
            string[,] detail = DBFunctions.GetScoreDetail(Enc("A1"), "E1", "1");
            // The columns are serial, answer, ans and score, in serial order. The single space in
            // serial 2's ans comes back empty, and so do the full-width spaces of the type-2 row.
            Assert.Equal(new[,] { { "1", "B", "B", "2.5" }, { "2", "C", "", "0" } }, detail);
            Assert.Equal(new[,] { { "1", "", "", "40" } }, DBFunctions.GetScoreDetail(Enc("A1"), "E1", "2"));

            DBFunctions.ReTest(DBFunctions.GetExaminees(1).ToList(), "");
            // ReTest sets the client status and exam flag to 0, empties the login time and
            // aggregation flag, and sets the course score to 0.0.
            Assert.Equal("0||0|0.0|", Sql("select ClientStatus, LoginTime, ISExaming, CourseScore, ISExistsAggregation from Examinee"));
            Assert.Empty(DBFunctions.GetScoreDetail(Enc("A1"), "E1", "1"));
            // Only B2's rows, who was not in the re-test list, are left in SCORE and SELANS.
            Assert.Equal(Enc("B2") + " " + Enc("B2"), Sql("select (select group_concat(cardid) from SCORE) || ' ' || (select group_concat(ID) from SELANS)"));
        }

        [Fact]
        public void MergeExaminees_TakesTheAttendedExamineesWithTheirScoresFromAnotherHostOfTheSamePlaceAndDate()
        {
            string other = Path.Combine(Path.GetDirectoryName(_db), "Other.mdb");
            File.Copy(_db, other);
            // The other database has three examinees for place P1 on the same date. The two with
            // ISABSET '1' are the ones expected to be merged, and only seat 5 has answers.
            ExamServiceHost.Sql(other, "delete from Examinee; delete from SCORE; delete from SELANS;" +
                "insert into Examinee (EXAMPLCNO, EXAMPLCNAME, EXAMNO, EXAMDATE, SEATNO, ID, MODEL, COURSENUM, COURSETIME, SKILLNUM, SKILLTIME, ISABSET, CourseScore) values " +
                "('P1', 'St. Mary''s', 'E2', '20260105', 5, '" + Enc("C3") + "', '31', 1, 30, 0, 0, '1', 2.5), ('P1', '', 'E2', '20260105', 6, '" + Enc("D4") + "', '31', 1, 30, 0, 0, '0', 0), " +
                "('P1', '', 'E2', '20260105', 7, '" + Enc("E5") + "', '31', null, null, null, null, '1', 0);" +
                "insert into SCORE values ('" + Enc("C3") + "', 'E2', 'P1', 1, '1', 'T1', 'B', 'B', 2.5, '2026/01/05 10:00:00', '', ' ');" +
                "insert into SELANS values ('P1', 'E2', '" + Enc("C3") + "', 1, 'T1', 'B', 10);");

            // A place number that does not match the other database's is rejected with an
            // exception.
            Assert.Throws<Exception>(() => DBFunctions.checkMergeDataIsValid(other, "P2", "20260105"));
            DBFunctions.MergeExaminees(other, "P1", "20260105");
            // The second merge must not duplicate anything: the ID list and the SELANS count below
            // are those of a single merge.
            DBFunctions.MergeExaminees(other, "P1", "20260105");
            Assert.Equal(new[] { "A1", "C3", "E5" }, DBFunctions.GetExaminees(1).Select(e => e.ID).OrderBy(id => id));
            // The doubled quote in the SQL literal is stored as one apostrophe and carried over
            // unchanged by the merge.
            Assert.Equal("St. Mary's", Sql("select EXAMPLCNAME from Examinee where SEATNO = 5"));
            Assert.Equal(new[,] { { "1", "B", "B", "2.5" } }, DBFunctions.GetScoreDetail(Enc("C3"), "E2", "1"));
            Assert.Equal("1", Sql("select count(*) from SELANS where EXAMNO = 'E2'"));
        }

        [Fact]
        public void ReleasedData_ReplacesTheTestData_WithoutTheTestAnswersAndScores()
        {
            // ConvertTestData replaces the seeded examinee with test data whose ID differs from
            // the encrypted A1.
            DBFunctions.ConvertTestData();
            string testId = Sql("select ID from Examinee");
            Assert.NotEqual(Enc("A1"), testId);
            Sql("insert into SCORE (cardid, examno, serialno, typeno, answer, ans, score) values ('" + testId + "', 'E1', 1, '1', 'B', 'B', 2.5);" +
                "insert into SELANS (EXAMNO, ID, EXAMID, ANSWER) values ('E1', '" + testId + "', 1, 'B');");

            // ConvertReleasedData brings back the seeded examinee and drops the answers given
            // under the test ID, leaving the four seeded SCORE rows.
            DBFunctions.ConvertReleasedData();
            Assert.Equal("A1", DBFunctions.GetExaminees(1).Single().ID);
            Assert.Equal("0|0|4", Sql("select (select count(*) from SCORE where cardid = '" + testId + "'), (select count(*) from SELANS where ID = '" + testId + "'), (select count(*) from SCORE)"));
        }

        [Fact]
        public void ExamPaperCsv_IsEncodedAsTheExamServiceReadsIt_AndDecodedBack()
        {
            string csv = Path.Combine(Path.GetDirectoryName(_db), "P01-0001.csv");
            File.WriteAllText(csv, "1,Word\r\n2,Excel\r\n");

            // With true the file is encoded in place with Common.StringEncrypt; with false it is
            // decoded back.
            DBFunctions.ProcessExamPaperCSV(csv, true);
            Assert.Equal(Common.StringEncrypt("1,Word\r\n2,Excel\r\n"), File.ReadAllText(csv));
            DBFunctions.ProcessExamPaperCSV(csv, false);
            Assert.Equal("1,Word\r\n2,Excel\r\n", File.ReadAllText(csv));
        }

        [Fact]
        public void ClientCheckLog_IsWrittenAgainForTheSamePC_ListedAndCleared()
        {
            string log = Path.Combine(Path.GetDirectoryName(_db), "PC01_127.0.0.1.log");
            File.WriteAllText(log, "Windows 7\r\n");
            // Writing again for the same PC name and IP leaves one record. It holds the newer OS
            // from the first line and the remaining lines as the Office versions, joined by
            // newlines.
            CheckFunctions.WritelogClientCheck(log, "PC01", "127.0.0.1");
            File.WriteAllText(log, "Windows 10\r\nOffice 2016\r\nOffice 2019\r\n");
            CheckFunctions.WritelogClientCheck(log, "PC01", "127.0.0.1");
            ClientCheck pc = DBFunctions.GetClientCheck().Single();
            Assert.Equal(new[] { "PC01", "Windows 10", "Office 2016" + Environment.NewLine + "Office 2019" }, new[] { pc.PCName, pc.OSVersion, pc.OfficeVersion });

            CheckFunctions.ClearlogClientCheck("PC01", "127.0.0.1");
            Assert.Empty(DBFunctions.GetClientCheck());
        }
    }
}
