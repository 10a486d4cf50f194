/*
 * Static helpers used by the grading code: counting lines and XOR-decoding answer files, wrapping
 * AnswerReader, fetching localized texts from XML tables by the current culture's LCID, writing
 * status rows to a DataTable, and appending exception details to the debug log. The text lookups
 * all load <name>.xml through GetXmlDatatable and pick a column by LCID, where 1028 gives txt_tw
 * and 1033 gives txt_eng, while other cultures are handled differently per method.
 */
using System;
using System.Data;
using System.Text;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Globalization;

namespace RalnoVex
{
    class utility
    {

        public string CurrentUserID = "";   // 當前使用者代碼
        public string CurrentUserName = "";  // 當前使用者名稱
        public string AppPath = "";  // 執行檔路徑
        public string AnsFilePath = "";   // 解答檔路徑
        public string AnsPath = "";  // 解答檔案
        public string saveMode = "";
        /// <summary>
        /// Log file name; ExecScore appends to it under AppPath and WriteErrorLog under
        /// Application.StartupPath.
        /// </summary>
        public static string log_DebugLog = "wolog.log";
        public static string IsSingleScore = "";

        // 用以取得宣告檔案個數及內容(ascii)檔案
        public static int GetTotalLines(string tmpAns)
        {
            // Counts ReadLine calls including the final null, so the result is the line count plus
            // one: a three-line file returns 4.
            System.IO.StreamReader decodedFile = new System.IO.StreamReader(tmpAns);
            string line = "";
            int k = 0;
            do
            {
                line = decodedFile.ReadLine();
                k += 1;
            }
            while (line != null);
            decodedFile.Close();
            return k;
        }

        // 解答解碼
        public static string DecodeAnswer(string src, string tag)
        {
            // Decodes src into a new file named from tag and returns that name. The first byte is
            // XORed with the second, which acts as the key and is not itself written; every later
            // byte is XORed with it until EndOfStreamException ends the loop. Example: bytes 0x41
            // 0x01 0x40 decode to 0x40 0x41.
            byte xorData = 0;
            byte checkData = 0;
            System.Random tmprnd = new Random();
            // Replace swaps every occurrence of tag's last four characters for a random number
            // from 1 to 999 padded to four digits, e.g. "ans.tmp1" becomes "ans.0042".
            tag = tag.Replace(tag.Substring(tag.Length - 4), tmprnd.Next(1, 1000).ToString("0000"));
            System.IO.BinaryReader encodedFile = new System.IO.BinaryReader(new System.IO.FileStream(src, System.IO.FileMode.Open, System.IO.FileAccess.Read));
            // CreateNew throws IOException if the target already exists, so the randomized name
            // must not match an existing file.
            System.IO.BinaryWriter decodedFile = new System.IO.BinaryWriter(new System.IO.FileStream(tag, System.IO.FileMode.CreateNew));
            encodedFile.BaseStream.Position = 0;
            // A source shorter than two bytes throws EndOfStreamException here, before the loop's
            // handler.
            byte b1 = encodedFile.ReadByte();
            checkData = encodedFile.ReadByte();
            decodedFile.Write(Convert.ToByte(b1 ^ checkData));
            try
            {
                while (true)
                {
                    xorData = Convert.ToByte(encodedFile.ReadByte() ^ checkData);
                    decodedFile.Write(xorData);
                }
            }
            catch (System.IO.EndOfStreamException)
            {
            }
            finally
            {
                encodedFile.Close();
                decodedFile.Close();
            }
            return tag;
        }

        // 取得檔案資料
        public static string GetFiles(string ans)
        {
            // Returns AnswerReader.GetFiles for the given answer file.
            global::belvifen_rsa.AnswerReader a = new global::belvifen_rsa.AnswerReader();
            a.SrcFile = ans;
            return (a.GetFiles());
        }

