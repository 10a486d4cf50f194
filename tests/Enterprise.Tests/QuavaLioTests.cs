/*
 * Runs QuavaLio.exe in a fresh copy of its files, passing the plug-in name, a command and a
 * '|'-delimited argument string. The tests check the files and the Temp/ans.mdb rows that the
 * plug-in writes. Most tests start ScoringService.exe on a free port over a scores folder seeded
 * with three scores for paper 10003 and one personal ID. One test serves HTTP itself to make the
 * service fail. The class shares the "Temp/ans.mdb" collection with other users of that file.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using VelneTro.DB;
using Xunit;

namespace Enterprise.Tests
{
    /// <summary>QuavaLio loading the CSFPython3 plug-in, which asks the scoring web service.</summary>
    [Collection("Temp/ans.mdb")]
    public class QuavaLioTests
    {
        /// <summary>
        /// These files are copied into every run folder, the Access database included, so each run
        /// writes to its own ans.mdb.
        /// </summary>
        private static readonly string[] Program = { "QuavaLio.exe", "CSFPython3.dll", "VelneTro.dll", "Jet.dll", "SqlServer.dll", "Temp/ans.mdb" };

        private static string Args(string webPath, string personalId = "A123456789")
        {
            // Between the outer '|' come the service URL, the exam number, the place number, the
            // paper number, the personal ID, the encrypted ID, the date and the serial numbers
            // asked for.
            return "|" + webPath + "|B60154|1234567|10003|" + personalId + "|ENC01|2026-12-15|1,3|";
        }

        /// <summary>Runs the scoring service stand-in over a scores folder holding one examinee's scores.</summary>
        private static void WithService(Action<string, string> test)
        {
            string scores = Path.Combine(Path.GetTempPath(), "scores_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(scores, "10003"));
            // The scores file sits under the paper number and is named by the personal ID; each
            // line holds the serial, the file, the score and the status.
            File.WriteAllLines(Path.Combine(scores, "10003", "A123456789.csv"), new[] { "1,Q1.py,20,OK", "2,Q2.py,10,OK", "3,Q3.py,12.5,OK" });
            int port = ProgramRunner.FreePort();
            // Start returns once the service prints its first line, so it is listening before the
            // test runs.
            using (Process service = ProgramRunner.Start("ScoringService.exe", port.ToString(), scores))
                try
                {
                    test("http://127.0.0.1:" + port + "/", scores);
                }
                finally
                {
                    // The service is killed in finally so that a failing assertion does not leave
                    // it holding the port.
                    service.Kill();
                }
        }

        private static string Read(string dir, string file)
        {
            // A leading UTF-8 byte order mark, if any, is trimmed before the text is compared.
            return File.ReadAllText(Path.Combine(dir, file)).TrimStart('\uFEFF');
        }

        [Fact]
        public void GetFinalScore_WritesTheRequestedScoresToTheFilesAndAnsMdb()
        {
            WithService((url, scores) =>
            {
                string dir = ProgramRunner.CopyOutput(Program);

                ProgramRunner.Run(dir, "QuavaLio.exe", "CSFPython3", "getfinalscore", Args(url + "GetFinalScore"));

                Assert.Contains("\"Scores\":[{\"SerialNo\":1,\"FileNo\":\"Q1.py\",\"Score\":20", Read(dir, "AutoScoreResultScore.txt"));
                // Only serials 1 and 3, the ones asked for, are logged, after the paper number and
                // date; carriage returns are dropped before comparing.
                Assert.Equal("本次評分卷號:10003\n測驗日期:2026-12-15\n第1題:得20分，OK\n第3題:得12.5分，OK\n",
                    Read(dir, "T3OAScore.log").Replace("\r", ""));
                Assert.Contains("getfinalscore(" + Args(url + "GetFinalScore") + ") OK", Read(dir, "AutoScoreGetResultScore.log"));
                IDatabase db = DBFunction.GetDBObject(DBFunction.DBType.ACCESS);
                db.sConnectionString = "Provider=Microsoft.Jet.Oledb.4.0;Data Source=" + dir + "\\Temp\\ans.mdb;Jet OLEDB:Database Password=1111";
                db.SetConnection();
                db.ExecSQL("select ExamplaceNo, ExamNo, ID, ExamID, Score, Status from OAANS order by ExamID", out int rows, out DataTable table);
                db.CloseConnection();
                // There are two rows, one for each requested serial; ordering by ExamID makes row
                // 1 serial 3.
                Assert.Equal(2, rows);
                // The exam and place numbers and the encrypted ID come from the arguments; ExamID
                // comes back as a 64-bit integer and the status as Y.
                Assert.Equal(new object[] { "1234567", "B60154", "ENC01", 3L, 12.5, "Y" }, table.Rows[1].ItemArray);
            });
        }

        [Fact]
        public void ClearScore_ClearsTheExamineesScoresOrLogsWhyNot()
        {
            WithService((url, scores) =>
            {
                string dir = ProgramRunner.CopyOutput(Program);

                ProgramRunner.Run(dir, "QuavaLio.exe", "CSFPython3", "clearscore", Args(url + "ClearScore"));
                // A successful clear deletes the examinee's scores file on the service side and
                // writes no log.
                Assert.False(File.Exists(Path.Combine(scores, "10003", "A123456789.csv")));
                Assert.False(File.Exists(Path.Combine(dir, "AutoScoreClearScore.log")));

                // An empty personal ID makes the service refuse, and its message is logged after
                // the plug-in's prefix.
                ProgramRunner.Run(dir, "QuavaLio.exe", "CSFPython3", "clearscore", Args(url + "ClearScore", ""));
                Assert.Equal("無法清除成績：PaperNo and PersonalID are required", Read(dir, "AutoScoreClearScore.log"));
            });
        }

        [Fact]
        public void GetFinalScore_RetriesAFailingServiceAndLogsWhenItGivesUp()
        {
            int port = ProgramRunner.FreePort(), requests = 0;
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            new Thread(() =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext context;
                    try { context = listener.GetContext(); } catch (HttpListenerException) { return; }
                    byte[] body = Encoding.UTF8.GetBytes("{\"PaperNo\":\"10003\",\"ExamDate\":\"2026-12-15\",\"Scores\":[{\"SerialNo\":1,\"Score\":7,\"Status\":\"OK\"}]}");
                    // The first four requests get 500 and the fifth gets 200, so the five expected
                    // requests mean four retries before success.
                    context.Response.StatusCode = ++requests <= 4 ? 500 : 200;
                    context.Response.OutputStream.Write(body, 0, body.Length);
                    context.Response.Close();
                }
            }) { IsBackground = true }.Start();
            try
            {
                string dir = ProgramRunner.CopyOutput(Program);
                ProgramRunner.Run(dir, "QuavaLio.exe", "CSFPython3", "getfinalscore", Args("http://127.0.0.1:" + port + "/GetFinalScore"));
                Assert.Equal(5, requests);
                Assert.Contains("第1題:得7分，OK", Read(dir, "T3OAScore.log"));

                string unreachable = ProgramRunner.CopyOutput(Program);
                // A new free port with nothing listening makes every request fail.
                ProgramRunner.Run(unreachable, "QuavaLio.exe", "CSFPython3", "getfinalscore", Args("http://127.0.0.1:" + ProgramRunner.FreePort() + "/GetFinalScore"));
                Assert.StartsWith("無法取回成績：", Read(unreachable, "AutoScoreGetResultScore.log"));
                // When the plug-in gives up, it logs the failure and writes no score log.
                Assert.False(File.Exists(Path.Combine(unreachable, "T3OAScore.log")));
            }
            finally
            {
                listener.Stop();
            }
        }

        [Fact]
        public void QuavaLio_LogsAMissingPlugInOrTooFewArguments()
        {
            string dir = ProgramRunner.CopyOutput("QuavaLio.exe");

            // The folder holds only QuavaLio.exe, so the plug-in cannot be loaded.
            ProgramRunner.Run(dir, "QuavaLio.exe", "CSFPython3", "clearscore", "|x|");
            ProgramRunner.Run(dir, "QuavaLio.exe", "CSFPython3");

            // Both failures are written to the same log file.
            string log = Read(dir, "AutoScoreGetResultScore.log");
            Assert.Contains("遺失", log);
            Assert.Contains("傳入參數錯誤", log);
        }
    }
}
