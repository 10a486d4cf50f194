/*
 * Entry point for scoring: each method takes one pipe-delimited argument string, builds a
 * clsExamInfo from it and passes it to modWEBAPI. One method clears a paper's scores on the
 * server. The other fetches final scores and writes them to a text log and an Access database.
 * Neither method lets an exception escape: a failure is reported only as message text in a log
 * file beside the assembly, so a missing log after a call means that call did not fail.
 */
using System;
using System.IO;
using System.Text;
using System.Web.Script.Serialization;

namespace CSFPython3
{
    public class clsGetScore : IGetScore
    {
        /// <summary>
        /// 以 | 分隔的參數字串，清除指定試卷成績
        /// </summary>
        /// <param name="sArgs">
        /// 1~7 個參數 
        /// 1) 成績資料取得網址
        /// 2) 考試代號
        /// 3) 考試地點代號
        /// 4) 試卷卷號
        /// 5) 身份證號
        /// 6) 身份證號碼(加密)
        /// 7) 考試日期（考試系統填入格式 yyyy/mm/dd, yyyy-mm-dd）
        /// </param>
        public void ClearScore(string sArgs)
        {
            string sPath = AppDomain.CurrentDomain.BaseDirectory + "AutoScoreClearScore.log";
            // 檢查 log 檔案，有則刪除之
            try
            {
                // The old log is removed first so that a log present afterwards comes from this
                // call only; a failed delete is ignored.
                if (File.Exists(sPath)) File.Delete(sPath);
            }
            catch (Exception)
            {

            }
            try
            {
                if (sArgs == "") return;

                string oneStr = sArgs;
                // One leading and one trailing pipe are trimmed, so "|a|b|c|d|e|f|g|" yields seven
                // fields; fewer than seven fields makes the clsExamInfo constructor throw, and
                // that message goes to the log.
                if (oneStr.StartsWith("|")) oneStr = oneStr.Substring(1);
                if (oneStr.EndsWith("|")) oneStr = oneStr.Substring(0, oneStr.Length - 1);

                clsExamInfo exam = new clsExamInfo(oneStr.Split('|'));
                modWEBAPI api = new modWEBAPI();
                api.ClearScore(exam);
            }
            catch (Exception ex)
            {
                File.WriteAllText(sPath, ex.Message, Encoding.Default);
            }
        }
        /// <summary>
        /// 以 | 分隔的參數字串，執行評分動作，並寫成績檔
        /// </summary>
        /// <param name="sArgs">
        /// 1~8 參數
        /// 1) 成績資料取得網址
        /// 2) 考試代號
        /// 3) 考試地點代號
        /// 4) 試卷卷號
        /// 5) 身份證號
        /// 6) 身份證號碼(加密)
        /// 7) 考試日期（考試系統填入格式 yyyy/mm/dd, yyyy-mm-dd）
        /// 8) 請求評分題號（以,分隔）
        /// </param>
        public void GetFinalScore(string sArgs)
        {
            string sPath = AppDomain.CurrentDomain.BaseDirectory + "AutoScoreGetResultScore.log";
            // 檢查 log 檔案，有則刪除之
            try
            {
                if (File.Exists(sPath)) File.Delete(sPath);
            }
            catch (Exception)
            {

            }
            try
            {
                if (sArgs == "") return;

                string oneStr = sArgs;
                if (oneStr.StartsWith("|")) oneStr = oneStr.Substring(1);
                if (oneStr.EndsWith("|")) oneStr = oneStr.Substring(0, oneStr.Length - 1);


                clsExamInfo exam = new clsExamInfo(oneStr.Split('|'));
                modWEBAPI api = new modWEBAPI();
                clsScores scores = api.GetFinalScore(exam);

                // The text report is written before the database, so it still exists when the
                // Access file is missing and WriteMDB throws.
                string sFile = AppDomain.CurrentDomain.BaseDirectory + "T3OAScore.log";
                scores.WriteFile(sFile);
                scores.WriteMDB(AppDomain.CurrentDomain.BaseDirectory + "\\Temp\\ans.mdb", "1111");

            }
            catch (Exception ex)
            {
                File.WriteAllText(sPath, ex.Message, Encoding.Default);
            }
        }
    }
}
