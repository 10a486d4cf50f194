/*
 * Holds one paper's scoring result deserialized from the service JSON, together with the raw JSON,
 * and writes it out in two independent ways. The first is a text report plus a copy of the raw
 * JSON. The second inserts one row per question into an Access database through Jet OLE DB. Both
 * writers iterate Scores, which must be non-null.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using VelneTro.DB;

namespace CSFPython3
{
    class clsScores
    {
        public string ExamNo { get; set; }
        public string ExamPlaceNo { get; set; }
        public string PaperNo { get; set; }
        public string ExamDate { get; set; }
        public string PersonalID { get; set; }
        public string PersonalIDENC { get; set; }
        public IEnumerable<clsScore> Scores { get; set; }
        public string sJasonResult { get; set; }

        /// <summary>
        /// 寫至檔案
        /// </summary>
        /// <param name="sFilePath"></param>
        public void WriteFile(string sFilePath)
		{
			// Cuts the file name off to get its folder, e.g. "C:\app\T3OAScore.log" gives
			// "C:\app\", where the raw JSON is saved as AutoScoreResultScore.txt.
			string sPath = sFilePath.Replace(Path.GetFileName(sFilePath), "");
            if(sJasonResult != null)
                File.WriteAllText(sPath + "AutoScoreResultScore.txt", sJasonResult.ToString(), Encoding.Default);
            StringBuilder sb = new StringBuilder();
            sb.AppendLine("本次評分卷號:" + PaperNo);
            sb.AppendLine("測驗日期:" + ExamDate);
            foreach (clsScore score in Scores)
            {
                // Each line reads like "第3題:得2.5分，OK", with the score formatted in the current
                // culture.
                sb.AppendLine(string.Format("第{0}題:得{1}分，{2}", score.SerialNo, score.Score.ToString(), score.Status));
            }
            File.WriteAllText(sFilePath, sb.ToString(), Encoding.Default);
        }
        /// <summary>
        /// 寫成績至原本的 MS Acess
        /// </summary>
        /// <param name="sMDBPath"></param>
        public void WriteMDB(string sMDBPath, string sPassword)
        {
            // A missing file is reported with its path before any connection is attempted.
            if (!System.IO.File.Exists(sMDBPath))
                throw new Exception(sMDBPath+" 資料庫檔案不存在，無法紀錄成績。");

            string _strDBConn = "Provider=Microsoft.Jet.Oledb.4.0;" +
                                "Data Source=" + sMDBPath + ";" +
                                "Jet OLEDB:Database Password="+ sPassword;
            int iRet = 0;
            string strSQL = "";
            var objDB = DBFunction.GetDBObject(DBFunction.DBType.ACCESS);
            objDB.sConnectionString = _strDBConn;
            try
            {
                objDB.SetConnection();
                foreach (clsScore score in this.Scores)
                {
                    // SerialNo is stored as quoted text, and Status is always 'Y' whatever
                    // score.Status holds; invariant culture writes 2.5 with a dot under any
                    // locale.
                    strSQL = "Insert Into OAANS(ExamplaceNo,ExamNo,ID,ExamID,Score,Status) "
                            + "Values('" + SqlText(this.ExamPlaceNo)
                            + "','" + SqlText(this.ExamNo) + "','" + SqlText(this.PersonalIDENC)
                            + "','" + score.SerialNo + "',"
                            + score.Score.ToString(System.Globalization.CultureInfo.InvariantCulture) + ",'Y')";
                    objDB.ExecSQL(strSQL, out iRet);
                }
            }
            catch (Exception ex)
            {
                // The failing statement is included in the message; it is empty when SetConnection
                // itself failed.
                throw new Exception(sMDBPath + " 無法紀錄成績 : (" + strSQL + ")"+ex.Message);
            }
            finally
            {
                objDB.CloseConnection();
                objDB = null;
            }
        }

        private static string SqlText(string sValue)
        {
            // Doubles each single quote, e.g. a'b becomes a''b; null stays null.
            return sValue == null ? null : sValue.Replace("'", "''");
        }
    }
}
