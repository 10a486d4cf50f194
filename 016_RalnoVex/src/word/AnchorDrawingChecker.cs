/*
 * Grades one encoded check against a drawing anchored in the student document. Score unpacks the
 * '|'-separated encodeStr into the private fields, getRun finds the run whose anchored drawing has
 * the wanted description, chkanchor reads one anchor setting from that run, and compare tests the
 * value against the expected text. The parsed fields are state shared by chkanchor, compare and
 * the error messages, so Score must parse them before any check runs. The result comes back as a
 * bool; on failure errMsg is written to log and err holds a short reason for the caller.
 */
using System;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using A = DocumentFormat.OpenXml.Drawing;
using DW = DocumentFormat.OpenXml.Drawing.Wordprocessing;
using PIC = DocumentFormat.OpenXml.Drawing.Pictures;
using WP = DocumentFormat.OpenXml.Wordprocessing;
using System.IO;

namespace RalnoVex.word
{
    class AnchorDrawingChecker
    {
        /// <summary>
        /// Student document whose main part body is searched; set once by the constructor.
        /// </summary>
        WordprocessingDocument Stu_doc;
        /// <summary>
        /// Must be assigned before Score, since every failure path writes errMsg to it.
        /// </summary>
        public StreamWriter log;
        private string Compare = "";
        private string ObjType = "";
        private string ObjData = "";
        private string PropertyName = "";
        private string objIndex = "";
        private string lineNum = ""; //題號

        public string encodeStr = "";
        public string errMsg = "";
        public string objectString = "";
        public bool getObjecFirst = false;
        public string err = "";
        /// <summary>
        /// err takes entry 0 when a value read from the document does not match, and entry 1 when
        /// the run or a property along the path cannot be found.
        /// </summary>
        string[] errs = { "圖片設定錯誤", "找不到物件屬性" };
        string topic = "第WP605題:";
        public AnchorDrawingChecker(WordprocessingDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            // encodeStr needs at least eight fields: field 0 is the question number, 3 the compare
            // mode, 5 the object type, 6 the expected value and 7 the property name. With fewer
            // fields the indexing throws out of Score.
            string[] reader = encodeStr.Split('|');
            lineNum = reader[0].Trim() + ".";
            Compare = reader[3].Trim();
            objIndex = reader[4].Trim();
            ObjType = reader[5].Trim();
            ObjData = reader[6].Trim();
            PropertyName = reader[7].Trim();

            bool ischecked = false;
            err = "";

            // If getObjecFirst is not set or objectString is empty, no lookup happens and Score
            // returns false with err empty and nothing logged.
            if (getObjecFirst && objectString != "")
            {
                WP.Run run = getRun();
                if (run == null)
                {
                    errMsg = lineNum + topic + "題錯誤，找不到段落屬性";
                    err = errs[1];
                    log.WriteLine(errMsg);
                    return false;
                }

                ischecked = chkanchor(run);


            }

            return ischecked;
        }

        private bool chkanchor(WP.Run r)
        {
            try
            {
                string checkdata = "";
                // A run without a Drawing or Anchor child makes this chain throw, and the catch
                // below handles it.
                DW.Anchor getAnchor = r.GetFirstChild<WP.Drawing>().GetFirstChild<DW.Anchor>();
                // ObjType and PropertyName are matched case-insensitively. A pair that matches no
                // case leaves checkdata empty, so the compare then passes only when the expected
                // value is also empty.
                switch (ObjType.ToLower())
                {
                    case "pa_drawing_anchor_wrapsquare":
                        DW.WrapSquare getWrapS = getAnchor.GetFirstChild<DW.WrapSquare>();

                        if (PropertyName.ToLower().Trim() == "wraptext")
                        {
                            checkdata = getWrapS.WrapText.Value.ToString();
                        }

                        break;
                    case "pa_drawing_anchor_horizontalposition":

                        if (PropertyName.Trim().ToLower() == "relativefrom")
                        {
                            checkdata = getAnchor.HorizontalPosition.RelativeFrom.Value.ToString();
                        }
                        else if (PropertyName.Trim().ToLower() == "innertext")
                        {
                            // InnerText joins the text of the position element's children, such as
                            // an offset number or an alignment word, rather than reading an
                            // attribute.
                            checkdata = getAnchor.HorizontalPosition.InnerText;
                        }
                        break;
                    case "pa_drawing_anchor_vertivalposition":
                        if (PropertyName.Trim().ToLower() == "relativefrom")
                        {
                            checkdata = getAnchor.VerticalPosition.RelativeFrom.Value.ToString();
                        }
                        else if (PropertyName.Trim().ToLower() == "innertext")
                        {
                            checkdata = getAnchor.VerticalPosition.InnerText;
                        }
                        break;
                    case "pa_drawing_anchor":
                        if (PropertyName.Trim().ToLower() == "relativeheight")
                        {
                            // relativeHeight is the anchor's stacking-order number, and its string
                            // form is compared digit for digit.
                            checkdata = getAnchor.RelativeHeight.Value.ToString();
                        }
                        break;
                    default:
                        break;
                }
                // Both sides are trimmed, so spaces around the document value or the encoded
                // answer do not cause a mismatch.
                bool ischecked = compare(checkdata.Trim(), ObjData.Trim());
                if (!ischecked)
                {
                    err = errs[0];
                }

                return ischecked;


            }
            catch
            {
                // Any exception in the lookup, such as a missing WrapSquare or an absent
                // attribute, is reported here as a missing value.
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        private WP.Run getRun()
        {
            // objectString is comma-separated; the first field selects the lookup kind and the
            // third field holds the wanted description.
            string[] objects = objectString.Split(',');

            if (objects[0] == "pa_drawing_anchor_docprop")
            {
                // Only runs that are direct children of the body's first element are searched.
                foreach (var item in Stu_doc.MainDocumentPart.Document.Body.ElementAt(0).Elements<WP.Run>().ToList())
                {
                    // A run that lacks a drawing, anchor, docPr or description throws here and is
                    // skipped, so the search goes on to the next run.
                    try
                    {
                        // The stored description is trimmed and then matched exactly,
                        // case-sensitively, against the third field; the first matching run is
                        // returned.
                        if (item.GetFirstChild<WP.Drawing>().GetFirstChild<DW.Anchor>().GetFirstChild<DW.DocProperties>().Description.Value.ToString().Trim().Equals(objects[2].ToString()))
                        {
                            return item;
                        }
                    }
                    catch
                    {


                    }
                }

            }



            // Null is returned when no run matches or when the first field names another lookup
            // kind, and Score then reports the run as missing.
            return null;
        }




        /// <summary>
        /// Only Compare "1" is handled, as an exact ordinal match of s (the document value) against
        /// a (the expected value). Any other mode returns false without logging.
        /// </summary>
        private bool compare(string s, string a)
        {
            bool re = false;
            if (Compare == "1")
            {
                if (s.Equals(a))
                {
                    re = true;
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }

            return re;
        }
    }
}
