/*
 * Scores one timing property of the node three parallel levels below the first sequence in a
 * slide's timing tree. After encodeStr and log are set, Score parses the pipe-delimited fields,
 * locates the slide, walks to that node and dispatches on ObjType to chktimeeffect or
 * chkanimationffect. Each of these reads one attribute and passes its text to compare, which here
 * supports only exact matching.
 */
using System;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Presentation;
using System.IO;

namespace RalnoVex.PowerPoint
{
    class EffectTimingChecker
    {
        PresentationDocument Stu_doc;
        public StreamWriter log;

        /// <summary>
        /// Only the value 1 can lead to a true result in this class's compare.
        /// </summary>
        private string Compare = "";
        private string ObjGet = "";
        private string ObjData = "";
        private string SlideIdx = "";
        private string ObjType = "";
        private string PropertyName = "";
        private string ObjIndex = "";
        private string lineNum = "";
        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        private string[] errs = { "動畫設定錯誤", "找不到物件屬性"};

        private string topic = "第PP501題:";

        public EffectTimingChecker(PresentationDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            bool r = false;
            string[] afterencode = encodeStr.Split('|');
            lineNum = afterencode[0].Trim() + ".";
            Compare = afterencode[3].Trim();
            SlideIdx = afterencode[4].Trim();
            ObjType = afterencode[5].Trim();
            PropertyName = afterencode[6].Trim();
            ObjData = afterencode[7].Trim();

            SlidePart slide = pptfunc.getSlidePart2(Stu_doc.PresentationPart, SlideIdx);
            if (slide == null)
            {
                log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到投影片");
                err = errs[1];
                return false;
            }
            try
            {
                // Walks from the root par to its first seq child, then takes the first par child
                // three times; a missing level throws NullReferenceException and lands in the
                // catch below.
                ParallelTimeNode pt2 = slide.Slide.Timing.TimeNodeList.ParallelTimeNode.CommonTimeNode.ChildTimeNodeList.GetFirstChild<SequenceTimeNode>().CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>();
                //第501題
                if (ObjType.Trim() == "time_effect")
                {
                    r = chktimeeffect(pt2);
                }
                else if (ObjType.Trim() == "animation_effect")
                {
                    r = chkanimationffect(pt2);
                }
                // An ObjType other than time_effect or animation_effect leaves r false, so the
                // result is a failure with errs[0] and no log line.
                if (!r)
                {
                    // This also replaces the errs[1] set by a helper's catch, so a missing
                    // attribute ends with err holding errs[0] while the log still records the null
                    // case.
                    err = errs[0];
                }
                return r;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                log.WriteLine(errMsg);
                err = errs[errs.Length - 1];
                return false;
            }
        }

        private bool chktimeeffect(ParallelTimeNode pt)
        {
            try
            {
                string cs = "";
                if (PropertyName.ToLower().Trim() == "presetid")
                {
                    // A missing PresetId attribute throws here, and this method's catch handles
                    // it.
                    cs = pt.CommonTimeNode.PresetId.Value.ToString();
                }
                else if (PropertyName.ToLower().Trim() == "nodetype")
                {
                    cs = pt.CommonTimeNode.NodeType.Value.ToString();
                }

                // An unknown property name leaves cs empty, which passes only when the expected
                // value is empty too.
                return compare(cs.Trim(), ObjData.Trim());
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        private bool chkanimationffect(ParallelTimeNode pt)
        {
            try
            {
                string cs = "";
                if (PropertyName.ToLower().Trim() == "duration")
                {
                    // Reads the duration from the first AnimateEffect child of the node; any other
                    // property name compares an empty string.
                    cs = pt.CommonTimeNode.ChildTimeNodeList.GetFirstChild<AnimateEffect>().CommonBehavior.CommonTimeNode.Duration.Value.ToString();
                }
                return compare(cs.Trim(), ObjData.Trim());
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        private bool compare(string s, string a)
        {
            bool r = false;
            // Ordinal, case-sensitive equality; any other mode returns false without a log line.
            if (Compare == "1") //必須完全一樣
            {
                if (s.Equals(a))
                {
                    r = true;
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            return r;
        }
    }
}
