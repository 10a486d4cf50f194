using System.IO;
using Xunit;

namespace Enterprise.Tests
{
    public class QuavaLioTests
    {
        [Fact]
        public void QuavaLio_LoadsThePlugInByNameAndCallsItsMethod()
        {
            string dir = ProgramRunner.CopyOutput("QuavaLio.exe", "CSFPython3.dll", "VelneTro.dll");

            ProgramRunner.Run(dir, "QuavaLio.exe", "CSFPython3", "clearscore", "|http://127.0.0.1:9/score|E1|P1|N1|A1|ENC|2026-01-02|");

            Assert.Contains("無法清除成績", File.ReadAllText(Path.Combine(dir, "AutoScoreClearScore.log")));
            Assert.Contains("CSFPython3.clsGetScore , clearscore", File.ReadAllText(Path.Combine(dir, "AutoScoreGetResultScore.log")));
        }

        [Fact]
        public void QuavaLio_LogsAMissingPlugInOrTooFewArguments()
        {
            string dir = ProgramRunner.CopyOutput("QuavaLio.exe");

            ProgramRunner.Run(dir, "QuavaLio.exe", "CSFPython3", "clearscore", "|x|");
            ProgramRunner.Run(dir, "QuavaLio.exe", "CSFPython3");

            string log = File.ReadAllText(Path.Combine(dir, "AutoScoreGetResultScore.log"));
            Assert.Contains("遺失", log);
            Assert.Contains("傳入參數錯誤", log);
        }
    }
}
