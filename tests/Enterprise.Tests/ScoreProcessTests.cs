/*
 * Runs clsScoreProcess.exe once against a copied Examinee.mdb and answer databases, then reads the
 * results back with SQL. WriteSettings writes the encrypted settings file the program reads,
 * pointing its data and SCR folders into the test copy. The test checks the per-seat scores, the
 * copied answer rows, the imported client check log and the work log. A second run must find no
 * work, which shows that the first pass recorded what it aggregated.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using ObraBex;
using Xunit;

namespace Enterprise.Tests
{
    /// <summary>clsScoreProcess.exe: one aggregation pass over Examinee.mdb and the answer databases under SCR\TestResult.</summary>
    public class ScoreProcessTests
    {
        /// <summary>
        /// ID columns hold this encrypted form, while the answer database file names use the plain
        /// id.
        /// </summary>
        private static string Enc(string s) { return ExamServiceHost.Enc(s); }

        /// <summary>A copy of the program with Examinee.mdb in DATA and the folder SCR, which its settings ini names.</summary>
        private static string CopyProgram()
        {
            string bin = AppDomain.CurrentDomain.BaseDirectory;
            // Every dll next to the test assembly is copied along with the executable and the
            // examinee database.
            string dir = ProgramRunner.CopyOutput(Directory.GetFiles(bin, "*.dll").Select(Path.GetFileName)
                .Concat(new[] { "clsScoreProcess.exe", "DATA/Examinee.mdb" }).ToArray());
            WriteSettings(dir, dir);
            return dir;
        }

        /// <summary>The encrypted settings ini BELVIFENExam.ini in folder, pointing at dir's DATA and SCR.</summary>
        internal static void WriteSettings(string folder, string dir)
        {
            // The whole ini text is encrypted and written as ASCII, with DataFolder and
            // SCRCenterFolder both set under dir.
            File.WriteAllText(Path.Combine(folder, "BELVIFENExam.ini"),
                Common.StringEncrypt("[ExamMang]\r\nDataFolder=" + dir + "/DATA\r\nSCRCenterFolder=" + dir + "/SCR\r\n"), Encoding.ASCII);
        }

        /// <summary>An answer database as the exam service keeps it: SCR\TestResult\E1\ANS&lt;ID&gt;.MDB.</summary>
        private static void AnswerDatabase(string dir, string id, string sql)
        {
            // E1 in the path is the exam number the Examinee rows use.
            string file = Path.Combine(dir, "SCR", "TestResult", "E1", "ANS" + id + ".MDB");
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            // Each answer database starts as a copy of the TQCANS.mdb template, so its tables
            // exist before the inserts.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DATA", "EXAMCENTER.BELVIFEN", "TQCANS.mdb"), file);
            ExamServiceHost.Sql(file, sql);
        }

        [Fact]
        public void OnePass_AggregatesEachSubmittedExamineesAnswersAndScores_ThenFindsNothingLeft()
        {
            string dir = CopyProgram(), db = Path.Combine(dir, "DATA", "Examinee.mdb");
            string a = Enc("A1"), b = Enc("B2");
            // Seats 1 and 2 have ClientStatus 9 and seat 3 has 1; the work list count of 2 below
            // matches the two seats at 9.
            ExamServiceHost.Sql(db, "insert into Examinee (EXAMNO, SEATNO, ID, DIRADD, MODEL, COURSENUM, COURSETIME, SKILLNUM, SKILLTIME, ClientStatus) values " +
                "('E1', 1, '" + a + "', '\\TQC\\P01', '31', 2, 30, 1, 60, 9), ('E1', 2, '" + b + "', '\\TQC\\P02', '20', 0, 0, 3, 60, 9), " +
                "('E1', 3, '" + Enc("C3") + "', '\\TQC\\P01', '31', 2, 30, 1, 60, 1);");
            // Seat 1's course score comes from its typeno-1 SCORE rows, 50 + 0 = 50.0, and its
            // skill score from the typeno-2 row, 30.5.
            AnswerDatabase(dir, "A1", "insert into SELANS values ('P1','E1','" + a + "',1,'T1','B',10), ('P1','E1','" + a + "',2,'T2','C',12);" +
                "insert into APANS values ('P1','E1','" + a + "',1,' ','x = 1',100);" +
                "insert into SCORE values ('" + a + "','E1','P1',1,'1','T1','B','B',50,'2026/01/05 10:00:00','',' '), " +
                "('" + a + "','E1','P1',2,'1','T2','D','C',0,'2026/01/05 10:00:00','',' '), ('" + a + "','E1','P1',1,'2',' ',' ',' ',30.5,'2026/01/05 10:00:00','',' ');");
            // Seat 2 has only OAANS rows, giving 20 + 15.5 = 35.5 skill points; with COURSENUM 0,
            // its course score stays empty.
            AnswerDatabase(dir, "B2", "insert into OAANS values ('P1','E1','" + b + "','1','20','OK'), ('P1','E1','" + b + "','2','15.5','OK');");
            Directory.CreateDirectory(Path.Combine(dir, "SCR", "ConnecTest"));
            // A client check log named PCName_IPAddress.log, with the OS on its first line.
            File.WriteAllText(Path.Combine(dir, "SCR", "ConnecTest", "PC01_127.0.0.1.log"), "Windows 10\r\nOffice 2016\r\n");

            string output;
            Assert.Equal(0, ProgramRunner.Run(out output, dir, "clsScoreProcess.exe"));
            Assert.Equal("Sys_Open()|Sys_GetWorkList().count = 2|Sys_Close()", output.Trim().Replace("\n", "|"));
            // Per seat: course score, skill score and aggregation flag; seat 3 is left untouched.
            Assert.Equal("1|50.0|30.5|1 2||35.5|1 3|||", ExamServiceHost.Sql(db,
                "select group_concat(SEATNO || '|' || ifnull(CourseScore, '') || '|' || ifnull(SkillScore, '') || '|' || ifnull(ISExistsAggregation, ''), ' ') from Examinee"));
            // The counts of copied SELANS, APANS and OAANS rows come first, then the SCORE rows.
            // Seat 2's SKILLNUM of 3 against two OAANS rows shows as skill rows 20.0, 15.5 and
            // 0.0.
            Assert.Equal("2 1 2 1:1:50.0 1:2:0.0 2:1:30.5 2:1:20.0 2:2:15.5 2:3:0.0", ExamServiceHost.Sql(db,
                "select (select count(*) from SELANS) || ' ' || (select count(*) from APANS) || ' ' || (select count(*) from OAANS) || ' ' || " +
                "(select group_concat(typeno || ':' || serialno || ':' || score, ' ') from SCORE)"));
            Assert.Equal("PC01|127.0.0.1|Windows 10", ExamServiceHost.Sql(db, "select PCName, IPAddress, OSVersion from log_ClientCheck"));
            // Once imported, the log is renamed with ok before its extension.
            Assert.True(File.Exists(Path.Combine(dir, "SCR", "ConnecTest", "PC01_127.0.0.1ok.log")));
            string log = File.ReadAllText(Directory.GetFiles(Path.Combine(dir, "clsScoreProcess_Log")).Single());
            Assert.Contains("v DoWork(開始處理 " + a + ",E1)", log);
            Assert.Contains("v DoWork(開始處理 " + b + ",E1)", log);

            // The rerun finds no work: seats 1 and 2 were aggregated by the first pass, and seat 3
            // is not at status 9.
            Assert.Equal(0, ProgramRunner.Run(out output, dir, "clsScoreProcess.exe"));
            Assert.Equal("Sys_Open()|Sys_GetWorkList().count = 0|Sys_Close()", output.Trim().Replace("\n", "|"));
        }
    }
}
