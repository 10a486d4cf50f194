// Stand-in for the Windows service manager, as System.ServiceProcess.ServiceController (the members ValdaLor uses).
// The installed services are files in the folder $SERVICE_MANAGER_DIR (default: <local application data>/ServiceManager):
//   <name>.service  the service's exe path (what "sc create <name> binPath= <exe>" records; install.cmd writes it,
//                   uninstall.cmd removes it)
//   <name>.pid      the process id while the service runs: Start runs the exe as a Mono process, Stop ends it.
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;

namespace System.ServiceProcess
{
    public enum ServiceControllerStatus { Stopped = 1, StartPending = 2, StopPending = 3, Running = 4 }

    public class ServiceController : IDisposable
    {
        public static string Folder
        {
            get
            {
                string dir = Environment.GetEnvironmentVariable("SERVICE_MANAGER_DIR");
                if (string.IsNullOrEmpty(dir))
                    dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ServiceManager");
                Directory.CreateDirectory(dir);
                return dir;
            }
        }

        public ServiceController(string name)
        {
            ServiceName = name;
        }

        public string ServiceName { get; private set; }

        public static ServiceController[] GetServices()
        {
            return Directory.GetFiles(Folder, "*.service").Select(f => new ServiceController(Path.GetFileNameWithoutExtension(f))).ToArray();
        }

        private string ServiceFile { get { return Path.Combine(Folder, ServiceName + ".service"); } }
        private string PidFile { get { return Path.Combine(Folder, ServiceName + ".pid"); } }

        private Process RunningProcess()
        {
            if (!File.Exists(PidFile)) return null;
            try
            {
                Process p = Process.GetProcessById(int.Parse(File.ReadAllText(PidFile).Trim()));
                return p.HasExited ? null : p;
            }
            catch (Exception e) when (e is ArgumentException || e is FormatException || e is IOException)   // no such process, or a pid file Start is writing or Stop has removed
            {
                return null;
            }
        }

        public ServiceControllerStatus Status
        {
            get
            {
                if (!File.Exists(ServiceFile))
                    throw new InvalidOperationException("Service " + ServiceName + " was not found on computer '.'.");
                return RunningProcess() != null ? ServiceControllerStatus.Running : ServiceControllerStatus.Stopped;
            }
        }

        public void Refresh() { }

        public void Start()
        {
            if (Status == ServiceControllerStatus.Running)
                throw new InvalidOperationException("Cannot start service " + ServiceName + ": it is running.");
            string exe = File.ReadAllLines(ServiceFile)[0].Trim();
            var info = new ProcessStartInfo("mono", "\"" + exe + "\"") { UseShellExecute = false, WorkingDirectory = Path.GetDirectoryName(exe) };
            Process p = Process.Start(info);
            File.WriteAllText(PidFile, p.Id.ToString());
        }

        public void Stop()
        {
            Process p = RunningProcess();
            if (p == null)
                throw new InvalidOperationException("Cannot stop service " + ServiceName + ": it is not running.");
            p.Kill();
            p.WaitForExit(10000);
            File.Delete(PidFile);
        }

        public void WaitForStatus(ServiceControllerStatus desiredStatus, TimeSpan timeout)
        {
            DateTime until = DateTime.Now + timeout;
            while (Status != desiredStatus)
            {
                if (DateTime.Now > until)
                    throw new TimeoutException("Service " + ServiceName + " did not reach " + desiredStatus + " in time.");
                Thread.Sleep(250);
            }
        }

        public void Close() { }

        public void Dispose() { }
    }
}
