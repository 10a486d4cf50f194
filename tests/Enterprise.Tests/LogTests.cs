/*
 * Checks the daily log files that VelneTro.LOG writes, using a fresh temporary directory for each
 * test. Writing appends to a dated file numbered from 0001 and moves on to the next number once
 * that file passes one megabyte. Clearing removes only the files older than the number of days
 * kept.
 */
using System;
using System.IO;
using System.Linq;
using VelneTro;
using Xunit;

namespace Enterprise.Tests
{
    public class LogTests
    {
        private static LOG NewLog(out string dir)
        {
            string root = Path.Combine(Path.GetTempPath(), "logtest_" + Guid.NewGuid().ToString("N"));
            dir = Path.Combine(root, "Enterprise.Tests_Log");
            return new LOG { LogDirectoryPath = root + "\\Enterprise.Tests_Log\\" }; // the form of the default path
        }

        [Fact]
        public void WriteLog_AppendsToTodaysFileAndRollsOverPastOneMegabyte()
        {
            var log = NewLog(out string dir);
            log.WriteLog("first");
            string title = "Enterprise.Tests_" + DateTime.Now.ToString("yyyyMMdd") + "-";
            string first = Path.Combine(dir, title + "0001.log");
            Assert.Contains(" - first", File.ReadAllText(first));

            // Pads the first file one byte past 1 MB (1,048,577 bytes of padding), so the next
            // write has to start file 0002.
            File.AppendAllText(first, new string('x', 1024 * 1024 + 1));
            log.WriteLog("second");

            Assert.Contains(" - second", File.ReadAllText(Path.Combine(dir, title + "0002.log")));
            Assert.DoesNotContain("second", File.ReadAllText(first));
        }

        [Fact]
        public void ClearLog_DeletesOnlyFilesOlderThanTheKeptDays()
        {
            var log = NewLog(out string dir);
            log.WriteLog("today");
            string old = Path.Combine(dir, "Enterprise.Tests_20000101-0001.log");
            File.WriteAllText(old, "old");
            // The file is 31 days old against a keep of 30, so it is the file expected to go,
            // while today's file stays.
            File.SetLastWriteTime(old, DateTime.Today.AddDays(-31));

            log.ClearLog(30);

            Assert.False(File.Exists(old));
            Assert.Single(Directory.GetFiles(dir, "*.log"));
        }
    }
}