        // 取得解答資料
        public static string GetAns(string ans)
        {
            // Makes the same call as GetFiles, so both methods return AnswerReader.GetFiles.
            global::belvifen_rsa.AnswerReader a = new global::belvifen_rsa.AnswerReader();
            a.SrcFile = ans;
            return (a.GetFiles());
        }

        // 取得錯誤訊息
        public static string GetErrTxt(int id, string replace_str)
        {
            // Uses the first txt_err row whose id matches, with the text column chosen by LCID and
            // txt_cn for any culture other than 1028 and 1033; returns "" when the table or row is
            // missing. Only the "<1>" placeholder is replaced.
            string errTxt = "";
            string lcid = CultureInfo.CurrentCulture.LCID.ToString();
            DataTable dt = GetXmlDatatable("txt_err");
            if (dt != null)
            {
                DataRow[] drr = dt.Select("id='" + id.ToString() + "'");
                if (drr.Length > 0)
                {
                    switch (lcid)
                    {
                        case "1028":
                            errTxt = drr[0]["txt_tw"].ToString();
                            break;
                        case "1033":
                            errTxt = drr[0]["txt_eng"].ToString();
                            break;
                        default:
                            // 簡體
                            errTxt = drr[0]["txt_cn"].ToString();
                            break;
                    }
                    errTxt = errTxt.Replace("<1>", replace_str);
                }
            }
            return errTxt;
        }

        // 取得錯誤訊息
        public static string GetErrTxt(int id, List<string> replace_str)
        {
            // Replaces "<0>", "<1>", and so on with list items by position: for ["A","B"], "<0>"
            // becomes A and "<1>" becomes B.
            string errTxt = "";
            string lcid = CultureInfo.CurrentCulture.LCID.ToString();
            DataTable dt = GetXmlDatatable("txt_err");
            if (dt != null)
            {
                DataRow[] drr = dt.Select("id='" + id.ToString() + "'");
                if (drr.Length > 0)
                {
                    switch (lcid)
                    {
                        case "1028":
                            errTxt = drr[0]["txt_tw"].ToString();
                            break;
                        case "1033":
                            errTxt = drr[0]["txt_eng"].ToString();
                            break;
                        default:
                            // 簡體
                            errTxt = drr[0]["txt_cn"].ToString();
                            break;
                    }
                    for (int i = 0; i <= replace_str.Count - 1; i++)
                    {
                        errTxt = errTxt.Replace("<" + i.ToString() + ">", replace_str[i]);
                    }
                }
            }
            return errTxt;
        }

        // 取得錯誤訊息
        public static string GetErrTxt(int id)
        {
            // Same lookup as the other overloads, without placeholder replacement.
            string errTxt = "";
            string lcid = CultureInfo.CurrentCulture.LCID.ToString();
            DataTable dt = GetXmlDatatable("txt_err");
            if (dt != null)
            {
                DataRow[] drr = dt.Select("id='" + id.ToString() + "'");
                if (drr.Length > 0)
                {
                    switch (lcid)
                    {
                        case "1028":
                            errTxt = drr[0]["txt_tw"].ToString();
                            break;
                        case "1033":
                            errTxt = drr[0]["txt_eng"].ToString();
                            break;
                        default:
                            // 簡體
                            errTxt = drr[0]["txt_cn"].ToString();
                            break;
                    }
                }
            }
            return errTxt;
        }


        // 取得XML檔案內容
        public static DataTable GetXmlDatatable(string xml_file_name)
        {
            // ReadXml resolves the relative file name against the current working directory and
            // throws if the file is missing; the result is null when no table in it carries the
            // file's own name.
            DataTable dt = null;
            DataSet xmlds = new DataSet();
            xmlds.ReadXml(xml_file_name + ".xml", XmlReadMode.Auto);
            foreach (DataTable ds in xmlds.Tables)
            {
                if (ds.TableName == xml_file_name)
                {
                    dt = ds;
                    break;
                }
            }
            return dt;
        }

