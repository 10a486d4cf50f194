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
                sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30));
            }
        }

        public static void StopService(string ServiceName)
        {
            using (ServiceController sc = new ServiceController(ServiceName))
            {
                sc.Stop();
                sc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30));
            }
        }
    }

    /// <summary>
    /// 四個欄位的資料列(事件檢視的來源、訊息、時間、類型)，供 DataGridView 繫結
    /// </summary>
    public class c<T1, T2, T3, T4>
    {
        public c(T1 item1, T2 item2, T3 item3, T4 item4)
        {
            Item1 = item1;
            Item2 = item2;
            Item3 = item3;
            Item4 = item4;
        }

        public T1 Item1 { get; set; }
        public T2 Item2 { get; set; }
        public T3 Item3 { get; set; }
        public T4 Item4 { get; set; }
    }
}
