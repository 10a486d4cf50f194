using System;
using System.Diagnostics;
using System.IO;
using Xunit;

// Mono's test host can crash or hang when several tests start programs at once: one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Enterprise.Tests
{
    /// <summary>Runs one of the suite's programs under Mono from a fresh copy of the test's output folder.</summary>
    internal static class ProgramRunner
    {
        public static string CopyOutput(params string[] files)
        {
            string dir = Path.Combine(Path.GetTempPath(), "run_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            foreach (string file in files)
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(dir, file)));
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file), Path.Combine(dir, file));
            }
            return dir;
        }

        /// <summary>Starts a server program (a stand-in) from the test's output folder; the caller kills it.</summary>
        public static Process Start(string exe, params string[] args)
        {
            var info = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe) + "\"")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
            };
            foreach (string arg in args)
                info.Arguments += " \"" + arg + "\"";
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            Process process = Process.Start(info);
            process.StandardOutput.ReadLine(); // it says where it listens once it does
            return process;
        }

        public static int FreePort()
        {
            var listener = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            listener.Start();
            int port = ((System.Net.IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        public static int Run(string dir, string exe, params string[] args)
        {
            string output;
            return Run(out output, dir, exe, args);
        }

        /// <summary>Runs the program and hands back what it printed (UTF-8).</summary>
        public static int Run(out string output, string dir, string exe, params string[] args)
        {
            var info = new ProcessStartInfo("mono", "\"" + Path.Combine(dir, exe) + "\"")
            {
                UseShellExecute = false,
                WorkingDirectory = dir,
                RedirectStandardOutput = true,
                StandardOutputEncoding = System.Text.Encoding.UTF8,
            };
            foreach (string arg in args)
                info.Arguments += " \"" + arg + "\"";
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (Process process = Process.Start(info))
            {
                var read = process.StandardOutput.ReadToEndAsync();
                if (!process.WaitForExit(120000))
                {
                    process.Kill();
                    throw new TimeoutException(exe + " did not finish");
                }
                output = read.Result;
                return process.ExitCode;
            }
        }
    }
}