        // 用來回應評分過程給檢閱者
        public static int SetData(string body, string result, Int32 id, bool append, DataTable dt)
        {
            // In append mode a row is added with id one above the current maximum and that id is
            // returned; on an empty table max(id) is DBNull, Convert throws, and numbering starts
            // at 1. Otherwise only the 結果 of the row with that id changes and -1 is returned; a
            // null table returns 0.
            if (dt != null)
            {
                if (append == true)
                {
                    Int32 i = 0;
                    try
                    {
                        // 需考慮是否已被使用
                        i = Convert.ToInt32(dt.Compute("max(id)", "")) + 1;
                    }
                    catch (Exception)
                    {
                        i = 1;
                    }
                    DataRow newrow = dt.NewRow();
                    newrow["id"] = i;
                    newrow["項目"] = body;
                    newrow["結果"] = result;
                    dt.Rows.Add(newrow);
                    return i;
                }
                // 否則找人舊id補填
                DataRow[] oldrow = dt.Select("id='" + id.ToString() + "'");
                if (oldrow.Length > 0)
                {
                    oldrow[0]["結果"] = result;
                }
                return -1;
            }
            return 0;
        }

        // 依LCID取得文字訊息
        public static string GetTxt(int id, string replace_str)
        {
            // Same lookup as GetErrTxt(int, string), but reads txt_data.xml.
            string errTxt = "";
            string lcid = CultureInfo.CurrentCulture.LCID.ToString();
            DataTable dt = GetXmlDatatable("txt_data");
            if (dt != null)
            {
                DataRow[] drr = dt.Select("id='" + id.ToString() + "'");
                if (drr.Length > 0)
                {
                    switch (lcid)
                    {
                        case "1028":
                            errTxt = drr[0]["txt_tw"].ToString();
                            break;
                        case "1033":
                            errTxt = drr[0]["txt_eng"].ToString();
                            break;
                        default:
                            // 簡體
                            errTxt = drr[0]["txt_cn"].ToString();
                            break;
                    }
                    errTxt = errTxt.Replace("<1>", replace_str);
                }
            }
            return errTxt;
        }

        // 取得物件屬性
        public static string GetObjAttributeTxt(string xml_file_name, string str, int e_type)
        {
            // Matches on item_eng with single quotes doubled, so a quote in str stays part of the
            // value, and null treated as "". Here 1033 returns str itself, 2052 gives txt_cn, and
            // any other LCID returns "".
            string strTxt = "";
            string lcid = CultureInfo.CurrentCulture.LCID.ToString();
            DataTable dt = GetXmlDatatable(xml_file_name);
            if (dt != null)
            {
                DataRow[] drr = dt.Select("item_eng='" + (str ?? "").Replace("'", "''") + "'");
                if (drr.Length > 0)
                {
                    switch (lcid)
                    {
                        case "1028":
                            strTxt = drr[0]["txt_tw"].ToString();
                            break;
                        case "1033":
                            strTxt = str;
                            break;
                        case "2052":
                            // 簡體
                            strTxt = drr[0]["txt_cn"].ToString();
                            break;
                    }
                }
            }
            return strTxt;
        }

        // 輸出錯誤訊息
        public static void WriteErrorLog(Exception tmpEX)
        {
            // Appends the date, message, source, type and stack trace of tmpEX to log_DebugLog
            // under Application.StartupPath, written with Encoding.Default.
            string errLog = log_DebugLog;
            System.IO.StreamWriter logfile = new System.IO.StreamWriter(Application.StartupPath + "\\" + errLog, true, System.Text.Encoding.Default);
            logfile.WriteLine("訊息日期:" + DateTime.Today.ToString("yyyy/MM/dd"));
            logfile.WriteLine("錯誤訊息:" + tmpEX.Message.ToString());
            logfile.WriteLine("錯誤物件:" + tmpEX.Source.ToString());
            logfile.WriteLine("錯誤類型:" + tmpEX.GetType().ToString());
            logfile.WriteLine("進階錯誤訊息:");
            logfile.WriteLine(tmpEX.StackTrace.ToString());
            logfile.WriteLine("");
            logfile.Close();
        }
    }
}
