/*
 * Builds a two-slide key presentation in a temporary folder, then puts an XOR-encoded copy of it
 * and a .ans file converted by BELVIFEN_rsa.anw into the answer folder. It scores a candidate
 * presentation with VelteFen.CSFPPT2013 and checks the score, the total points and the messages in
 * outputStr. Each test uses its own folder from NewDir. Scorer sets the scorer's folders, file
 * names and exam number.
 */
using System;
using System.IO;
using DocumentFormat.OpenXml.Packaging;
using Xunit;
using P = DocumentFormat.OpenXml.Presentation;

namespace Enterprise.Tests
{
    public class PPT2013Tests
    {
        static string NewDir()
        {
            string dir = Path.Combine(Path.GetTempPath(), "ppt2013_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        static void MakePptx(string path, int slides)
        {
            using (var doc = PresentationDocument.Create(path, DocumentFormat.OpenXml.PresentationDocumentType.Presentation))
            {
                var pres = doc.AddPresentationPart();
                var ids = new P.SlideIdList();
                for (int i = 0; i < slides; i++)
                {
                    var slide = pres.AddNewPart<SlidePart>();
                    slide.Slide = new P.Slide(new P.CommonSlideData(new P.ShapeTree()));
                    // Slide IDs start at 256, the lowest value PresentationML allows for a slide
                    // ID.
                    ids.Append(new P.SlideId { Id = (uint)(256 + i), RelationshipId = pres.GetIdOfPart(slide) });
                }
                pres.Presentation = new P.Presentation(ids);
            }
        }

        // An answer copy as the encoders write it: byte 0 XOR the key, the key, then each further byte XOR the key.
        static void EncodeCopy(string src, string dst)
        {
            byte[] data = File.ReadAllBytes(src);
            byte key = 77;
            var outp = new byte[data.Length + 1];
            outp[0] = (byte)(data[0] ^ key);
            outp[1] = key;
            for (int i = 1; i < data.Length; i++) outp[i + 1] = (byte)(data[i] ^ key);
            File.WriteAllBytes(dst, outp);
        }

        static VelteFen.CSFPPT2013 Scorer(string dir, string[] records)
        {
            string ans = Path.Combine(dir, "ans"), stu = Path.Combine(dir, "stu");
            Directory.CreateDirectory(ans);
            Directory.CreateDirectory(stu);
            MakePptx(Path.Combine(dir, "key.pptx"), 2);
            EncodeCopy(Path.Combine(dir, "key.pptx"), Path.Combine(ans, "PP305.ppt_"));
            // The first line names the candidate's file, and each further line is a record split
            // by '|', with the points in its third field.
            File.WriteAllLines(Path.Combine(dir, "key.anw"), records);
            // Scoring goes ahead only once the converter reports exec_code 1.
            Assert.Equal(1, new BELVIFEN_rsa.anw(1, Path.Combine(dir, "key.anw"), Path.Combine(ans, "PPA05.ans"), "ppt").exec_code);
            return new VelteFen.CSFPPT2013
            {
                AppPath = dir, sPptxPath = stu, aPptxPath = ans, sPptxFile = "PP305.pptx", aPptxFile = "PP305.ppt_",
                ansFile = Path.Combine(ans, "PPA05.ans"), examin_number = "05",
            };
        }

        // Modes 1 (equal), 2 (within field 8), 11 (equals field 8) and 9 (the file of field 5 is in the candidate's
        // folder, its question number replaced by the bank's when ISReplaceANSContent); a 0-point record that fails
        // takes the points of the scored record after it.
        [Theory]
        [InlineData(true, 6)]
        [InlineData(false, 4)]
        public void ExecScore_ComparesEachRecordAndGatesOnZeroPointRecords(bool replace, int score)
        {
            string dir = NewDir();
            var ppt = Scorer(dir, new[] {
                "PP305.pptx",
                "1|PP01|5|1|0|投影片數|0|Count",
                "1|PP02|3|2|0|投影片數|0|Count|1",
                "1|PP03|0|1|0|投影片數|0|Count",
                "1|PP04|4|2|0|投影片數|0|Count|1",
                "1|PP05|1|11|0|投影片數|0|Count|1",
                "1|PP06|2|9|0|PP301.pptx|0|Name",
            });
            // The candidate's presentation has one slide against the key's two.
            MakePptx(Path.Combine(dir, "stu", "PP305.pptx"), 1);
            ppt.ISReplaceANSContent = replace;

            ppt.execScore();
            ppt.Close();

            // eScore is the sum of the record points: 5+3+0+4+1+2 = 15.
            Assert.Equal(15, ppt.eScore);
            // PP01 fails on one slide against two. PP02 passes within 1 for 3 points. PP03 fails
            // and takes PP04's 4 points with it. PP05 passes with 1 point. PP06 adds 2 only when
            // PP301.pptx becomes PP305.pptx, the file the candidate has, giving 6 or 4.
            Assert.Equal(score, ppt.Score);
            Assert.Contains("第PP01題:投影片數", ppt.outputStr);
            // The failed 0-point record writes no message of its own; the gated PP04 does.
            Assert.DoesNotContain("第PP03題", ppt.outputStr);
            Assert.Contains("第PP04題:投影片數", ppt.outputStr);
            Assert.Equal(!replace, ppt.outputStr.Contains("第PP06題:PP301.pptx"));   // the error message of a failed record
        }

        [Fact]
        public void ExecScore_AMissingCandidateFileScoresNothing()
        {
            // No candidate file is made, so the not-found message is the whole output.
            var ppt = Scorer(NewDir(), new[] { "PP305.pptx", "1|PP01|5|1|0|投影片數|0|Count" });

            ppt.execScore();

            Assert.Equal("PP305.pptx is not found", ppt.outputStr);
            Assert.Equal(0, ppt.Score);

            // With the second of two files missing, the first stays as the candidate saved it and its copy goes.
            string dir = NewDir();
            ppt = Scorer(dir, new[] { "PP305.pptx", "1|PP01|5|1|0|投影片數|0|Count" });
            // The file list is comma-separated, and only the first of the two is created.
            ppt.sPptxFile = "PP305.pptx,PP306.pptx";
            MakePptx(Path.Combine(dir, "stu", "PP305.pptx"), 1);

            ppt.execScore();

            Assert.Equal("PP306.pptx is not found", ppt.outputStr);
            Assert.Equal(new[] { Path.Combine(dir, "stu", "PP305.pptx") }, Directory.GetFiles(Path.Combine(dir, "stu")));
        }
    }
}
