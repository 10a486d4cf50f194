/*
 * Grades one answer-key line against a student workbook for merged cells and conditional
 * formatting. Score parses the same pipe-delimited encodeStr layout as the column scorer, without
 * the tolerance field. It then routes cell_merge to chkcellmerge and any object type starting with
 * cell_conditionformatting to chkconditionformatting. Each check reads one value from the sheet
 * XML and hands it to compare, which accepts only exact equality in mode "1" and logs mismatches.
 * Failures set err to an errs label, caught exceptions report the last label, and encodeStr and
 * log must be assigned before Score runs.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml.Packaging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;

namespace RalnoVex.excel
{
    class MergeConditionScorer
    {
        private SpreadsheetDocument Stu_doc; //32
        private Worksheet Stu_ws; //32
        private string[] _StrScore; //32
        public StreamWriter log;
        private string Compare = ""; //32
        private string SheetType = ""; //32 物件所在的SHEET
        private string SheetName = ""; //32
        private string PropertyName = ""; //32
        private string ObjType = ""; //32
        private string CellAddress = ""; //32
        private string ObjData = ""; //32
        private string lineNum = ""; //32
        public string encodeStr = ""; //32
        public string errMsg = "";  //32
        public string err = "";  //32
        /// <summary>
        /// Index 0 labels merge failures, index 1 conditional-format failures, and the last one
        /// caught exceptions.
        /// </summary>
        private string[] errs = new string[] { "合併設定錯誤", "格式化條件設定錯誤", "找不到物件屬性" };
        private string topic = "第EX102題:";
        //建構子
        public MergeConditionScorer(SpreadsheetDocument s) { Stu_doc = s; }
        //比對主程式
        public bool Score()
        {
            bool tmpscore = false; //32
            // The line needs at least ten fields; a shorter one throws IndexOutOfRangeException
            // out of Score.
            _StrScore = this.encodeStr.Split('|'); //32
            this.lineNum = _StrScore[0].Trim() + "."; //32
            this.Compare = _StrScore[3].Trim(); //32
            this.SheetType = _StrScore[4].Trim(); //32
            this.SheetName = _StrScore[5].Trim(); //32
            this.ObjType = _StrScore[7].Trim(); //32
            this.CellAddress = _StrScore[6].Trim(); //32
            this.PropertyName = _StrScore[8].Trim(); //32 
            this.ObjData = _StrScore[9].Trim();  //32
            Stu_ws = exfunc.GetStusheet(SheetName, Stu_doc);
            this.err = "";
            // Unmatched object types return false and leave err empty.
            if (ObjType.Trim().ToLower() == "cell_merge")
            {
                //合併儲存格
                tmpscore = chkcellmerge();
            }
            else if (ObjType.Trim().ToLower().StartsWith("cell_conditionformatting"))
            {
                tmpscore = chkconditionformatting();
            }
            return tmpscore;

        }
        private Boolean chkcellmerge()
        {
            try
            {
                Boolean flag = false;
                // A sheet with no MergeCells element leaves mcs null, so the next line throws into
                // the catch.
                MergeCells mcs = Stu_ws.WorksheetPart.Worksheet.GetFirstChild<MergeCells>();
                // Picks the merge whose Reference equals ObjData, or otherwise the first merge. As
                // a result, the comparison below passes only when that exact range, for example
                // "A1:C1", is merged.
                MergeCell p = mcs.Elements<MergeCell>().FirstOrDefault(m => m.Reference != null && m.Reference.Value.Trim() == ObjData.Trim()) ?? mcs.GetFirstChild<MergeCell>();

                // For any property other than reference, flag stays false and errs[0] is set.
                if (PropertyName.ToLower().Trim() == "reference")
                {
                    string tmpXml = p.Reference.Value.ToString();
                    flag = this.compare(tmpXml.Trim(), ObjData.Trim());
                }
                if (!flag) { this.err = this.errs[0]; }
                return flag;
            }
            catch
            {

                errMsg = this.lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                this.err = this.errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }

        }

        private Boolean chkconditionformatting()
        {
            try
            {
                // Only the first ConditionalFormatting block and its first rule are examined.
                ConditionalFormatting p = Stu_ws.WorksheetPart.Worksheet.GetFirstChild<ConditionalFormatting>();
                string tmpXml = "";
                ColorScale CS;
                switch (ObjType.ToLower().Trim())
                {
                    case "cell_conditionformatting":
                        if (PropertyName.ToLower().Trim() == "sequenceofreferences") { tmpXml = p.SequenceOfReferences.InnerText; }
                        break;
                    case "cell_conditionformatting_r":
                        if (PropertyName.ToLower().Trim() == "type") { tmpXml = p.GetFirstChild<ConditionalFormattingRule>().Type.Value.ToString(); }
                        break;
                    case "cell_conditionformatting_vos":
                        CS = p.GetFirstChild<ConditionalFormattingRule>().GetFirstChild<ColorScale>();
                        // Here CellAddress holds a value-object type instead of an address and is
                        // matched against the lowercased type name, so it must itself be
                        // lowercase. For example, "min" selects the cfvo whose type is Min. First
                        // throws when nothing matches.
                        IEnumerable<ConditionalFormatValueObject> vos = from c in CS.Descendants<ConditionalFormatValueObject>()
                                                                        where c.Type.Value.ToString().ToLower() == CellAddress
                                                                        select c;
                        if (PropertyName.ToLower().Trim() == "type") { tmpXml = vos.First().Type.Value.ToString(); }
                        else if (PropertyName.ToLower().Trim() == "val") { tmpXml = vos.First().Val.Value.ToString(); }
                        break;
                    case "cell_conditionformatting_cs0":
                        CS = p.GetFirstChild<ConditionalFormattingRule>().GetFirstChild<ColorScale>();
                        // cs0, cs1 and cs2 read the first, second and third Color of the scale.
                        // Asking for a third color on a two-color scale throws, and the catch
                        // reports it.
                        List<Color> cres = CS.Elements<Color>().ToList();
                        if (PropertyName.ToLower().Trim() == "rgb") { tmpXml = cres[0].Rgb.Value.ToString(); }
                        break;

                    case "cell_conditionformatting_cs1":
                        CS = p.GetFirstChild<ConditionalFormattingRule>().GetFirstChild<ColorScale>();
                        if (PropertyName.ToLower().Trim() == "rgb") { tmpXml = CS.Elements<Color>().ToList()[1].Rgb.Value.ToString(); }
                        break;

                    case "cell_conditionformatting_cs2":
                        CS = p.GetFirstChild<ConditionalFormattingRule>().GetFirstChild<ColorScale>();
                        if (PropertyName.ToLower().Trim() == "rgb")
                        {
                            tmpXml = CS.Elements<Color>().ToList()[2].Rgb.Value.ToString();
                        }
                        break;

                }

                // An unmatched suffix or property leaves tmpXml empty, and that empty value is
                // still compared with ObjData.
                bool flag = this.compare(tmpXml.Trim(), ObjData.Trim());
                if (!flag) { this.err = this.errs[1]; }
                return flag;
            }
            catch
            {

                errMsg = this.lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                this.err = this.errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }

        }

        /// <summary>
        /// Only mode "1" is handled, as exact case-sensitive equality, and each mismatch is logged
        /// with both values. Any other mode returns false without logging.
        /// </summary>
        private Boolean compare(string s, string a)
        {
            Boolean flag = false;
            if (this.Compare == "1")
            {

                if (s == a)
                {
                    flag = true;

                }
                else
                {
                    this.errMsg = lineNum + this.topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    this.log.WriteLine(errMsg);
                }

            }

            return flag;
        }
    }
}
