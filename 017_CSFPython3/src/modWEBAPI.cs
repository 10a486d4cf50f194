/*
 * Calls the scoring web service with HTTP GET requests whose query strings are built from a
 * clsExamInfo, and turns the JSON replies into results with JavaScriptSerializer. ClearScore
 * expects a msg/success object. GetFinalScore maps the reply onto clsScores and tries the request
 * up to five times. Every request goes through GetHttpWebRequest, which appends the HTTP status to
 * a log. Failures in both public methods are rethrown with a prefix naming the operation.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Web.Script.Serialization;

namespace CSFPython3
{
    class modWEBAPI
    {
        private class clsClearResult
        {
            public string msg { get; set; }
            public bool success { get; set; }
        }
        /// <summary>
        /// 清除成績
        /// </summary>
        /// <param name="thisExam">考試參數</param>
        /// <returns>回傳清除成績成功與否</returns>
        public bool ClearScore(clsExamInfo thisExam)
        {
            bool bSuccess = false;
            try
            {
                // Only place, paper, ID and date are sent; ExamNo and PersonalIDENC are not part
                // of the query.
                string jason = GetHttpWebRequest(thisExam.WEBPath + "?ExamPlaceNo=" + thisExam.ExamPlaceNo
                            + "&PaperNo=" + thisExam.PaperNo + "&PersonalID=" + thisExam.PersonalID + "&ExamDate=" + thisExam.ExamDate);

                var ser = new JavaScriptSerializer();
                var result = ser.Deserialize<clsClearResult>(jason);
                bSuccess = result.success;
                if (!bSuccess)
                {
                    throw new Exception(result.msg);
                }
            }
            catch (Exception ex)
            {
                // A false success flag is caught here too, so the server's message arrives with
                // the same prefix as network or JSON errors.
                throw new Exception("無法清除成績："+ex.Message);
            }
            return bSuccess;
        }
        /// <summary>
        /// 執行最後評分動作
        /// </summary>
        /// <param name="thisExam">考試參數</param>
        /// <returns></returns>
        public clsScores GetFinalScore(clsExamInfo thisExam)
        {
            clsScores scores = null;
            int nCnt = 5;       // 重試 5 次
            try
            {
                string url = thisExam.WEBPath + "?ExamPlaceNo=" + thisExam.ExamPlaceNo
                    + "&PaperNo=" + thisExam.PaperNo + "&PersonalID=" + thisExam.PersonalID + "&ExamDate=" + thisExam.ExamDate
                    + "&TBLList=" + thisExam.TBLList;
                string jason = "";
                // Attempts follow each other with no delay; the first successful response ends the
                // loop, and only the fifth failure is rethrown.
                for (int x = 0; x < nCnt; x++)
                {
                    try
                    {
                        jason = GetHttpWebRequest(url);
                        break;
                    }
                    catch (Exception ex)
                    {
                        if (x == nCnt - 1) throw ex;
                    }
                }
                var ser = new JavaScriptSerializer();
                // The raw JSON is kept for WriteFile, and ExamNo and PersonalIDENC are copied from
                // the request arguments because WriteMDB writes them into every row.
                scores = ser.Deserialize<clsScores>(jason);
                scores.sJasonResult = jason;
                scores.ExamNo = thisExam.ExamNo;
                scores.PersonalIDENC = thisExam.PersonalIDENC;
            }
            catch (Exception ex)
            {
                throw new Exception("無法取回成績：" + ex.Message);
            }
            return scores;
        }
        private string GetHttpWebRequest(string URL)
        {
            String sResult = "";
            string sPath = AppDomain.CurrentDomain.BaseDirectory + "AutoScoreGetResultScore.log";
            // SecurityProtocol is process-wide, so once an https URL is seen, later requests in
            // the same process also use TLS 1.1 or 1.2.
            if (URL.ToLower().StartsWith("https"))
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

            var request = (HttpWebRequest)WebRequest.Create(URL);

            using (var response = request.GetResponse() as HttpWebResponse)
            {
                // This is the log that clsGetScore.GetFinalScore deletes at start; ClearScore
                // requests log here too, and an error later written with File.WriteAllText
                // replaces these lines.
                File.AppendAllText(sPath, "CSFPython3.dll GetHttpWebRequest() return = " +
                                String.Format("({0})", response.StatusCode), Encoding.Default);


                if (response.StatusCode != HttpStatusCode.OK)
                    throw new Exception(String.Format(
                    "Server error (HTTP {0}: {1}).",
                    response.StatusCode,
                    response.StatusDescription));

                using (Stream stream = response.GetResponseStream())
                {
                    // The body is read as UTF-8 regardless of the charset the response declares.
                    sResult = new StreamReader(stream, Encoding.UTF8).ReadToEnd();
                }
            }
            return sResult;
        }

        /// <summary>
        /// Runs the input's bytes, in the system default encoding, through a DES encryptor or
        /// decryptor built from fixed key and IV strings and returns Base64; FlushFinalBlock must
        /// run before reading the MemoryStream so the final block is included.
        /// </summary>
        private string Decrypt(string StrInput, bool Encrypt = false)
        {

            string StrOutput = StrInput;



            Byte[] Buffer = Encoding.Default.GetBytes(StrInput);



            MemoryStream ms = new MemoryStream();

            DESCryptoServiceProvider des = new DESCryptoServiceProvider();



            CryptoStream cs;



            if (Encrypt == true)

                cs = new CryptoStream(ms, des.CreateEncryptor(Encoding.Default.GetBytes("DESKEY00"), Encoding.Default.GetBytes("DESIV000")), CryptoStreamMode.Write);

            else

                cs = new CryptoStream(ms, des.CreateDecryptor(Encoding.Default.GetBytes("DESKEY00"), Encoding.Default.GetBytes("DESIV000")), CryptoStreamMode.Write);



            cs.Write(Buffer, 0, Buffer.Length);

            cs.FlushFinalBlock();



            StrOutput = Convert.ToBase64String(ms.ToArray());

            cs.Dispose();

            des.Dispose();

            ms.Dispose();

            return StrOutput;



        }
    }
}
