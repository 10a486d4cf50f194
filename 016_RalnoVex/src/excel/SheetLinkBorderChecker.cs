/*
 * Scores hyperlink, alignment, border and cell-content requirements of a spreadsheet, using the
 * same pipe-delimited encodeStr layout as the other checker but without a tolerance field. Score
 * parses the fields, looks up the worksheet, and chooses by object type a check for cell text,
 * hyperlink count, or border and alignment properties. Each check compares the values it reads
 * through compare, which supports only exact match (mode "1"), so every other mode fails. On
 * failure err holds a category from errs and errMsg is written to log, which must be set before
 * Score is called.
 */
using System;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml;
using System.Windows.Forms;
using System.IO;

namespace RalnoVex.excel
{
    /// <summary>
    /// There is no null check on the looked-up sheet; a missing sheet throws inside the chosen
    /// check and is reported by its catch as an empty value.
    /// </summary>
    class SheetLinkBorderChecker
    {
        SpreadsheetDocument Stu_doc;
        Worksheet Stu_ws;

        private string[] _StrScore;
        public StreamWriter log;
        string Compare = "";
        string SheetType = "";
        string SheetName = "";
        string PropertyName = "";
        string ObjType = "";
        string CellAddress = "";
        string ObjData = "";
        string lineNum = "";
        public string encodeStr = "";

        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// Indexed by position (0 link, 1 alignment, 2 border, 3 content), with the last entry used
        /// by every catch.
        /// </summary>
        private string[] errs = new string[] {
         "超連結設定錯誤" ,               //link
         "儲存格對齊錯誤" ,                 //alignment
         "儲存格外框錯誤" ,               //border
         "儲存格內容錯誤" ,               //content
         "找不到物件屬性"
         };
        private String topic = "第EX104題:";

        public SheetLinkBorderChecker(SpreadsheetDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            bool ret = false;
            _StrScore = encodeStr.Split('|');
            lineNum = _StrScore[0].Trim() + ".";
            Compare = _StrScore[3].Trim();
            SheetType = _StrScore[4].Trim();
            SheetName = _StrScore[5].Trim();
            ObjType = _StrScore[7].Trim();
            CellAddress = _StrScore[6].Trim();
            PropertyName = _StrScore[8].Trim();
            ObjData = _StrScore[9].Trim();
            Stu_ws = exfunc.GetStusheet(SheetName, Stu_doc);
            // Reset after the lookup so that only this call's checks set a category.
            err = "";
            if (ObjType.Trim().ToLower() == "cell")
                ret = chkcelltext();
            else if (ObjType.Trim().ToLower() == "hyperlinks")
                ret = chkhyperlinks();
            else if (ObjType.Trim().ToLower().StartsWith("cell_border") || ObjType.Trim().ToLower().StartsWith("cell_alignment"))
                ret = chkcellborder();
            return ret;
        }

