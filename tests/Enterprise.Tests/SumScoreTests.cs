/*
 * Checks that clsSumScore turns a CSV of per-item percentages into points for each student. Each
 * row's file name carries the exam number, the paper class, the student id and the item number.
 * Each percentage is converted with that class's item shares from clsSkillDis, then
 * clsExamPaper.ToDataSet tabulates a table per class.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using SumScore;
using Xunit;

namespace Enterprise.Tests
{
    public class SumScoreTests
    {
        private static string WriteCsv(params string[] rows)
        {
            // A GUID-named temp file per call, written under the header row the reader expects.
            string file = Path.Combine(Path.GetTempPath(), "sumscore_" + Guid.NewGuid().ToString("N") + ".csv");
            File.WriteAllLines(file, new[] { "Name,Email,Filename,Total Percentage" }.Concat(rows));
            return file;
        }

        private static List<clsSkillDis> Dis()
        {
            // Class 10003 has items worth 30, 30 and 40 out of 100.
            return new List<clsSkillDis> { new clsSkillDis { ClassId = "10003", mFullScore = 100, SkillDis = new List<int> { 30, 30, 40 } } };
        }

        [Fact]
        public void SumScoreByCSV_DistributesEachFileAndScoresMissingFilesZero_ToDataSetTabulatesThem()
        {
            // The first student scores 80% of 30 = 24 on item 1 and 55% of 40 = 22 on item 3, with
            // item 2 absent, for a total of 46. The second scores 100% of 30 = 30 on item 2 and 5%
            // of 30 = 1.5 on item 1.
            string csv = WriteCsv(
                "Amy,amy@example.org,b60154_10003_P100000001_01.jpg,80",
                "Amy,amy@example.org,B60154_10003_P100000001_03.jpg,55",
                "Bob,bob@example.org,B60154_10003_P100000002_02.jpg,100",
                "Bob,bob@example.org,B60154_10003_P100000002_01.jpg,5");

            List<clsExamPaper> papers = new clsSumScore().SumScoreByCSV(csv, Dis());

            clsExamPaper paper = Assert.Single(papers);
            // One row's exam number starts with a lowercase b, yet every row lands on the single
            // paper B60154.
            Assert.Equal("B60154", paper.ExamNo);
            clsScore amy = paper.StudentScores.Single(s => s.sPID == "P100000001");
            Assert.Equal(new double[] { 24, 0, 22 }, amy.ScoreItem.Select(i => i.mDistributedScore));
            Assert.Equal(46, amy.TotalScore);
            clsScore bob = paper.StudentScores.Single(s => s.sPID == "P100000002");
            Assert.Equal(new double[] { 2, 30, 0 }, bob.ScoreItem.Select(i => i.mDistributedScore)); // 1.5 rounds up

            DataTable table = paper.ToDataSet().Tables["10003"];
            Assert.Equal(new[] { "測驗梯次", "試卷編號", "身分證字號", "題號(1)小計", "題號(2)小計", "題號(3)小計", "總計" },
                table.Columns.Cast<DataColumn>().Select(c => c.ColumnName));
            // Row values come back as strings, in column order.
            Assert.Equal(new object[] { "B60154", "10003", "P100000001", "24", "0", "22", "46" }, table.Rows[0].ItemArray);
        }

        [Fact]
        public void SumScoreByCSV_CapsAScoreAtTheItemsShare()
        {
            // 130% of item 3's share of 40 would be 52; the score stops at 40.
            string csv = WriteCsv("Amy,amy@example.org,B60154_10003_P100000001_03.jpg,130");

            clsScore amy = new clsSumScore().SumScoreByCSV(csv, Dis()).Single().StudentScores.Single();

            Assert.Equal(40, amy.ScoreItem[2].mDistributedScore);
        }

        [Fact]
        public void SumScoreByCSV_RejectsAPaperWithoutDistributionAndABadFileName()
        {
            string noDis = WriteCsv("Amy,amy@example.org,B60154_20001_P100000001_01.jpg,80");
            // Class 20001 has no distribution, and the error message names it.
            Assert.Contains("20001", Assert.ThrowsAny<Exception>(() => new clsSumScore().SumScoreByCSV(noDis, Dis())).Message);

            string badName = WriteCsv("Amy,amy@example.org,B60154-10003.jpg,80");
            // A file name without the underscore-separated parts is rejected with the format
            // error.
            Assert.Contains("CSV檔案格式錯誤", Assert.ThrowsAny<Exception>(() => new clsSumScore().SumScoreByCSV(badName, Dis())).Message);
        }
    }
}
