/*
 * Builds App Inventor projects (.aia zips holding a .bky block file and an .scm screen file) and
 * encrypted .ans keys, then scores them with clsScore. The key is decoded by GetANWFromFile and
 * the project extracted by GetExtractFolderFromFile, and both go to ExScore, which returns one
 * clsScoreSection per key section. Checks flattens a section's pass flags in a fixed order so
 * tests can compare them as arrays. The tests cover a fully passing and a partly failing project,
 * [checkor] rules across check sets, and missing or unreadable inputs.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using AlroNo;
using AlroNo.Model;
using Xunit;

namespace Enterprise.Tests
{
    /// <summary>Answers and keys made for a run: zip-based answers (.aia, .odt, .ods) and .ans keys.</summary>
    internal static class AnswerFiles
    {
        public static string Dir(string name)
        {
            // A new GUID-named folder per call keeps tests and runs from sharing files.
            string dir = Path.Combine(Path.GetTempPath(), name + "_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>A zip of the given parts, name then text.</summary>
        public static string Zip(string file, params string[] parts)
        {
            // parts alternates entry name and entry text, so it needs an even length; each pair
            // becomes one zip entry.
            using (var zip = new ZipArchive(File.Create(file), ZipArchiveMode.Create))
                for (int i = 0; i < parts.Length; i += 2)
                    using (var writer = new StreamWriter(zip.CreateEntry(parts[i]).Open()))
                        writer.Write(parts[i + 1]);
            return file;
        }

        /// <summary>An .ans key: the .anw text DES-encrypted with the key and IV that the scorers decrypt with, in Base64.</summary>
        public static string Ans(string file, params string[] anwLines)
        {
            // The key lines are joined with \n into the .anw text that GetANWFromFile decrypts
            // back.
            byte[] plain = Encoding.UTF8.GetBytes(string.Join("\n", anwLines));
            using (var des = new DESCryptoServiceProvider())
            using (ICryptoTransform encryptor = des.CreateEncryptor(Encoding.UTF8.GetBytes("<DESKEY>"), Encoding.UTF8.GetBytes("<DES_IV>")))
                File.WriteAllText(file, Convert.ToBase64String(encryptor.TransformFinalBlock(plain, 0, plain.Length)));
            return file;
        }
    }

    /// <summary>AlroNo scoring App Inventor projects against an answer key.</summary>
    public class AlroNoTests
    {
        private static string Aia(string dir, string name, string labelProperty, string title)
        {
            // main names the screen class. The .bky holds one Button1.Click event whose DO
            // statement sets Label1's labelProperty to Hello, and the .scm declares Screen1 with
            // the given title and both components. Passing another property or title is how a
            // failing project is made.
            return AnswerFiles.Zip(Path.Combine(dir, name + ".aia"),
                "youngandroidproject/project.properties", "main=appinventor.ai_test.Hello.Screen1\n",
                "src/appinventor/ai_test/Hello/Screen1.bky",
                "<xml xmlns=\"http://www.w3.org/1999/xhtml\"><block type=\"component_event\" x=\"10\" y=\"10\">" +
                "<mutation component_type=\"Button\" instance_name=\"Button1\" event_name=\"Click\"></mutation>" +
                "<field name=\"COMPONENT_SELECTOR\">Button1</field><statement name=\"DO\"><block type=\"component_set_get\">" +
                "<mutation component_type=\"Label\" set_or_get=\"set\" property_name=\"" + labelProperty + "\" instance_name=\"Label1\"></mutation>" +
                "<value name=\"VALUE\"><block type=\"text\"><field name=\"TEXT\">Hello</field></block></value></block></statement></block></xml>",
                "src/appinventor/ai_test/Hello/Screen1.scm",
                "#|\n$JSON\n{\"Source\":\"Form\",\"Properties\":{\"$Name\":\"Screen1\",\"$Type\":\"Form\",\"Title\":\"" + title + "\"," +
                "\"$Components\":[{\"$Name\":\"Button1\",\"$Type\":\"Button\"},{\"$Name\":\"Label1\",\"$Type\":\"Label\"}]}}\n|#");
        }

        /// <summary>Section 1: Button1.Click sets a Label's Text (score key and a score item); section 2: the screen's title.</summary>
        private static readonly string[] Key =
        {
            "[ScoreSection1]", "score=10", "[CheckSetClick]", "filename=Screen1.bky",
            "[scorekey]", "[block]", "type=component_event", "[block/mutation]", "component_type=Button", "event_name=Click",
            "[ScoreItemSetText]", "[scoreroot]=scorekey", "[block/statement]", "name=DO",
            "[block/statement/block]", "type=component_set_get", "[block/statement/block/mutation]", "property_name=Text",
            "[CheckSetEnd]", "[ScoreSectionEnd]",
            "[ScoreSection2]", "score=5", "[CheckSetTitle]", "filename=Screen1.scm",
            "[UIScoreItemTitle]", "Properties.Title=[checkcontains]hello", "[CheckSetEnd]", "[ScoreSectionEnd]",
        };

        /// <summary>
        /// The order is, per check set: its score-key blocks, then each score item's blocks, then
        /// each UI item's components. The expected arrays in the tests depend on this order.
        /// </summary>
        private static bool[] Checks(clsScoreSection section)
        {
            return section.listCheckSet.SelectMany(c => c.listscorekey.Concat(c.listscoreitem.SelectMany(i => i.listBlock)).Select(b => b.bPass)
                .Concat(c.listUIScoreItem.SelectMany(u => u.listUIComponent).Select(u => u.bPass))).ToArray();
        }

        /// <summary>
        /// Writes the key as Hello.ans beside the project, decodes it back, and scores the
        /// extracted project; the 7z.dll name is passed on to the extractor.
        /// </summary>
        private static List<clsScoreSection> Score(string aia, params string[] key)
        {
            var score = new clsScore();
            string anw = score.GetANWFromFile(AnswerFiles.Ans(Path.Combine(Path.GetDirectoryName(aia), "Hello.ans"), key));
            return score.ExScore(score.GetExtractFolderFromFile(aia, "7z.dll"), anw);
        }

        [Fact]
        public void ExScore_MarksWhatTheProjectMeetsInTheKey()
        {
            string dir = AnswerFiles.Dir("alrono");

            // Title "Hello World" satisfies [checkcontains]hello, so the contains check ignores
            // case.
            List<clsScoreSection> good = Score(Aia(dir, "Good", "Text", "Hello World"), Key);
            // This project sets BackgroundColor instead of Text and has the title Hi, which should
            // fail the setter check and section 2.
            List<clsScoreSection> bad = Score(Aia(dir, "Bad", "BackgroundColor", "Hi"), Key);

            // Sections come back in key order, each carrying its score= value as mDefinedScore.
            Assert.Equal(new[] { "ScoreSection1", "ScoreSection2" }, good.Select(s => s.SectionName));
            Assert.Equal(new double[] { 10, 5 }, good.Select(s => s.mDefinedScore));
            Assert.All(good.SelectMany(Checks), Assert.True);
            Assert.Equal(new[] { true, true, true, true, false }, Checks(bad[0])); // the Click event is there, the Text setter not
            // The title "Hi" lacks hello, so section 2's single UI component fails.
            Assert.Equal(new[] { false }, Checks(bad[1]));
        }

        [Fact]
        public void CheckOR_RulePassesWhenOneNamedCheckSetIsMet_AndMarksThemAll()
        {
            string dir = AnswerFiles.Dir("alrono");
            // set builds a check set named after an event that only looks for a component_event
            // block with that event_name. The project has only a Click event.
            Func<string, string[]> set = evt => new[] { "[CheckSet" + evt + "]", "filename=Screen1.bky", "[scorekey]", "[block]",
                "type=component_event", "[block/mutation]", "event_name=" + evt, "[CheckSetEnd]" };

            // The title set's first UI item fails and its last passes: the set is not met.
            string[] twoItems = { "[CheckSetTwoItems]", "filename=Screen1.scm", "[UIScoreItemA]", "Properties.Title=[checkcontains]bye",
                "[UIScoreItemB]", "Properties.Title=[checkcontains]hello", "[CheckSetEnd]" };

            // Three rules are set up. LongClick or Click passes because Click is present. GotFocus
            // alone fails because it is absent. TwoItems alone fails because one of its UI items
            // fails.
            clsScoreSection section = Score(Aia(dir, "Hello", "Text", "Hello"), new[] { "[ScoreSection1]", "score=10" }
                .Concat(set("LongClick")).Concat(set("Click")).Concat(set("GotFocus")).Concat(twoItems)
                .Concat(new[] { "[rule]", "rule=[checkor]CheckSetLongClick,CheckSetClick", "[ruleend]", "[rule]", "rule=[checkor]CheckSetGotFocus", "[ruleend]",
                    "[rule]", "rule=[checkor]CheckSetTwoItems", "[ruleend]", "[ScoreSectionEnd]" })
                .ToArray()).Single();

            Assert.Equal(new[] { true, false, false }, section.listRule.Select(r => r.bPass));
            // The flags follow the set order LongClick, Click, GotFocus, TwoItems. LongClick is
            // true even though the project has no such event, because the passing rule's result is
            // set on every check set it names.
            Assert.Equal(new[] { true, true, false, false }, section.listCheckSet.Select(c => c.bPass));
        }

        [Fact]
        public void MissingOrBrokenAnswers()
        {
            string dir = AnswerFiles.Dir("alrono");
            // Pointing the title set at Screen2.scm, which the project lacks, makes that set fail
            // rather than throw.
            string[] key = Key.Select(l => l.Replace("Screen1.scm", "Screen2.scm")).ToArray();

            Assert.Equal(new[] { false }, Checks(Score(Aia(dir, "Hello", "Text", "Hello"), key)[1])); // no Screen2 in the project
            // A missing project throws, with "does not exist" in the message.
            Exception missing = Assert.ThrowsAny<Exception>(() => new clsScore().GetExtractFolderFromFile(Path.Combine(dir, "None.aia"), "7z.dll"));
            Assert.Contains("does not exist", missing.Message);
            // A file that is not a zip throws with a message starting with its path and " : ".
            File.WriteAllText(Path.Combine(dir, "Broken.aia"), "not a zip");
            Exception broken = Assert.ThrowsAny<Exception>(() => new clsScore().GetExtractFolderFromFile(Path.Combine(dir, "Broken.aia"), "7z.dll"));
            Assert.StartsWith(Path.Combine(dir, "Broken.aia") + " : ", broken.Message);
        }
    }
}