        /// <summary>
        /// CellAddress may list several cells separated by commas; for each one, StyleIndex selects
        /// a CellFormat, whose BorderId selects a Border.
        /// </summary>
        private bool chkcellborder()
        {
            try
            {
                SheetData sh = Stu_ws.GetFirstChild<SheetData>();
                string[] _CellAddress = CellAddress.Split(',');
                string s = "";
                foreach (string ca in _CellAddress)
                {
                    Cell c = exfunc.GetCell(sh, ca);
                    string cosi = c.StyleIndex.Value.ToString();
                    CellFormat cf = (CellFormat)Stu_doc.WorkbookPart.WorkbookStylesPart.Stylesheet.CellFormats.ElementAt(Convert.ToInt32(cosi));
                    string bi = cf.BorderId.Value.ToString();
                    Border b = (Border)Stu_doc.WorkbookPart.WorkbookStylesPart.Stylesheet.Borders.ElementAt(Convert.ToInt32(bi));
                    string st = "";
                    // err is set to the border or alignment category before comparing, and cleared
                    // again only when every cell passes; an unknown object type leaves st empty.
                    switch (ObjType.ToLower().Trim())
                    {
                        case "cell_border_left":
                            // style reads the border style enum as text, colorindex reads the
                            // indexed colour, and any other property leaves st empty.
                            if (PropertyName.ToLower().Trim() == "style")
                                st = b.LeftBorder.Style.Value.ToString();
                            else if (PropertyName.ToLower().Trim() == "colorindex")
                                st = b.LeftBorder.Color.Indexed.Value.ToString();
                            err = errs[2]; break;
                        case "cell_border_right":
                            if (PropertyName.ToLower().Trim() == "style")
                                st = b.RightBorder.Style.Value.ToString();
                            else if (PropertyName.ToLower().Trim() == "colorindex")
                                st = b.RightBorder.Color.Indexed.Value.ToString();
                            err = errs[2]; break;
                        case "cell_border_top":
                            if (PropertyName.ToLower().Trim() == "style")
                                st = b.TopBorder.Style.Value.ToString();
                            else if (PropertyName.ToLower().Trim() == "colorindex")
                                st = b.TopBorder.Color.Indexed.Value.ToString();
                            err = errs[2]; break;
                        case "cell_border_bottom":
                            if (PropertyName.ToLower().Trim() == "style")
                                st = b.BottomBorder.Style.Value.ToString();
                            else if (PropertyName.ToLower().Trim() == "colorindex")
                                st = b.BottomBorder.Color.Indexed.Value.ToString();
                            err = errs[2]; break;
                        // Only the horizontal alignment property is read; a cell format without
                        // Alignment throws into the catch.
                        case "cell_alignment":
                            if (PropertyName.ToLower().Trim() == "horizontal")
                                st = cf.Alignment.Horizontal.Value.ToString();
                            err = errs[1]; break;
                    }
                    if (!compare(st.Trim(), ObjData.Trim(), false))
                    { s = s + "," + ca; }
                }
                if (s != "")
                {
                    s = s.Substring(1);
                    errMsg = lineNum + topic + ObjType + "之" + s + PropertyName + "比對錯誤";
                    log.WriteLine(errMsg);
                    // err keeps the category chosen in the switch for the last cell processed.
                    return false;
                }
                err = "";
                return true;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        private bool chkhyperlinks()
        {
            try
            {
                bool ret = false;
                // Counts every Hyperlink element in the sheet; a property other than count returns
                // false with the link category.
                var h = Stu_ws.Descendants<Hyperlink>();
                if (PropertyName.ToLower().Trim() == "count")
                {
                    string count = h.ToList().Count.ToString();
                    ret = compare(count.Trim(), ObjData.Trim(), true);
                }

                if (ret == false)
                    err = errs[0];
                return ret;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        /// <summary>
        /// Addresses and expected values are paired by position, so CellAddress "A1,A2" with
        /// ObjData "x,y" expects x in A1 and y in A2; fewer expected values than addresses throws
        /// into the catch.
        /// </summary>
        private bool chkcelltext()
        {
            try
            {
                SheetData sh = Stu_ws.GetFirstChild<SheetData>();
                string[] _CellAddress = CellAddress.Split(',');
                string[] _ObjData = ObjData.Split(',');
                int i = -1;
                string s = "";
                foreach (string ca in _CellAddress)
                {
                    i++;
                    Cell c = exfunc.GetCell(sh, ca);
                    String ct = "";
                    if (PropertyName.ToLower().Trim() == "text")
                    {
                        // text compares the raw stored value, which for a shared string is its
                        // index; textvalue resolves that index through the shared string table.
                        ct = c.CellValue.Text.ToString();
                    }
                    else if (PropertyName.ToLower().Trim() == "textvalue")
                    {
                        string si = c.CellValue.Text.ToString();
                        ct = ((SharedStringItem)(Stu_doc.WorkbookPart.SharedStringTablePart.SharedStringTable.ElementAt(Convert.ToInt32(si)))).Text.Text.ToString();
                    }
                    // Only the actual value is trimmed here, so spaces around an expected value
                    // make the match fail.
                    if (!compare(ct.Trim(), _ObjData[i].ToString(), false))
                    {
                        s = s + "," + ca;
                    }
                }
                if (s != "")
                {
                    s = s.Substring(1);
                    errMsg = lineNum + topic + ObjType + "之" + s + PropertyName + "比對錯誤";
                    log.WriteLine(errMsg);
                    err = errs[3];
                    return false;
                }
                else
                    return true;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        /// <summary>
        /// Only mode "1" is handled, with an ordinal Equals; any other mode returns false, and
        /// writeErr controls only the detailed log line.
        /// </summary>
        private bool compare(string s, string a, bool writeErr)
        {
            bool ret = false;
            if (Compare == "1")
            {
                if (s.Equals(a))
                    ret = true;
                else
                    if (writeErr)
                    {
                        errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                        log.WriteLine(errMsg);
                    }
            }
            return ret;
        }
    }
}
