/*
 * Drives ValdaLor's forms in tests: the report form writing Excel workbooks, the answer export,
 * the service manager form, score paper PDFs from the main form, and the exam date WebAPI client.
 * Scores writes grades into the examinee database the partial class's constructor prepares, then
 * reloads modSystem.examinees through reflection. Effects outside the process are redirected:
 * templates come from a local python http.server, opening and printing go through shell scripts
 * placed first on PATH, and AddSetting adds lines to the encrypted ini. Work started by a button
 * is awaited with WaitFor on some form state before the results are read.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using NPOI.XSSF.UserModel;
using ObraBex;
using ObraBex.Model;
using Xunit;

namespace Enterprise.Tests
{
    /// <summary>ValdaLor's reports, answer export, services, score papers and exam date, on the data of ValdaLorTests.</summary>
    public partial class ValdaLorTests
    {
        /// <summary>
        /// Five levels above the output directory; the service test copies install scripts from
        /// here.
        /// </summary>
        private static readonly string Repo = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."));

        /// <summary>Scores and states for the examinees the constructor made: seats 3-5 sit in R2, Dan (seat 2) is absent,
        /// seat 5's paper is of MODEL 4x; Amy (seat 1) has one of two course answers right and 20 skill points.</summary>
        private void Scores()
        {
            // Every examinee is marked present ('1') in class C1 with MODEL 21, course score 30
            // and skill score 20, and seat 2 is then set to '0'. COURSEDIS is set so that a right
            // answer is worth 40 and a wrong one costs 10.
            Sql("update Examinee set ISABSET='1', CLASSNAME='C1', SUBJECTNAME=SUBNAME, MODEL='21', COURSENUM=2, COURSEDIS='0,40,10', SKILLNUM=1, SKILLDIS='0,1,20', CourseScore=30, SkillScore=20;" +
                "update Examinee set ISABSET='0' where SEATNO=2; update Examinee set CLASSROOMNAME='R2' where SEATNO>2; update Examinee set MODEL='41' where SEATNO=5;" +
                "insert into SCORE (cardid, examno, serialno, typeno, answer, ans, score) values ('" + Enc("A1") + "', 'E1', 1, '1', 'B', 'B', 40), ('" + Enc("A1") + "', 'E1', 2, '1', 'C', 'D', 0), " +
                "('" + Enc("A1") + "', 'E1', 1, '2', ' ', ' ', 20), ('" + Enc("B2") + "', 'E3', 1, '1', 'A', 'A', 40), ('" + Enc("B2") + "', 'E3', 2, '1', 'B', 'B', 40)");
            // The static examinee list is replaced with a fresh load, so forms made afterwards see
            // these updates.
            ValdaLor.GetType("ValdaLor.modSystem").GetField("examinees").SetValue(null, CalreNia.DBFunctions.GetExaminees(1).ToList());
        }

        /// <summary>The desktop's opener (xdg-open) and the printer (CUPS' lp): note what they are given.</summary>
        private string Opener()
        {
            string bin = Path.Combine(_dir, "opener"), opened = Path.Combine(_dir, "opened.txt");
            Directory.CreateDirectory(bin);
            foreach (string program in new[] { "xdg-open", "lp" })
            {
                // Each stub appends its first argument as a line to opened.txt, which lets a test
                // read what was opened or printed.
                File.WriteAllText(Path.Combine(bin, program), "#!/bin/sh\necho \"$1\" >> " + opened + "\n");
                // The scripts need the execute bit to be run from PATH.
                Process.Start("chmod", "+x " + Path.Combine(bin, program)).WaitForExit();
            }
            // The folder is prepended only once, so repeated calls in one process do not grow
            // PATH.
            if (!Environment.GetEnvironmentVariable("PATH").StartsWith(bin))
                Environment.SetEnvironmentVariable("PATH", bin + ":" + Environment.GetEnvironmentVariable("PATH"));
            return opened;
        }

        private void AddSetting(string line)
        {
            string ini = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BELVIFENExam.ini");
            // The ini is decrypted, the line is inserted right after the [ExamMang] header, and
            // the text is re-encrypted as ASCII, the same form WriteSettings writes.
            File.WriteAllText(ini, Common.StringEncrypt(Common.StringDecrypt(File.ReadAllText(ini)).Replace("[ExamMang]", "[ExamMang]\r\n" + line)), Encoding.ASCII);
        }

        private static string[][] Sheet(XSSFWorkbook wb, int index)
        {
            var sheet = wb.GetSheetAt(index);
            // Rows 0 to LastRowNum, each as the text of its cells.
            return Enumerable.Range(0, sheet.LastRowNum + 1).Select(r => sheet.GetRow(r).Cells.Select(c => c.ToString()).ToArray()).ToArray();
        }

        [Fact]
        public void Report_WritesEachReportsSheets_FiltersOutPapersOfModel4_AndMarksTheAbsent()
        {
            Scores();
            string templates = Path.Combine(_dir, "templates");
            // One template workbook per paper, with 10 rows of two empty cells, saved under the
            // name the report downloads.
            foreach (string paper in new[] { "P01-1", "P02-1" })
            {
                var template = new XSSFWorkbook();
                var sheet = template.CreateSheet(paper);
                for (int r = 0; r < 10; r++)
                    foreach (int c in new[] { 0, 1 })
                        (sheet.GetRow(r) ?? sheet.CreateRow(r)).CreateCell(c).SetCellValue("");
                Directory.CreateDirectory(templates);
                using (var fs = File.Create(Path.Combine(templates, paper + "-評分表.xlsx")))
                    template.Write(fs);
            }
            // The templates are served over HTTP at ExamPaperUrl, and ExportFolder is where report
            // 3 writes.
            int port = ProgramRunner.FreePort();
            AddSetting("ExamPaperUrl=http://127.0.0.1:" + port + "/\r\nExportFolder=" + _dir + "/export/");
            // UseShellExecute is false so stderr can be redirected; the server is killed in
            // finally whatever the assertions do.
            using (var server = Process.Start(new ProcessStartInfo("python3", "-m http.server " + port + " --bind 127.0.0.1 --directory " + templates) { UseShellExecute = false, RedirectStandardError = true }))
            try
            {
                var form = Shown(new ValdaLor.frmReport());
                var list = Find<ListBox>(form, "lstReport");
                var books = new List<XSSFWorkbook>();
                foreach (int report in new[] { 0, 1, 2, 3 })
                {
                    list.SelectedIndex = report;
                    // Report 0 starts with btnMark, the other three with btnGeneral.
                    Find<Button>(form, report == 0 ? "btnMark" : "btnGeneral").PerformClick();
                    Find<Button>(form, "btnExportExcel").PerformClick();
                    // The export runs in the background and groupBox1 is enabled again once it
                    // ends, so its Enabled flag is the wait condition.
                    WaitFor(() => Find<GroupBox>(form, "groupBox1").Enabled);
                    // Report 3 writes to ExportFolder and the others write to the program
                    // directory, each file name ending in the report's list text.
                    string file = (report == 3 ? _dir + "/export/" : AppDomain.CurrentDomain.BaseDirectory) + "2026-12-15 Centre(" + list.Items[report] + ").xlsx";
                    books.Add(new XSSFWorkbook(new MemoryStream(File.ReadAllBytes(file))));
                    // Each file is deleted after reading, so the next report or test cannot pick
                    // up a stale one.
                    File.Delete(file);
                }

                // Report 0 has one sheet per classroom and time slot.
                Assert.Equal(new[] { "R1(0900~1000)", "R2(0900~1000)", "R1(1000~1100)" }, Enumerable.Range(0, 3).Select(books[0].GetSheetName));
                string[][] rows = Sheet(books[0], 2);
                // Seat 2's row: course 30 plus skill 20 = 50, Failed, Absent.
                Assert.Equal(new[] { "P1", "Centre", "R1", "C1", "", "D4", "Dan", "2", "Word", "1000~1100", "30", "20", "50", "Failed", "Absent" }, rows[1]);
                // The absent row's font colour differs from a present row's.
                Assert.NotEqual(books[0].GetSheetAt(0).GetRow(1).Cells[0].CellStyle.GetFont(books[0]).Color, books[0].GetSheetAt(2).GetRow(1).Cells[0].CellStyle.GetFont(books[0]).Color);
                Assert.Equal(new[] { "Word", "Excel" }, Enumerable.Range(0, books[1].NumberOfSheets).Select(books[1].GetSheetName));
                // Report 1 totals from the SCORE rows, 40 + 20 = 60, while report 2 uses the
                // stored CourseScore and SkillScore, 30 + 20 = 50.
                Assert.Equal(new[] { "C1", "A1", "Amy", "1", "R1", "Word", "0", "0", "40", "0", "40", "60", "Present" }, Sheet(books[1], 0)[1]);
                Assert.Equal(new[] { "C1", "A1", "Amy", "1", "R1", "Word", "0", "0", "30", "20", "20", "50", "Present" }, Sheet(books[2], 0)[1]);
                Assert.Equal(3, Sheet(books[2], 1).Length);   // Bob and Amy of E3; not the 4x paper
                Assert.Equal(new[] { "P01-1", "P02-1" }, Enumerable.Range(0, 2).Select(books[3].GetSheetName));
                // Rows 6 to 8 of the P02-1 template sheet receive the seat and id of seats 3 to 5.
                Assert.Equal(new[] { "03", "B2", "04", "A1", "05", "A1" }, Sheet(books[3], 1).Skip(6).Take(3).SelectMany(r => r));
            }
            finally { server.Kill(); }
        }

        [Fact]
        public void Report3_SumsTheSkillItems_InQuestionsOfTheSubjectsGroupSize()
        {
            Scores();
            // With SKILLNUM 3 and SkillSubNum 2, items are grouped into questions of two: items
            // 1-2 give 20 + 5 = 25 and item 3 gives 7, so skill is 32 and, with course 30, the
            // total is 62.
            Sql("update Examinee set SKILLNUM=3, SkillSubNum=2; insert into SCORE (cardid, examno, serialno, typeno, answer, ans, score) values " +
                "('" + Enc("A1") + "', 'E1', 2, '2', ' ', ' ', 5), ('" + Enc("A1") + "', 'E1', 3, '2', ' ', ' ', 7)");
            ValdaLor.GetType("ValdaLor.modSystem").GetField("examinees").SetValue(null, CalreNia.DBFunctions.GetExaminees(1).ToList());
            var form = Shown(new ValdaLor.frmReport());
            var list = Find<ListBox>(form, "lstReport");
            list.SelectedIndex = 2;
            Find<Button>(form, "btnGeneral").PerformClick();
            Find<Button>(form, "btnExportExcel").PerformClick();
            WaitFor(() => Find<GroupBox>(form, "groupBox1").Enabled);
            string file = AppDomain.CurrentDomain.BaseDirectory + "2026-12-15 Centre(" + list.Items[2] + ").xlsx";
            var book = new XSSFWorkbook(new MemoryStream(File.ReadAllBytes(file)));
            File.Delete(file);
            Assert.Equal(new[] { "30", "25", "7", "32", "62" }, Sheet(book, 0)[1].Skip(8).Take(5));   // questions of items 1-2 and 3
        }

        [Fact]
        public void ExportANS_ExtractsOrCopiesEachAnswerFolder_IntoTheChosenLayers()
        {
            Scores();
            // Seat 3's answers are a plain folder and seat 4's are the archive A1.7z; the export
            // copies the one and extracts the other.
            string paper = Path.Combine(_dir, "SCR", "E3", "P02-1");
            Directory.CreateDirectory(Path.Combine(paper, "B2", "Q1"));
            File.WriteAllText(Path.Combine(paper, "B2", "Q1", "ans.docx"), "bob");
            Directory.CreateDirectory(Path.Combine(_dir, "zip", "Q1"));
            File.WriteAllText(Path.Combine(_dir, "zip", "Q1", "ans.docx"), "amy");
            // The archive stores Q1 relative to the zip folder, so extraction recreates Q1 under
            // the examinee's folder.
            Process.Start(new ProcessStartInfo("7z", "a " + Path.Combine(paper, "A1.7z") + " Q1") { WorkingDirectory = Path.Combine(_dir, "zip"), UseShellExecute = false, RedirectStandardOutput = true }).WaitForExit();

            var form = Shown(new ValdaLor.frmExportANS());
            string export = Path.Combine(_dir, "export") + "/";
            Find<TextBox>(form, "txtExportDir").Text = export;
            // The default layers are classroom, exam time and exam paper.
            Assert.Equal(new[] { "Classroom", "Exam time", "Exam paper" }, new[] { "cmbLayer1", "cmbLayer2", "cmbLayer3" }.Select(c => Find<ComboBox>(form, c).Text));
            Find<Button>(form, "btnExportANS").PerformClick();
            WaitFor(() => _seen.Any());
            Assert.Equal(new[] { "Export done: 4" }, _seen);   // the present examinees
            // The path is the three layers, then seat_id, then the answer files.
            Assert.Equal("amy", File.ReadAllText(export + "R2/0900~1000/P02-1/4_A1/Q1/ans.docx"));
            Assert.Equal("bob", File.ReadAllText(export + "R2/0900~1000/P02-1/3_B2/Q1/ans.docx"));
            // Seat 1 has no answers under SCR, yet its folder is still created.
            Assert.True(Directory.Exists(export + "R1/0900~1000/P01-1/1_A1"));
        }

        [Fact]
        public void ExportANS_BySubject_GoesOnPastAnExamineeWithoutAnswers()
        {
            Scores();
            Directory.CreateDirectory(Path.Combine(_dir, "SCR", "E3", "P02-1", "B2", "Q1"));
            File.WriteAllText(Path.Combine(_dir, "SCR", "E3", "P02-1", "B2", "Q1", "ans.docx"), "bob");
            var form = Shown(new ValdaLor.frmExportANS());
            string export = Path.Combine(_dir, "export") + "/";
            Find<TextBox>(form, "txtExportDir").Text = export;
            // With the subject layer, each file is written flat under the subject folder as
            // exam_paper_id_filename.
            Find<ComboBox>(form, "cmbLayer1").Text = "Answer files by subject";
            Find<Button>(form, "btnExportANS").PerformClick();
            WaitFor(() => _seen.Any());
            Assert.Equal(new[] { "Export done: 4" }, _seen);   // seat 1 has no answers in SCR
            Assert.Equal("bob", File.ReadAllText(export + "S1/E3_P02-1_B2_ans.docx"));
        }

        [Fact]
        public void Service_InstallsStartsStopsAndUninstallsTheExamService_AndTheLoginSwitchReachesIt()
        {
            // SERVICE_MANAGER_DIR is pointed into the test directory before the form is created.
            Environment.SetEnvironmentVariable("SERVICE_MANAGER_DIR", Path.Combine(_dir, "services"));
            string svc = Path.Combine(_dir, "svc"), bin = AppDomain.CurrentDomain.BaseDirectory;
            // The exam service folder gets every dll and both executables; the score folder gets
            // the dlls and the scoring service.
            foreach (string file in Directory.GetFiles(bin, "*.dll").Concat(new[] { bin + "BELVIFENExamService.exe", bin + "RalnoVexProcessService.exe" }))
                File.Copy(file, Path.Combine(svc, Path.GetFileName(file)), true);
            foreach (string cmd in new[] { "install.cmd", "uninstall.cmd" })
                File.Copy(Path.Combine(Repo, "013_SydeRio", "host", cmd), Path.Combine(svc, cmd));
            foreach (string file in Directory.GetFiles(bin, "*.dll").Concat(new[] { bin + "RalnoVexProcessService.exe" }))
                File.Copy(file, Path.Combine(_dir, "score", Path.GetFileName(file)), true);
            foreach (string cmd in new[] { "install.cmd", "uninstall.cmd" })
                File.Copy(Path.Combine(Repo, "016_RalnoVex", "service", cmd), Path.Combine(_dir, "score", cmd));
            int port = ProgramRunner.FreePort();
            // The config's 8080 is swapped for a free port, which the login API calls below use.
            File.WriteAllText(Path.Combine(svc, "BELVIFENExamService.exe.config"), File.ReadAllText(bin + "BELVIFENExamService.exe.config").Replace("\"8080\"", "\"" + port + "\""));
            File.Copy(bin + "BELVIFENExam.ini", Path.Combine(svc, "BELVIFENExam.ini"));

            var form = Shown(new ValdaLor.frmService(CalreNia.DBFunctions.IsLoginAvailable()));
            // listView2 is private and read through reflection; sub-item 1 holds each service's
            // status text.
            var list = (ListView)form.GetType().GetField("listView2", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
            Assert.Equal(new[] { "BELVIFENExamService is not installed.", "RalnoVexProcessService is not installed." }, list.Items.Cast<ListViewItem>().Select(i => i.SubItems[1].Text));
            list.Items[0].Selected = true;
            Find<Button>(form, "btnInstall").PerformClick();
            WaitFor(() => list.Items[0].SubItems[1].Text == "BELVIFENExamService is running.");
            try
            {
                var http = new HttpClient();
                Func<string> available = () => http.GetStringAsync("http://127.0.0.1:" + port + "/api/Login/LoginAvailable").Result;
                // Polls until the API answers true, treating a failed request as not yet running.
                WaitFor(() => { try { return available() == "true"; } catch (AggregateException) { return false; } });
                var check = Find<CheckBox>(form, "chkSetAvailable");
                foreach (string answer in new[] { "false", "true" })
                {
                    // CheckBox has no PerformClick, so its protected OnClick is invoked; the two
                    // clicks set the flag to false and then back to true.
                    check.GetType().GetMethod("OnClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(check, new object[] { EventArgs.Empty });
                    Assert.Equal(answer, available());
                }
            }
            finally
            {
                // The service is stopped in finally, so a failed login check still leaves it
                // stoppable and uninstallable.
                Find<Button>(form, "btnStop").PerformClick();
            }
            WaitFor(() => list.Items[0].SubItems[1].Text == "BELVIFENExamService is out of service.");
            Find<Button>(form, "btnUninstall").PerformClick();
            WaitFor(() => list.Items[0].SubItems[1].Text == "BELVIFENExamService is not installed.");
            list.Items[0].Selected = false;
            list.Items[1].Selected = true;
            foreach (var step in new[] { Tuple.Create("btnInstall", "is running."), Tuple.Create("btnStop", "is out of service."), Tuple.Create("btnUninstall", "is not installed.") })
            {
                Find<Button>(form, step.Item1).PerformClick();
                WaitFor(() => list.Items[1].SubItems[1].Text == "RalnoVexProcessService " + step.Item2 && form.Cursor == Cursors.Default);   // and the click's wait has ended
            }
            // One prompt is recorded per action and per check-box click, in the order they ran.
            Assert.Equal(new[] { "Install BELVIFENExamService?", "Stop examinees from logging in?", "Let examinees log in?", "Stop BELVIFENExamService ?", "Uninstall BELVIFENExamService ?",
                "Install RalnoVexProcessService?", "Stop RalnoVexProcessService ?", "Uninstall RalnoVexProcessService ?" }, _seen);
        }

        [Fact]
        public void ScorePaper_HoldsTheExamineesScores_AndPassesFrom70()
        {
            Scores();
            // MODEL 11 is set for every examinee before the score papers are made.
            Sql("update Examinee set MODEL='11'");
            LogIn("W1", "1234");
            var main = Shown(new ValdaLor.frmMain());
            var grid = Find<DataGridView>(main, "dgvExaminee");
            var text = new Dictionary<string, string>();
            foreach (string exam in new[] { "E1", "E3" })
            {
                // The first row of each exam with a seat below 4: seat 1 in E1 and the E3 examinee
                // B2.
                var row = grid.Rows.Cast<DataGridViewRow>().First(r => ((Examinee)r.DataBoundItem).EXAMNO == exam && ((Examinee)r.DataBoundItem).SEATNO < 4);
                grid.CurrentCell = row.Cells[0];
                Find<Button>(main, "btnGenerateScorePaper").PerformClick();
                string id = ((Examinee)row.DataBoundItem).ID;
                var pdf = new Spire.Pdf.PdfDocument();
                pdf.LoadFromFile(Path.Combine(_dir, "SCR", "ScorePaper", exam, id + "_Score.PDF"));
                // Spaces are stripped so the asserted fragments match whatever spacing the PDF
                // text has.
                text[exam] = pdf.Pages[0].ExtractText().Replace(" ", "");
                Assert.True(File.Exists(Path.Combine(_dir, "SCR", "ScorePaper", exam, id + "_Check.PDF")));
            }
            Assert.Empty(_seen);
            string opened = Opener();
            Find<Button>(main, "btnViewScorePaper").PerformClick();
            WaitFor(() => File.Exists(opened));
            // View opens the last generated paper, which is the E3 one.
            Assert.Equal(_dir + "/SCR/ScorePaper/E3/B2_Score.PDF\n", File.ReadAllText(opened));
            Find<Button>(main, "btnPrintScorePaper").PerformClick();
            // Print hands lp a file whose name ends in _B2.pdf.
            Assert.Matches("_B2.pdf\n$", File.ReadAllText(opened));
            // In E1, one right answer at 40 and one wrong at -10 give 30, Failed; in E3, two right
            // answers at 40 give 80, Passed, on either side of the pass mark of 70.
            foreach (string part in new[] { "TQCScoreReport", "Name:Amy", "ID:A1", "Right/points:1/40", "Wrong/pointsoff:1/-10", "Questions/coursescore:2/30", "30/Failed" })
                Assert.Contains(part, text["E1"]);
            Assert.Contains("80/Passed", text["E3"]);
        }

        [Fact]
        public void ScorePaper_IsNotWritten_WhenTheCourseScoringIsMalformed()
        {
            Scores();
            // COURSEDIS now holds a single value, which the course scoring rejects.
            Sql("update Examinee set MODEL='11', COURSEDIS='40'");
            LogIn("W1", "1234");
            var main = Shown(new ValdaLor.frmMain());
            var grid = Find<DataGridView>(main, "dgvExaminee");
            grid.CurrentCell = grid.Rows.Cast<DataGridViewRow>().First(r => ((Examinee)r.DataBoundItem).EXAMNO == "E1").Cells[0];
            Find<Button>(main, "btnGenerateScorePaper").PerformClick();
            // A message is shown instead and no PDF is written.
            Assert.NotEmpty(_seen);
            Assert.False(File.Exists(Path.Combine(_dir, "SCR", "ScorePaper", "E1", "A1_Score.PDF")));
        }

        [Fact]
        public void ExamDate_IsAskedOfTheExamDateWebAPI_TheSettingNames()
        {
            int port = ProgramRunner.FreePort();
            string dates = Path.Combine(_dir, "dates.csv");
            // Each row holds paper, product, exam and date.
            File.WriteAllText(dates, "P1,TQC,E1,20261201\nP1,TQC,E2,20261215\nP2,TQC,E3,20261220\nP1,ITE,E4,20261230\n");
            AddSetting("ScoreServiceName=http://127.0.0.1:" + port + "/ExamDataWebApi/api/ExamData/LatestExamDate");
            var config = Activator.CreateInstance(ValdaLor.GetType("ValdaLor.SystemConfig"));
            string url = (string)config.GetType().GetProperty("sWebAPIGetExamDate").GetValue(config);
            Assert.Equal("http://127.0.0.1:" + port + "/ExamDataWebApi/api/ExamData/LatestExamDate", url);
            // The date service reads the CSV and listens on the chosen port; it is killed in
            // finally.
            Process service = ProgramRunner.Start("ExamDateService.exe", port.ToString(), dates);
            try
            {
                object api = Activator.CreateInstance(ValdaLor.GetType("ValdaLor.WebAPI"));
                Func<string, string> ask = exam =>
                {
                    var date = (Task<string>)api.GetType().GetMethod("GetExamDate").Invoke(api, new object[] { url, "TQC", "P1", exam, "" });
                    WaitFor(() => date.IsCompleted);   // it continues on the window thread
                    return date.Result;
                };
                // An empty exam asks for P1's latest TQC date: E3 belongs to P2 and E4 to ITE, so
                // only E1 and E2 compete and the later one wins.
                Assert.Equal("20261215", ask(""));
                Assert.Equal("20261201", ask("E1"));
                // An exam not in the CSV gives an empty string.
                Assert.Equal("", ask("E9"));
            }
            finally { service.Kill(); }
        }
    }
}
