/*
 * Runs the exam service program as a separate process on copied files, and checks its HTTP routes
 * from end to end. ExamServiceHost is shared by every test in ExamServiceTests through the class
 * fixture. It copies the program and its databases, writes a free port into the config and an
 * encrypted settings file naming the data and score folders, seeds the databases with sqlite3 and
 * starts the program. It also serves a PC folder through a loopback HttpListener, so pull uploads
 * have a source to fetch. Tests send JSON bodies, multipart forms or a JSON sQuery filter, then
 * check the responses, the files under the score folder and the database rows.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;
using System.Xml.Linq;
using MideVik;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ObraBex;
using Xunit;

namespace Enterprise.Tests
{
    /// <summary>
    /// BELVIFENExamService.exe run under Mono from a copy of its output, with its settings ini, databases and exam
    /// data made here; a loopback file server plays the exam PC that the pull-upload routes fetch from.
    /// </summary>
    public sealed class ExamServiceHost : IDisposable
    {
        /// <summary>
        /// Dir is the root of the copy; Data and Scr are the folders named in the settings file,
        /// Paper is the exam paper folder under Data, and PC is the folder the loopback server
        /// publishes at PCUrl.
        /// </summary>
        public readonly string Dir, Data, Paper, Scr, PC, PCUrl;
        public readonly HttpClient Http;
        private readonly Process _service;
        private readonly HttpListener _pc = new HttpListener();

        public ExamServiceHost()
        {
            string bin = AppDomain.CurrentDomain.BaseDirectory;
            string[] databases = { "DATA/Examinee.mdb", "DATA/EXAMCENTER.BELVIFEN/TQCANS.mdb", "DATA/EXAMCENTER.BELVIFEN/TQC/P01/EXAM/EXAM.MDB", "DATA/EXAMCENTER.BELVIFEN/TQC/P01/ANS/ANS.MDB" };
            // Every DLL beside the test assembly is copied together with the program, its config
            // and the four databases; the tests then reach those databases under Data.
            Dir = ProgramRunner.CopyOutput(Directory.GetFiles(bin, "*.dll").Select(Path.GetFileName)
                .Concat(new[] { "BELVIFENExamService.exe", "BELVIFENExamService.exe.config" }).Concat(databases).ToArray());
            Data = Path.Combine(Dir, "DATA");
            Paper = Path.Combine(Data, "EXAMCENTER.BELVIFEN", "TQC", "P01"); // DIRADD \TQC\P01
            Scr = Path.Combine(Dir, "SCRCenter");
            PC = Path.Combine(Dir, "PC");
            Directory.CreateDirectory(PC);

            // A free port is written into the copied config's Port key before the program starts;
            // Single throws if that key is missing or appears twice.
            int port = ProgramRunner.FreePort();
            string config = Path.Combine(Dir, "BELVIFENExamService.exe.config");
            XDocument xml = XDocument.Load(config);
            xml.Descendants("add").Single(a => (string)a.Attribute("key") == "Port").SetAttributeValue("value", port);
            xml.Save(config);
            // The settings text, an ExamMang section with the data and score folder paths and CRLF
            // line ends, goes through Common.StringEncrypt and is written as ASCII.
            File.WriteAllText(Path.Combine(Dir, "BELVIFENExam.ini"),
                Common.StringEncrypt("[ExamMang]\r\nDataFolder=" + Data + "\r\nSCRCenterFolder=" + Scr + "\r\n"), Encoding.ASCII);

            // IDs, names and card passwords are stored encrypted with Enc, so a login must be
            // matched against encrypted values. The two examinees differ only in seat and data.
            // The PC01 client-check row starts with UseStatus 1, which the pull-upload test sees
            // change.
            Sql(Path.Combine(Data, "Examinee.mdb"),
                "insert into Examinee (EXAMPLCNO, EXAMNO, SEATNO, ID, NAME, CARDPASS, DIRADD) values " +
                "('P1', 'E1', 1, '" + Enc("A100000001") + "', '" + Enc("Amy") + "', '" + Enc("1234") + "', '\\TQC\\P01'), " +
                "('P1', 'E1', 2, '" + Enc("A100000002") + "', '" + Enc("Bob") + "', '" + Enc("1234") + "', '\\TQC\\P01');" +
                "insert into log_ClientCheck (PCName, IPAddress, UseStatus) values ('PC01', '127.0.0.1', 1);");
            // Rows are inserted out of order, with NO '10','2','1' and sortID '2','1', so the
            // tests can see the routes sort them: answers come back 1, 2, 10, a numeric order
            // rather than the text order 1, 10, 2.
            Sql(Path.Combine(Paper, "EXAM", "EXAM.MDB"),
                "insert into CSFAP (NO, ANSWER) values ('10', 'c'), ('2', 'b'), ('1', 'a');" +
                "insert into CSFSEL (TNO, sortID) values ('T2', '2'), ('T1', '1');");

            _service = ProgramRunner.Start(Path.Combine(Dir, "BELVIFENExamService.exe"));
            // The base address ends in /api/, so tests call relative routes such as
            // Login/ClientLogin.
            Http = new HttpClient { BaseAddress = new Uri("http://127.0.0.1:" + port + "/api/") };

            // A second free port hosts the exam PC; HttpListener requires the prefix to end with a
            // slash.
            PCUrl = "http://127.0.0.1:" + ProgramRunner.FreePort() + "/";
            _pc.Prefixes.Add(PCUrl);
            _pc.Start();
            // ServeExamPC runs in the background for the fixture's lifetime; the task Task.Run
            // returns is not awaited.
            Task.Run(ServeExamPC);
        }

        /// <summary>
        /// DoEnDecrypt with true encrypts, and the tests use it to compare against the encrypted
        /// values the service stores and returns.
        /// </summary>
        public static string Enc(string s) { return CommonFunction.DoEnDecrypt(s, true); }

        /// <summary>The exam PC: answers a GET with the file of that name in PC, or 404.</summary>
        private async Task ServeExamPC()
        {
            // Requests are handled one at a time; after Stop, IsListening turns false and the
            // pending wait ends with an exception, which finishes the task.
            while (_pc.IsListening)
            {
                HttpListenerContext context = await _pc.GetContextAsync();
                // The URL path without its leading slash is taken as a file name in PC, so /ans.7z
                // reads PC/ans.7z; a name that isn't there gets 404, which the upload tests see
                // carried into the service's error.
                string file = Path.Combine(PC, context.Request.Url.AbsolutePath.TrimStart('/'));
                if (File.Exists(file))
                {
                    byte[] bytes = File.ReadAllBytes(file);
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                }
                else
                    context.Response.StatusCode = 404;
                // Closing the response sends it, so the service's download can finish.
                context.Response.Close();
            }
        }

        /// <summary>Runs SQL on a database file with sqlite3 and gives back what it prints.</summary>
        public static string Sql(string file, string sql)
        {
            // The path is quoted so that spaces in it survive. sqlite3's default output joins
            // columns with | and rows with newlines, and the assertions compare against that
            // format.
            var info = new ProcessStartInfo("sqlite3", "\"" + file + "\"")
            { UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true };
            using (Process process = Process.Start(info))
            {
                process.StandardInput.Write(sql);
                // Closing stdin ends sqlite3's input, so it runs the statements and exits; reading
                // all output before WaitForExit keeps a full pipe from blocking the process.
                process.StandardInput.Close();
                // Trim drops the final newline, so a single value compares as a plain string.
                string output = process.StandardOutput.ReadToEnd().Trim();
                process.WaitForExit();
                return output;
            }
        }

        public void Dispose()
        {
            // The program is killed and awaited before the listener stops and the client is
            // disposed.
            _service.Kill();
            _service.WaitForExit();
            _pc.Stop();
            Http.Dispose();
        }
    }

    /// <summary>
    /// All tests share one host, so files and rows written by one remain for those that run later;
    /// most tests use exam numbers of their own, such as D1, F1, U1, K1 and M1.
    /// </summary>
    public class ExamServiceTests : IClassFixture<ExamServiceHost>
    {
        private readonly ExamServiceHost _host;
        private readonly HttpClient _http;

        public ExamServiceTests(ExamServiceHost host)
        {
            _host = host;
            _http = host.Http;
        }

        private Task<HttpResponseMessage> Post(string route, object body)
        {
            // The body is an anonymous object serialized to JSON and sent as UTF-8 with the
            // application/json media type.
            return _http.PostAsync(route, new StringContent(JsonConvert.SerializeObject(body), Encoding.UTF8, "application/json"));
        }

        /// <summary>
        /// Success is asserted with the response text as the failure message; an empty body gives
        /// null, as for routes that return nothing.
        /// </summary>
        private async Task<JToken> Json(Task<HttpResponseMessage> request)
        {
            HttpResponseMessage response = await request;
            string text = await response.Content.ReadAsStringAsync();
            Assert.True(response.IsSuccessStatusCode, text);
            return text == "" ? null : JToken.Parse(text);
        }

        private static string Query(object filter)
        {
            // A GET route's filter is one JSON object, URL-escaped into sQuery, so
            // {"ItemClassNo":"TQC"} becomes ?sQuery=%7B%22ItemClassNo%22%3A%22TQC%22%7D.
            return "?sQuery=" + Uri.EscapeDataString(JsonConvert.SerializeObject(filter));
        }

        private string ExamineeDb { get { return Path.Combine(_host.Data, "Examinee.mdb"); } }

        /// <summary>Extracts a downloaded 7z archive with ObraBex.Common and lists its files.</summary>
        private static string[] Unpack(byte[] archive)
        {
            // Each call extracts into a new folder, so files from earlier archives never mix in.
            string dir = Path.Combine(Path.GetTempPath(), "unpack_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            File.WriteAllBytes(Path.Combine(dir, "a.7z"), archive);
            Common.DoExtract(Path.Combine(dir, "a.7z"), Path.Combine(dir, "out"), "");
            // Names are stripped of their folders and sorted, so nested files compare as one flat,
            // ordered list.
            return Directory.GetFiles(Path.Combine(dir, "out"), "*", SearchOption.AllDirectories).Select(Path.GetFileName).OrderBy(n => n).ToArray();
        }

        [Fact]
        public async Task Login_FindsTheExamineeByItsEncryptedId_AndStatusReportsMarkExamineeMdb()
        {
            // The ID is sent in lower case yet finds A100000001, so the lookup does not depend on
            // case; Single requires exactly one examinee in the response.
            JToken examinee = (await Json(Post("Login/ClientLogin", new { sLoginID = "a100000001", mTestVersion = 1 }))).Single();
            Assert.Equal("A100000001", (string)examinee["ID"]);
            Assert.Equal(ExamServiceHost.Enc("A100000001"), (string)examinee["ID_ENC"]);
            Assert.Equal("Amy", (string)examinee["NAME"]);
            Assert.NotEmpty((string)examinee["PID"]);

            string where = " from Examinee where SEATNO = 1";
            var status = new { EXAMNO = "E1", ID = "A100000001", ClientStatus = 1, PCName = "PC07" };
            await Json(Post("Login/ReportClientStatus", status));
            // After the first report, ISExaming is 1, PCNAME and ClientStatus come from the body
            // and IsSecondLogin is empty; the same report sent again sets IsSecondLogin to 1.
            Assert.Equal("1|PC07|1|", ExamServiceHost.Sql(ExamineeDb, "select ISExaming, PCNAME, ClientStatus, IsSecondLogin" + where));
            await Json(Post("Login/ReportClientStatus", status));
            Assert.Equal("1", ExamServiceHost.Sql(ExamineeDb, "select IsSecondLogin" + where));
            await Json(Post("Login/ReportClientStatus", new { EXAMNO = "E1", ID = "A100000001", ClientStatus = 9 }));
            // ClientStatus 9 clears ISExaming and fills LogoutTime; the expression LogoutTime <>
            // '' prints 1 when LogoutTime is filled.
            Assert.Equal("0|9|1", ExamServiceHost.Sql(ExamineeDb, "select ISExaming, ClientStatus, LogoutTime <> ''" + where));

            Assert.True((bool)await Json(_http.GetAsync("Login/LoginAvailable")));
            // Logins are allowed until ConfigData holds M_LoginAvailable with the value '0'.
            ExamServiceHost.Sql(ExamineeDb, "insert into ConfigData values ('M_LoginAvailable', '0');");
            Assert.False((bool)await Json(_http.GetAsync("Login/LoginAvailable")));
            Assert.Equal("1234", (string)await Json(_http.GetAsync("Login/GetExamWorkerPWD")));
        }

        [Fact]
        public async Task ExamData_ReadsThePaperAndWritesAnswersIntoTheExamineesCopyOfAnsMdb()
        {
            var paper = new { ItemClassNo = "TQC", DIRADD = @"\TQC\P01" };
            Assert.Equal(new[] { "1", "2", "10" }, (await Json(_http.GetAsync("ExamData/GetCSFAP" + Query(paper)))).Select(r => (string)r["NO"]));
            // CSFSEL comes back by sortID, T1 before T2, the reverse of the order in which it was
            // inserted.
            Assert.Equal(new[] { "T1", "T2" }, (await Json(_http.GetAsync("ExamData/GetCSFSEL" + Query(paper)))).Select(r => (string)r["TNO"]));

            // One answer object fills both the AP and SEL lists; D1 has no Examinee row, and these
            // routes still accept it.
            var answer = new { EXAMPLCNO = "P1", EXAMNO = "D1", ID = "A100000002", EXAMID = 1, TNO = "T1", ANSWER = "B", SPENDTIME = 30 };
            var upload = new { ItemClassNo = "TQC", ExamNo = "D1", ID = "A100000002", DIRADD = @"\TQC\P01", uploadAPANS = new[] { answer }, uploadSELANS = new[] { answer } };
            await Json(Post("ExamData/UploadSCRAPANS", upload));
            await Json(Post("ExamData/UploadSCRSELANS", upload));
            await Json(Post("ExamData/UploadSCRSCORE", new
            {
                ExamNo = "D1", ID = "A100000002",
                uploadSCORE = new[] { new { cardid = "A100000002", examno = "D1", examplaceno = "P1", SerialNo = 1, TypeNo = "1", tno = "T1", answer = "B", ans = "B", score = 2.5 } },
            }));

            var read = new { ItemClassNo = "TQC", ExamNo = "D1", ID = "A100000002" };
            Assert.Equal("B", (string)(await Json(_http.GetAsync("ExamData/GetSCRAPANS" + Query(read)))).Single()["ANSWER"]);
            Assert.Equal("T1", (string)(await Json(_http.GetAsync("ExamData/GetSCRSELANS" + Query(read)))).Single()["TNO"]);
            // Scores land in a database of their own under TestResult/D1, named ANS plus the ID,
            // with updateid holding the encrypted ID.
            Assert.Equal("2.5|" + ExamServiceHost.Enc("A100000002"),
                ExamServiceHost.Sql(Path.Combine(_host.Scr, "TestResult", "D1", "ANSA100000002.MDB"), "select score, updateid from SCORE"));
        }

        [Fact]
        public async Task FileAccess_DownloadsTheFilesAndBuildsTheArchivesOfThePaper()
        {
            File.WriteAllText(Path.Combine(_host.Paper, "EXAM", "P01.csv"), Common.StringEncrypt("1\r\n2\r\n3\r\n"));
            File.WriteAllText(Path.Combine(_host.Paper, "ANS", "readme.txt"), "ans");
            File.WriteAllText(Path.Combine(_host.Paper, "P01.PDF"), "%PDF");
            string pictures = Path.Combine(_host.Data, "EXAMCENTER.BELVIFEN");
            Directory.CreateDirectory(Path.Combine(pictures, "ATTBMP"));
            Directory.CreateDirectory(Path.Combine(pictures, "BMPLIB"));
            File.WriteAllText(Path.Combine(pictures, "ATTBMP", "a.bmp"), "a");
            File.WriteAllText(Path.Combine(pictures, "BMPLIB", "b.bmp"), "b");
            Directory.CreateDirectory(Path.Combine(_host.Scr, "F1", "P01", "A1"));
            File.WriteAllText(Path.Combine(_host.Scr, "F1", "P01", "A1", "answer.docx"), "docx");
            Directory.CreateDirectory(Path.Combine(_host.Scr, "TestResult", "F1"));
            File.WriteAllText(Path.Combine(_host.Scr, "TestResult", "F1", "ANSA1.MDB"), "mdb");
            // DIRADD is a backslash path relative to the exam center folder, escaped for the query
            // string.
            string dir = "?DIRADD=" + Uri.EscapeDataString(@"\TQC\P01");

            // The empty answer database is served byte for byte from TQCANS.mdb.
            Assert.Equal(File.ReadAllBytes(Path.Combine(pictures, "TQCANS.mdb")), await _http.GetByteArrayAsync("FileAccess/GetEmptyANSDB"));
            // The exam and answer archives hold only the files written here, not the EXAM.MDB and
            // ANS.MDB beside them.
            Assert.Equal(new[] { "P01.csv" }, Unpack(await _http.GetByteArrayAsync("FileAccess/GetExamZipFile" + dir)));
            Assert.Equal(new[] { "readme.txt" }, Unpack(await _http.GetByteArrayAsync("FileAccess/GetANSZipFile" + dir)));
            // The image archive gathers both ATTBMP and BMPLIB; Unpack flattens them to a.bmp and
            // b.bmp.
            Assert.Equal(new[] { "a.bmp", "b.bmp" }, Unpack(await _http.GetByteArrayAsync("FileAccess/GetImageZipFile")));
            Assert.Equal("a", await _http.GetStringAsync("FileAccess/GetImageByFileName?DIRFile=" + Uri.EscapeDataString(@"ATTBMP\a.bmp")));
            Assert.Equal("%PDF", await _http.GetStringAsync("FileAccess/GetExamPDFFile" + dir));
            // The CSV is stored encrypted; the route returns its lines joined by | and
            // URL-escaped, so 1, 2, 3 comes back as 1%7C2%7C3.
            Assert.Equal("1%7C2%7C3", (string)await Json(_http.GetAsync("FileAccess/GetExamSkillTBList" + dir)));
            // Here DIRADD is relative to the score folder, not to the exam center.
            Assert.Equal(new[] { "answer.docx" }, Unpack(await _http.GetByteArrayAsync("FileAccess/GetSCRZipFile?DIRADD=" + Uri.EscapeDataString(@"F1\P01\A1"))));
            Assert.Equal("mdb", await _http.GetStringAsync("FileAccess/GetSCRDATFile?DIRADD=" + Uri.EscapeDataString(@"F1\ANSA1.MDB")));
            // The route answers true for A1.7z, which has a folder A1 under F1/P01 but no file of
            // that name, and false for A2.7z, which has neither.
            Assert.True((bool)await Json(Post("FileAccess/IsLastSCRExisted", new { ExamNo = "F1", ExamPaperNo = "P01", FileName = "A1.7z" })));
            Assert.False((bool)await Json(Post("FileAccess/IsLastSCRExisted", new { ExamNo = "F1", ExamPaperNo = "P01", FileName = "A2.7z" })));
        }

        [Fact]
        public async Task FileAccess_PullUploadsFetchTheFileFromTheExamPC_AndMarkItsConnectionCheck()
        {
            // Each PC file's text names the file, so a saved copy can be traced to its source.
            foreach (string name in new[] { "ans.7z", "ans.mdb", "oa.txt", "score.pdf", "check.log" })
                File.WriteAllText(Path.Combine(_host.PC, name), "from PC: " + name);
            // SourcePath is the URL the service downloads from, and FileName is the name it saves
            // under.
            Func<string, object> filter = (name) => new { ExamNo = "U1", ExamPaperNo = "P01", ID = "A1", FileName = "A1_" + name, SourcePath = _host.PCUrl + name };

            await Json(Post("FileAccess/UploadANSFile", filter("ans.7z")));
            await Json(Post("FileAccess/UploadDATFile", filter("ans.mdb")));
            await Json(Post("FileAccess/UploadOAANS", filter("oa.txt")));
            await Json(Post("FileAccess/UploadScoreReport", filter("score.pdf")));
            await Json(Post("FileAccess/UploadCheckLog", new { PCName = "PC01", IPAddress = "127.0.0.1", SourcePath = _host.PCUrl + "check.log", ClientVersion = "2.0" }));

            // Each route saves to its own place: ANS files under exam and paper, DAT under
            // TestResult and exam, OA in an ID subfolder, reports under ScorePaper, and check logs
            // under ConnecTest named by PC name and IP, with the client version beside them in a
            // _Version.txt file.
            Assert.Equal("from PC: ans.7z", File.ReadAllText(Path.Combine(_host.Scr, "U1", "P01", "A1_ans.7z")));
            Assert.Equal("from PC: ans.mdb", File.ReadAllText(Path.Combine(_host.Scr, "TestResult", "U1", "A1_ans.mdb")));
            Assert.Equal("from PC: oa.txt", File.ReadAllText(Path.Combine(_host.Scr, "U1", "P01", "A1", "A1_oa.txt")));
            Assert.Equal("from PC: score.pdf", File.ReadAllText(Path.Combine(_host.Scr, "ScorePaper", "U1", "A1_score.pdf")));
            Assert.Equal("from PC: check.log", File.ReadAllText(Path.Combine(_host.Scr, "ConnecTest", "PC01_127.0.0.1.log")));
            Assert.Equal("2.0", File.ReadAllText(Path.Combine(_host.Scr, "ConnecTest", "PC01_127.0.0.1_Version.txt")));
            // After the check log upload, PC01's UseStatus has gone from 1 to 0.
            Assert.Equal("0", ExamServiceHost.Sql(ExamineeDb, "select UseStatus from log_ClientCheck"));

            // When the PC answers 404, the upload fails with 400 and a body that carries the 404,
            // and PC01's UseStatus becomes -1.
            HttpResponseMessage missing = await Post("FileAccess/UploadANSFile", filter("missing.7z"));
            Assert.Equal(HttpStatusCode.BadRequest, missing.StatusCode);
            Assert.Contains("404", await missing.Content.ReadAsStringAsync());
            Assert.Equal("-1", ExamServiceHost.Sql(ExamineeDb, "select UseStatus from log_ClientCheck"));
        }

        [Fact]
        public async Task FileAccess_PullUploadOfOAAnswers_KeepsTheLastFile_WhenTheExamPCsFileIsMissing()
        {
            File.WriteAllText(Path.Combine(_host.PC, "oa2.txt"), "from PC: oa2.txt");
            // FileName stays A1_oa.txt for both calls, so the failing second call targets the file
            // the first one wrote.
            Func<string, object> filter = (name) => new { ExamNo = "K1", ExamPaperNo = "P01", ID = "A1", FileName = "A1_oa.txt", SourcePath = _host.PCUrl + name };
            await Json(Post("FileAccess/UploadOAANS", filter("oa2.txt")));
            Assert.Equal(HttpStatusCode.BadRequest, (await Post("FileAccess/UploadOAANS", filter("missing.txt"))).StatusCode);
            // The earlier content is still there, so a failed fetch leaves the existing file
            // untouched.
            Assert.Equal("from PC: oa2.txt", File.ReadAllText(Path.Combine(_host.Scr, "K1", "P01", "A1", "A1_oa.txt")));
        }

        [Fact]
        public async Task FileAccess_MultipartUploadsSaveTheSentFile()
        {
            // Builds up to three form parts and leaves out any part whose text is null, so the
            // answer uploads send FILTER and FILENAME, while the check log sends FILENAME and
            // CLIENTVERSION.
            Func<string, string, string, MultipartFormDataContent> form = (filterJson, fileName, version) =>
            {
                var content = new MultipartFormDataContent();
                var parts = new[] { Tuple.Create("FILTER", (string)null, filterJson), Tuple.Create("FILENAME", fileName, "sent: " + fileName), Tuple.Create("CLIENTVERSION", "PC02_Version.txt", version) };
                foreach (var part in parts.Where(p => p.Item3 != null))
                {
                    var body = new StringContent(part.Item3);
                    body.Headers.ContentDisposition = new ContentDispositionHeaderValue("form-data") { Name = part.Item1, FileName = part.Item2 };
                    content.Add(body);
                }
                return content;
            };
            // The saved files hold the sent text, not anything from the port 9 SourcePath.
            Func<string, string> filter = (name) => JsonConvert.SerializeObject(new { ExamNo = "M1", ExamPaperNo = "P01", ID = "A1", FileName = name, SourcePath = "http://127.0.0.1:9/" });

            await Json(_http.PostAsync("FileAccess/UploadANSFileAsync", form(filter("A1.7z"), "A1.7z", null)));
            await Json(_http.PostAsync("FileAccess/UploadDATFileAsync", form(filter("A1.mdb"), "A1.mdb", null)));
            await Json(_http.PostAsync("FileAccess/UploadOAANSAsync", form(filter("oa.txt"), "oa.txt", null)));
            await Json(_http.PostAsync("FileAccess/UploadScoreReportAsync", form(filter("A1.pdf"), "A1.pdf", null)));
            // The check log is saved under the FILENAME part's file name, and the version under
            // the CLIENTVERSION part's file name.
            await Json(_http.PostAsync("FileAccess/UploadCheckLogAsync", form(null, "PC02_127.0.0.2.log", "2.1")));

            Assert.Equal("sent: A1.7z", File.ReadAllText(Path.Combine(_host.Scr, "M1", "P01", "A1.7z")));
            Assert.Equal("sent: A1.mdb", File.ReadAllText(Path.Combine(_host.Scr, "TestResult", "M1", "A1.mdb")));
            Assert.Equal("sent: oa.txt", File.ReadAllText(Path.Combine(_host.Scr, "M1", "P01", "A1", "oa.txt")));
            Assert.Equal("sent: A1.pdf", File.ReadAllText(Path.Combine(_host.Scr, "ScorePaper", "M1", "A1.pdf")));
            Assert.Equal("sent: PC02_127.0.0.2.log", File.ReadAllText(Path.Combine(_host.Scr, "ConnecTest", "PC02_127.0.0.2.log")));
            Assert.Equal("2.1", File.ReadAllText(Path.Combine(_host.Scr, "ConnecTest", "PC02_Version.txt")));
        }

        [Fact]
        public async Task LocalUpdate_OffersTheUpdateFolderUntilTheClientMarksItUpdated()
        {
            // UPDATE under Data holds what clients are offered; HaveNewSetting returns the text of
            // the ini file in that folder.
            string update = Path.Combine(_host.Data, "UPDATE");
            Directory.CreateDirectory(update);
            File.WriteAllText(Path.Combine(update, "BELVIFENExam.ini"), "settings");
            Assert.Equal("settings", await _http.GetStringAsync("FileAccess/HaveNewSetting"));
            // HaveUpdateFileManual is false at first and becomes true once a client has marked its
            // update as done.
            Assert.False((bool)await Json(_http.GetAsync("LocalUpdate/HaveUpdateFileManual")));

            Directory.CreateDirectory(Path.Combine(update, "BMP"));
            File.WriteAllText(Path.Combine(update, "BMP", "logo.jpg"), "jpg");
            // With BMP/logo.jpg added, PC03 is offered the update, and the archive holds both
            // files, flattened by Unpack.
            Assert.True((bool)await Json(_http.GetAsync("LocalUpdate/HaveUpdateFile?ClientName=PC03")));
            Assert.Equal(new[] { "BELVIFENExam.ini", "logo.jpg" }, Unpack(await _http.GetByteArrayAsync("LocalUpdate/GetUpdateZipFile")));

            // Message names the client; after this call, PC03 is no longer offered the update.
            await Json(Post("LocalUpdate/FilesUpdated", new { Message = "PC03" }));
            Assert.False((bool)await Json(_http.GetAsync("LocalUpdate/HaveUpdateFile?ClientName=PC03")));
            Assert.True((bool)await Json(_http.GetAsync("LocalUpdate/HaveUpdateFileManual")));
        }

        [Fact]
        public async Task AutoTest_HandsOutTheNextExamineeOnceWithTheExamTimes()
        {
            // Without an AutoTestEndTime row, the times are 2359 and 0900; once the row exists,
            // GetLoginInfo reports 1700 as the end time.
            Assert.Equal(new[] { "2359", "0900" }, (await Json(_http.GetAsync("AutoTest/GetExamTime"))).Select(t => (string)t));
            ExamServiceHost.Sql(ExamineeDb, "insert into ConfigData values ('AutoTestEndTime', '1700');");

            // Each call hands out an examinee not yet given, first A100000001 and then A100000002,
            // and sets their IsAutoTesting to 1; a third call finds none left and gets 400.
            Assert.Equal(new[] { "A100000001", "1700", "0900" }, (await Json(_http.GetAsync("AutoTest/GetLoginInfo"))).Select(t => (string)t));
            Assert.Equal("A100000002", (string)(await Json(_http.GetAsync("AutoTest/GetLoginInfo")))[0]);
            Assert.Equal("1|1", ExamServiceHost.Sql(ExamineeDb, "select group_concat(IsAutoTesting, '|') from Examinee"));
            Assert.Equal(HttpStatusCode.BadRequest, (await _http.GetAsync("AutoTest/GetLoginInfo")).StatusCode);
        }

        [Fact]
        public async Task Controllers_RejectPathsOutsideTheirFolders_AndNonMultipartUploads()
        {
            // Checks for 400 and returns the Message field of the JSON error body.
            Func<HttpResponseMessage, Task<string>> message = async (response) =>
            {
                Assert.Equal(HttpStatusCode.BadRequest, response.StatusCode);
                return (string)JToken.Parse(await response.Content.ReadAsStringAsync())["Message"];
            };
            // A FileName with ..\..\ would lead outside the paper folder and is refused.
            Assert.Equal("Path is outside of the target folder.", await message(await Post("FileAccess/UploadANSFile",
                new { ExamNo = "X1", ExamPaperNo = "P01", ID = "A1", FileName = @"..\..\A1.7z", SourcePath = _host.PCUrl + "ans.7z" })));
            // An ExamNo of .. would place the answer database outside the results folder and is
            // refused.
            Assert.Equal("Invalid answer database path.", await message(await Post("ExamData/UploadSCRAPANS",
                new { ExamNo = @"..\..", ID = "A1", DIRADD = @"\TQC\P01", uploadAPANS = new object[0] })));
            // A backslash in the client name is refused.
            Assert.Equal("Invalid client name.", await message(await Post("LocalUpdate/FilesUpdated", new { Message = @"PC01\x" })));

            HttpResponseMessage plain = await Post("FileAccess/UploadANSFileAsync", new { ExamNo = "X1" });
            // JSON sent to a multipart route gets 415 Unsupported Media Type.
            Assert.Equal(HttpStatusCode.UnsupportedMediaType, plain.StatusCode);
        }
    }
}
