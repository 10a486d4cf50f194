/*
 * Checks either the row count or one row's text in the first table of a Word document. Score
 * parses the pipe-separated rule and takes the row position from a ninth field when one is
 * present. It then calls chktable for the two table object types. chktable reads the value, passes
 * it to compare, which logs mismatches, and sets err to the matching category, clearing it again
 * on success.
 */
using System;
using System.Linq;

using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using DocumentFormat.OpenXml;
using System.IO;

namespace RalnoVex.word
{
    class TableChecker
    {
        private WordprocessingDocument Stu_doc;
        public StreamWriter log;

        private string Compare = "", ObjType = "", ObjData = "", PropertyName = "";
        private string buffer = "", objIndex = "";
        private string lineNum = "";

        public string encodeStr = "";
        public string errMsg = "", err = "";
        private string[] errs = { "表格內容錯誤", "表格列數錯誤","找不到物件屬性"};
        private string topic = "第WP501題:";

        public TableChecker(WordprocessingDocument s)
        { Stu_doc = s; }

        public bool Score()
        {
            string[] strArray = encodeStr.Split('|');            
            lineNum = strArray[0].Trim() + ".";
            Compare = strArray[3].Trim();
            objIndex = strArray[4].Trim();
            ObjType = strArray[5].Trim();
            ObjData = strArray[6].Trim();
            PropertyName = strArray[7].Trim();
            // A ninth field overrides field 4 as the row position. Example: a rule ending
            // "|innertext|2" checks the third row.
            if (strArray.Length > 8) objIndex = strArray[8].Trim();
            bool f = false;
            err = "";
            // Other object types return false with err empty.
            if (ObjType.ToLower() == "table_rows" || ObjType.ToLower() == "table_rowdata")
                f = chktable();
            return f;
        }
        #region 表格
        private bool chktable()
        {
            bool f = false;
            try
            {
                // Finds only a table that is a direct child of the body. With no such table this
                // is null, and the next access throws into the catch.
                Table table = Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<Table>();
                switch (PropertyName.Trim().ToLower())
                {
                    case "longcount":
                        // Counts only the direct rows of that table.
                        string t = table.Elements<TableRow>().LongCount().ToString();
                        f = compare(t.Trim(), ObjData.Trim());
                        // err is set before the result is known and is cleared at the end when the
                        // comparison passes.
                        err = errs[1];
                        break;
                    case "innertext":
                        // InnerText joins all text in the row with no separator between cells, so
                        // cells "A" and "B" must be expected as "AB". A row position out of range
                        // throws into the catch.
                        string t1 = table.Elements<TableRow>().ToList().ElementAt(Convert.ToInt32(objIndex)).InnerText;
                        f = compare(t1.Trim(), ObjData.Trim());
                        err = errs[0];
                        break;
                }
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
            if (f) err = "";
            return f;
        }
        #endregion

        private bool compare(string s, string a)
        {
            // True only when Compare is "1" and both strings are equal, case included. A mismatch
            // is logged.
            bool result = false;
            if (Compare == "1")//等於 
            {
                if (s.Equals(a))
                {                    
                    result = true;
                }
                else
                {                    
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);                   
                }
            }
            return result;
        }
    }
}
