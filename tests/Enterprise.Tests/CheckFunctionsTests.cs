/*
 * Exercises CalreNia.CheckFunctions in two areas. One is fetching an exam PC's check log over
 * HTTP, with an HttpListener on a free loopback port serving files from a temp folder. The other
 * is archiving an exam data tree with CheckDATAZip. The resulting 7z archives are listed with the
 * 7z command line to see which files went in.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Threading.Tasks;
using CalreNia;
using Xunit;

namespace Enterprise.Tests
{
    /// <summary>CalreNia.CheckFunctions: an exam PC's check log over HTTP (the PC played by a loopback file server) and the exam folders' archives.</summary>
    public class CheckFunctionsTests
    {
        private static string NewFolder()
        {
            string dir = Path.Combine(Path.GetTempPath(), "check_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        private static string List7z(string archive)
        {
            // 7z l lists the archive's entries, and the whole of stdout is read before the process
            // is disposed.
            var info = new ProcessStartInfo("7z", "l \"" + archive + "\"") { UseShellExecute = false, RedirectStandardOutput = true };
            using (Process process = Process.Start(info))
                return process.StandardOutput.ReadToEnd();
        }

        [Fact]
        public void ClientCheckLog_IsFetchedFromTheExamPC_AndAnUnreachableLogReachesTheCaller()
        {
            // scr ends with a slash so that scr + "ConnecTest" below forms a subfolder path.
            string pc = NewFolder(), scr = NewFolder() + "/";
            // The log name combines today's date, the PC name and _Environ.log.
            File.WriteAllText(Path.Combine(pc, DateTime.Now.ToString("yyyyMMdd") + "_PC01_Environ.log"), "Windows 10\r\nOffice 2016\r\n");
            int port = ProgramRunner.FreePort();
            var http = new HttpListener();
            http.Prefixes.Add("http://127.0.0.1:" + port + "/");
            http.Start();
            Task.Run(async () =>
            {
                while (http.IsListening)
                {
                    HttpListenerContext context = await http.GetContextAsync();
                    // The request path maps straight to a file in pc; a missing file gets 404 and
                    // an empty body.
                    string file = Path.Combine(pc, context.Request.Url.AbsolutePath.TrimStart('/'));
                    context.Response.StatusCode = File.Exists(file) ? 200 : 404;
                    if (File.Exists(file)) context.Response.OutputStream.Write(File.ReadAllBytes(file), 0, (int)new FileInfo(file).Length);
                    context.Response.Close();
                }
            });
            try
            {
                // PC01's log exists but PC02's does not, and that 404 surfaces as a WebException
                // rather than a false result.
                Assert.True(CheckFunctions.GetClientConnection(scr, "PC01", "127.0.0.1", port.ToString()));
                Assert.Contains("404", Assert.ThrowsAny<WebException>(() => CheckFunctions.GetClientConnection(scr, "PC02", "127.0.0.1", port.ToString())).Message);
                string log = CheckFunctions.GetClientCheckLog(scr, "PC01", "127.0.0.1", port.ToString());
                Assert.Equal("Windows 10\r\nOffice 2016\r\n", File.ReadAllText(log));
                // Only the successful PC01 check left a file, named PC_IP.log, in ConnecTest.
                Assert.Equal(new[] { "PC01_127.0.0.1.log" }, Array.ConvertAll(Directory.GetFiles(scr + "ConnecTest"), Path.GetFileName));
            }
            finally
            {
                // Stopping in finally frees the port even when an assertion fails.
                http.Stop();
            }
        }

        [Fact]
        public void CheckDATAZip_ArchivesEachExamAndAnswerFolderWithoutItsDatabases_AndTheImagesOnce()
        {
            string data = NewFolder(), center = Path.Combine(data, "EXAMCENTER.BELVIFEN");
            // Builds an exam folder and an answer folder, each holding a database, plus images in
            // ATTBMP and BMPLIB.
            foreach (string file in new[] { "TQC/P01/EXAM/EXAM.MDB", "TQC/P01/EXAM/Q1.docx", "TQC/P01/ANS/ANS.MDB", "TQC/P01/ANS/note.txt", "ATTBMP/a.bmp", "BMPLIB/b.bmp" })
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(center, file)));
                File.WriteAllText(Path.Combine(center, file), file);
            }

            CheckFunctions.CheckDATAZip(data);
            string exam = List7z(Path.Combine(center, "TQC/P01/EXAM/EXAM.7Z"));
            Assert.Contains("Q1.docx", exam);
            // The .MDB files are left out of each folder's archive.
            Assert.DoesNotContain("EXAM.MDB", exam);
            Assert.Contains("note.txt", List7z(Path.Combine(center, "TQC/P01/ANS/ANS.7Z")));
            string images = List7z(Path.Combine(center, "EXAMImage.7Z"));
            Assert.True(images.Contains("a.bmp") && images.Contains("b.bmp"), images);

            File.WriteAllText(Path.Combine(center, "TQC/P01/EXAM/Q2.docx"), "later");
            CheckFunctions.CheckDATAZip(data);
            // A file added after the first run is missing after the second, so an existing archive
            // is left as it was.
            Assert.DoesNotContain("Q2.docx", List7z(Path.Combine(center, "TQC/P01/EXAM/EXAM.7Z")));

            // An exam with attached bitmaps and no bitmap library: the images are those it has.
            data = NewFolder(); center = Path.Combine(data, "EXAMCENTER.BELVIFEN");
            Directory.CreateDirectory(Path.Combine(center, "ATTBMP"));
            File.WriteAllText(Path.Combine(center, "ATTBMP/a.bmp"), "a");
            CheckFunctions.CheckDATAZip(data);
            Assert.Contains("a.bmp", List7z(Path.Combine(center, "EXAMImage.7Z")));
        }
    }
}
