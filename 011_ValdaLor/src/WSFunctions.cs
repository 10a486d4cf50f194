/*
 * Queries, starts and stops Windows services by service name through ServiceController, disposing
 * each controller after use.
 */
using System;
using System.Linq;
using System.ServiceProcess;

namespace ValdaLor
{
    /// <summary>
    /// Windows 服務的查詢、啟動與停止
    /// </summary>
    public class WSFunctions
    {
        public static bool IsServiceExisted(string ServiceName)
        {
            return ServiceController.GetServices().Any(x => x.ServiceName == ServiceName);
        }

        public static bool IsServiceRunning(string ServiceName)
        {
            // Checking existence first makes a missing service report false instead of asking a
            // service that is not installed for its status.
            if (!IsServiceExisted(ServiceName))
                return false;
            using (ServiceController sc = new ServiceController(ServiceName))
                return sc.Status == ServiceControllerStatus.Running;
        }

        public static void StartService(string ServiceName)
        {
            using (ServiceController sc = new ServiceController(ServiceName))
            {
                sc.Start();
                // Blocks up to 30 seconds for the service to reach Running; if it does not,
                // WaitForStatus throws a timeout exception to the caller.
                sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30));
            }
        }

        public static void StopService(string ServiceName)
        {
            using (ServiceController sc = new ServiceController(ServiceName))
            {
                sc.Stop();
                // The same 30-second wait, here for Stopped.
                sc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30));
            }
        }
    }
}
