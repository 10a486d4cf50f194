/*
 * Runs DORVELIX's two ILOScore types over generated ODF answers. Setup writes one encrypted key
 * and one answer into fresh key and answer folders. Run then calls the interface in its required
 * order: GetExtractFolder, GetANWFile, ExScore per answer, WriteFile and WriteMDB. Results are
 * read back from Score.txt, T3OAScore.log and the Access databases through VelneTro's ACCESS
 * IDatabase. The last two tests check that an answer which cannot be extracted is named at the
 * start of the exception message.
 */
using System;
using System.Data;
using System.IO;
using DORVELIX;
using VelneTro.DB;
using Xunit;

namespace Enterprise.Tests
{
    /// <summary>DORVELIX scoring LibreOffice answers through ILOScore in N and Y mode. Y mode writes into the
    /// Temp/ans.mdb that QuavaLio's tests copy as the program's empty database: not at the same time, and taken out again.</summary>
    [Collection("Temp/ans.mdb")]
    public class DorvelixTests
    {
        /// <summary>
        /// This is a namespace in {uri} form, so key lines can address the table:name and
        /// table:formula attributes.
        /// </summary>
        private const string Table = "{urn:oasis:names:tc:opendocument:xmlns:table:1.0}";

        private static string Odf(string file, string mimetype, string body)
        {
            // mimetype comes first, then content.xml declaring the office, text and table
            // namespaces.
            return AnswerFiles.Zip(file, "mimetype", mimetype, "content.xml",
                "<office:document-content xmlns:office=\"urn:oasis:names:tc:opendocument:xmlns:office:1.0\" " +
                "xmlns:text=\"urn:oasis:names:tc:opendocument:xmlns:text:1.0\" xmlns:table=\"urn:oasis:names:tc:opendocument:xmlns:table:1.0\">" +
                "<office:body>" + body + "</office:body></office:document-content>");
        }

        /// <summary>Key and answer folders with one key (.ans) and one answer, as a host hands them to the scoring object.</summary>
        private static ILOScore Setup(ILOScore lo, string answerName, Func<string, string> answer, params string[] key)
        {
            string std = AnswerFiles.Dir("lo_std"), ans = AnswerFiles.Dir("lo_ans");
            AnswerFiles.Ans(Path.Combine(std, "101.ans"), key);
            // A GUID keeps answer file names unique, and answerName supplies the extension.
            answer(Path.Combine(ans, Guid.NewGuid().ToString("N") + answerName));
            lo.sSTDDir = std;
            lo.sANSDir = ans;
            return lo;
        }

        /// <summary>One run: answers extracted, keys decoded, each answer scored against its key, result written.</summary>
        private static void Run(ILOScore lo)
        {
            var folders = lo.GetExtractFolder();
            var anws = lo.GetANWFile();
            // Answer i is scored against key i, so the two lists are indexed together.
            for (int i = 0; i < anws.Count; i++)
                lo.ExScore(folders[i], anws[i]);
            lo.WriteFile();
            lo.WriteMDB();
        }

        private static DataTable Query(string mdb, string sql)
        {
            IDatabase db = DBFunction.GetDBObject(DBFunction.DBType.ACCESS);
            // The database path is relative to the test's base directory.
            db.sConnectionString = "Provider=Microsoft.Jet.Oledb.4.0;Data Source=" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, mdb);
            db.SetConnection();
            db.ExecSQL(sql, out int rows, out DataTable table);
            db.CloseConnection();
            return table;
        }

        [Fact]
        public void TypeN_ScoresAnOdtIntoScoreTxtAndStdScore()
        {
            // A random 10-character ID keeps this run's rows apart in the shared database.
            string id = Guid.NewGuid().ToString("N").Substring(0, 10);
            // Both sections should pass for the full 10 points: the heading matches Report (4
            // points) and the paragraph check succeeds against "LibreOffice writes ODF." (6
            // points).
            ILOScore lo = Setup(new clsTypeN { sID = id, sStuName = "Amy", sAPName = "Writer", sFileName = "101 Report", sKindName = "Report" },
                ".odt", f => Odf(f, "application/vnd.oasis.opendocument.text",
                    "<office:text><text:h>Report</text:h><text:p>LibreOffice writes ODF.</text:p></office:text>"),
                "[ScoreSectionTitle]", "score=4", "[CheckSetTitle]", "filename=content.xml",
                "[scorekey]", "[body/text]", "[body/text/h]=Report", "[CheckSetEnd]", "[ScoreSectionEnd]",
                "[ScoreSectionText]", "score=6", "[CheckSetText]", "filename=content.xml",
                "[scorekey]", "[body/text]", "[body/text/p]=[checkcontains]libreoffice^odf", "[CheckSetEnd]", "[ScoreSectionEnd]");

            Run(lo);

            string score = File.ReadAllText(Path.Combine(lo.sANSDir, "Score.txt"));
            Assert.Contains("本次評分題號：Writer 第 101 題", score);
            Assert.Contains("第101題:ScoreSectionText 得6分", score);
            // Expects original points of 10 and earned points of 10.
            Assert.Contains("本題原始配分:10，實得總分為10，", score);
            DataRow row = Query("DRADELIXScore.mdb", "select * from STD_Score where ID = '" + id + "'").Rows[0];
            Assert.Equal(new object[] { "Writer", "101", "Amy", 10.0, 10.0, "Report" },
                new[] { row["AP"], row["FileNum"], row["StuName"], row["SourceScore"], row["FinalScore"], row["Topic"] });
        }

