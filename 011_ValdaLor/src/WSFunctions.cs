using System;

namespace ValdaLor
{
    /// <summary>
    /// Placeholder until issue 10 brings the Windows-service helpers (over the ServiceController stand-in):
    /// frmConfig restarts the two services through them after a port change. Replace this file.
    /// </summary>
    static class WSFunctions
    {
        public static bool IsServiceExisted(string ServiceName) { throw new NotImplementedException("issue 10: WSFunctions"); }
        public static bool IsServiceRunning(string ServiceName) { throw new NotImplementedException("issue 10: WSFunctions"); }
        public static void StartService(string ServiceName) { throw new NotImplementedException("issue 10: WSFunctions"); }
        public static void StopService(string ServiceName) { throw new NotImplementedException("issue 10: WSFunctions"); }
    }
}
