using System.Data.OleDb;

namespace MideVik
{
    /// <summary>
    /// 考場管理端的資料庫作業
    /// </summary>
    public class ManagerService
    {
        /// <summary>
        /// 更新考生端連線檢測紀錄(log_ClientCheck)的狀態
        /// </summary>
        /// <param name="sIPAddress">考生端 IP</param>
        /// <param name="mStatus">0：檔案傳送成功 -1：傳送失敗</param>
        public static void UpdateStatus_logClientCheck(string sIPAddress, int mStatus)
        {
            using (OleDbConnection conn = CommonFunction.GetDbConnection())
            using (OleDbCommand oCmd = new OleDbCommand("update log_ClientCheck set [UseStatus]=? where [IPAddress]=?", conn))
            {
                oCmd.Parameters.AddWithValue("?", mStatus);
                oCmd.Parameters.AddWithValue("?", sIPAddress ?? "");
                oCmd.ExecuteNonQuery();
            }
        }
    }
}