        [Fact]
        public void TypeY_ScalesAnOdsScoreToTheExamsPointsIntoT3OAScoreAndOAANS()
        {
            string id = Guid.NewGuid().ToString("N").Substring(0, 10);
            DataTable oaans;
            // The Sum section passes, since Sheet1 has a cell of 3 whose formula contains sum( (6
            // points). The Name section fails because no table is named Totals (0 of 4).
            ILOScore lo = Setup(new clsTypeY { sID = id, sAPName = "Calc", sFileNo = "2", sExamPlaceNo = "P1", sExamNo = "E1", mScoreFromExam = 20 },
                ".ods", f => Odf(f, "application/vnd.oasis.opendocument.spreadsheet",
                    "<office:spreadsheet><table:table table:name=\"Sheet1\"><table:table-row>" +
                    "<table:table-cell><text:p>1</text:p></table:table-cell><table:table-cell><text:p>2</text:p></table:table-cell>" +
                    "<table:table-cell table:formula=\"of:=SUM([.A1:.B1])\"><text:p>3</text:p></table:table-cell>" +
                    "</table:table-row></table:table></office:spreadsheet>"),
                "[ScoreSectionSum]", "score=6", "[CheckSetSum]", "filename=content.xml", "[scorekey]",
                "[body/spreadsheet/table]", Table + "name=Sheet1",
                "[body/spreadsheet/table/table-row/table-cell]=3", Table + "formula=[checkcontains]sum(", "[CheckSetEnd]", "[ScoreSectionEnd]",
                "[ScoreSectionName]", "score=4", "[CheckSetName]", "filename=content.xml", "[scorekey]",
                "[body/spreadsheet/table]", Table + "name=Totals", "[CheckSetEnd]", "[ScoreSectionEnd]");

            string log = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "T3OAScore.log");
            // Deleting the log first means the read below sees only this run's output.
            File.Delete(log);
            try
            {
                Run(lo);
            }
            finally
            {
                // Reading and then deleting this run's OAANS rows in finally leaves none of them
                // in the shared Temp/ans.mdb, even when Run throws.
                oaans = Query("Temp/ans.mdb", "select * from OAANS where ID = '" + id + "'");
                Query("Temp/ans.mdb", "delete from OAANS where ID = '" + id + "'");
            }

            // The scaling works like this: 6 of 10 earned, scaled to mScoreFromExam 20, gives 6 /
            // 10 × 20 = 12.
            Assert.Contains("第2題:ScoreSectionName 得0分\n本題原始配分:10，實得總分為6，經配分調整後實得總分為12",
                File.ReadAllText(log).Replace("\r", ""));
            DataRow row = oaans.Rows[0];
            // ExamID is the file number 2 stored as a long, and Score is the scaled 12.
            Assert.Equal(new object[] { "P1", "E1", 2L, 12.0, "Y" }, new[] { row["ExamplaceNo"], row["ExamNo"], row["ExamID"], row["Score"], row["Status"] });
        }

        [Fact]
        public void GetExtractFolder_NamesTheAnswerThatWontExtract()
        {
            string std = AnswerFiles.Dir("lo_std"), ans = AnswerFiles.Dir("lo_ans");
            // The file is not a zip, so extraction must fail and the message must name this file.
            File.WriteAllText(Path.Combine(ans, "Broken.odp"), "not a zip");

            Exception ex = Assert.ThrowsAny<Exception>(() => new clsTypeN { sSTDDir = std, sANSDir = ans }.GetExtractFolder());

            // Separators are normalised first, because the message may carry backslashes or
            // doubled slashes.
            Assert.StartsWith(Path.Combine(ans, "Broken.odp"), ex.Message.Replace("\\", "/").Replace("//", "/"));
        }

        [Fact]
        public void GetExtractFolder_NamesTheAnswerThatBreaksOffPartway()
        {
            string std = AnswerFiles.Dir("lo_std"), ans = AnswerFiles.Dir("lo_ans"), file = Path.Combine(ans, "Cut.odt");
            byte[] zip = File.ReadAllBytes(Odf(file, "application/vnd.oasis.opendocument.text", "<office:text/>"));
            // Finds the second zip local-file-header signature, the one for content.xml after
            // mimetype.
            int second = System.Text.Encoding.ASCII.GetString(zip).IndexOf("PK\u0003\u0004", 4);   // content.xml's data spoilt, after mimetype
            // A local header is 30 bytes, followed by the name (length at offset 26) and the extra
            // field (length at offset 28). The sum is where content.xml's data starts.
            int data = second + 30 + BitConverter.ToUInt16(zip, second + 26) + BitConverter.ToUInt16(zip, second + 28);
            // Overwriting four data bytes keeps the archive's directory readable while its content
            // fails partway through extraction.
            for (int i = data; i < data + 4; i++)
                zip[i] = 0xFF;
            File.WriteAllBytes(file, zip);

            Exception ex = Assert.ThrowsAny<Exception>(() => new clsTypeN { sSTDDir = std, sANSDir = ans }.GetExtractFolder());

            Assert.StartsWith(file, ex.Message.Replace("\\", "/").Replace("//", "/"));
        }
    }
}
