/*
 * Scores an animation detail inside one group of a slide's timing tree. Score parses encodeStr,
 * finds the slide and the first par under the main sequence, then getParallelTimeNode picks a
 * child of that node by the digit after timing_pa in ObjType. chktimingpa takes the Animate list
 * or SetBehavior under that child's first par and selects an element by the ObjType suffix. It
 * reads one value through chkanimate, chktav or directly, and compare checks it for exact
 * equality. Failures write to log and set err.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Presentation;
using System.IO;

namespace RalnoVex.PowerPoint
{
    class ParallelTimingChecker
    {
        PresentationDocument Stu_doc;
        public StreamWriter log;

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

        private string topic = "第PP502題:";

        public ParallelTimingChecker(PresentationDocument s)
        {
            Stu_doc = s;
        }

        public bool Score()
        {
            string[] afterencode = encodeStr.Split('|');
            lineNum = afterencode[0].Trim() + ".";
            Compare = afterencode[3].Trim();
            SlideIdx = afterencode[4].Trim();
            ObjType = afterencode[5].Trim();
            PropertyName = afterencode[6].Trim();
            ObjData = afterencode[7].Trim();

            // A non-numeric slide field makes Convert.ToInt32 throw here, outside any try block.
            SlidePart slide = pptfunc.getSlidePart3(Stu_doc.PresentationPart, Convert.ToInt32(SlideIdx));
            if (slide == null)
            {
                log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到投影片");
                err = errs[1];
                return false;
            }

            try
            {
                // Reaches the first par inside the first sequence under the root par; any missing
                // level throws and is handled by the catch.
                ParallelTimeNode pt2 = slide.Slide.Timing.TimeNodeList.ParallelTimeNode.CommonTimeNode.ChildTimeNodeList.GetFirstChild<SequenceTimeNode>().CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>();
                // A null here means ObjType started with none of timing_pa0 to timing_pa3; that
                // case is logged and reported with errs[1].
                if (getParallelTimeNode(pt2) == null)
                {
                    log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到投影片");
                    err = errs[1];
                    return false;
                }
                // getParallelTimeNode runs a second time with the same input and ObjType, so it
                // yields the same child checked above.
                bool r = chktimingpa(getParallelTimeNode(pt2));
                if (!r)
                {
                    // This replaces any errs[1] set inside chktimingpa or its helpers, so every
                    // false result from the check ends with errs[0].
                    err = errs[0];
                }
                return r;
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
        /// Picks by position among all children of the child time-node list. A non-par element at
        /// that position throws InvalidCastException, and a short list throws
        /// ArgumentOutOfRangeException; Score catches both. Example: timing_pa2_am1 takes element
        /// 2.
        /// </summary>
        private ParallelTimeNode getParallelTimeNode(ParallelTimeNode p)
        {
            if (ObjType.Trim().StartsWith("timing_pa0"))
            {
                return (ParallelTimeNode)p.CommonTimeNode.ChildTimeNodeList.ElementAt(0);
            }
            else if (ObjType.Trim().StartsWith("timing_pa1"))
            {
                return (ParallelTimeNode)p.CommonTimeNode.ChildTimeNodeList.ElementAt(1);
            }
            else if (ObjType.Trim().StartsWith("timing_pa2"))
            {
                return (ParallelTimeNode)p.CommonTimeNode.ChildTimeNodeList.ElementAt(2);
            }
            else if (ObjType.Trim().StartsWith("timing_pa3"))
            {
                return (ParallelTimeNode)p.CommonTimeNode.ChildTimeNodeList.ElementAt(3);
            }
            return null;
        }

        private bool chktimingpa(ParallelTimeNode pt)
        {
            try
            {
                // Collects only the Animate elements under the first par child, so the am index in
                // ObjType counts Animate elements and skips other behaviors.
                List<Animate> al = pt.CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.Elements<Animate>().ToList();
                Animate am = null;
                List<TimeAnimateValue> tavl = null;
                string cs = "";
                // Suffix tests run in order, and no ObjType matches both an amN test and an
                // amN_tavM test. Example: timing_pa1_am0_tav1 fails the am0, am1 and para tests,
                // then matches am0_tav1, reading al[0] and its second value.
                if (ObjType.Trim().EndsWith("am0"))
                {
                    am = al[0];
                    cs = chkanimate(am);
                }
                else if (ObjType.Trim().EndsWith("am1"))
                {
                    am = al[1];
                    cs = chkanimate(am);
                }else if (ObjType.Trim().EndsWith("para"))
                {
                    SetBehavior s = pt.CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.GetFirstChild<SetBehavior>();
                    if (PropertyName.Trim().ToLower() == "start")
                    {
                        // Reads the start of the paragraph range that the SetBehavior targets; a
                        // target without a text element or range throws and is caught.
                        cs = (s.CommonBehavior.TargetElement.ShapeTarget.TextElement.ParagraphIndexRange.Start).Value.ToString();
                    }
                    else if (PropertyName.Trim().ToLower() == "end")
                    {
                        cs = (s.CommonBehavior.TargetElement.ShapeTarget.TextElement.ParagraphIndexRange.End).Value.ToString();
                    }
                }
                else if (ObjType.Trim().EndsWith("am0_tav0"))
                {
                    am = al[0];
                    tavl = am.TimeAnimateValueList.Elements<TimeAnimateValue>().ToList();
                    cs = chktav(tavl[0]);
                }
                else if (ObjType.Trim().EndsWith("am0_tav1"))
                {
                    am = al[0];
                    tavl = am.TimeAnimateValueList.Elements<TimeAnimateValue>().ToList();
                    cs = chktav(tavl[1]);
                }
                else if (ObjType.Trim().EndsWith("am1_tav0"))
                {
                    am = al[1];
                    tavl = am.TimeAnimateValueList.Elements<TimeAnimateValue>().ToList();
                    cs = chktav(tavl[0]);
                }
                else if (ObjType.Trim().EndsWith("am1_tav1"))
                {
                    am = al[1];
                    tavl = am.TimeAnimateValueList.Elements<TimeAnimateValue>().ToList();
                    cs = chktav(tavl[1]);
                }
                else if (ObjType.Trim().EndsWith("am2_tav0"))
                {
                    am = al[2];
                    tavl = am.TimeAnimateValueList.Elements<TimeAnimateValue>().ToList();
                    cs = chktav(tavl[0]);
                }
                else if (ObjType.Trim().EndsWith("am2_tav1"))
                {
                    am = al[2];
                    tavl = am.TimeAnimateValueList.Elements<TimeAnimateValue>().ToList();
                    cs = chktav(tavl[1]);
                }
                else if (ObjType.Trim().EndsWith("am3_tav0"))
                {
                    am = al[3];
                    tavl = am.TimeAnimateValueList.Elements<TimeAnimateValue>().ToList();
                    cs = chktav(tavl[0]);
                }
                else if (ObjType.Trim().EndsWith("am3_tav1"))
                {
                    am = al[3];
                    tavl = am.TimeAnimateValueList.Elements<TimeAnimateValue>().ToList();
                    cs = chktav(tavl[1]);
                }
                // An ObjType with no matching suffix leaves cs empty, which passes only against an
                // empty expected value.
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

        /// <summary>
        /// Returns the duration text, or an empty string for other property names. On an exception
        /// it logs, sets errs[1] and returns empty, so compare then fails unless ObjData is empty.
        /// </summary>
        private string chkanimate(Animate am)
        {
            try
            {
                string cs = "";
                if (PropertyName.Trim().ToLower() == "duration")
                {
                    cs = am.CommonBehavior.CommonTimeNode.Duration.Value.ToString();
                }
                return cs;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return "";
            }
        }

        /// <summary>
        /// Reads either the keyframe time or the string variant value of one time-animate value;
        /// any other property name returns empty, and an exception is logged and also returns
        /// empty.
        /// </summary>
        private string chktav(TimeAnimateValue tav)
        {
            try
            {
                string cs = "";
                if (PropertyName.Trim().ToLower() == "time")
                {
                    cs = tav.Time.Value.ToString();
                }
                else if (PropertyName.Trim().ToLower() == "stringvariantvalue")
                {
                    cs = (tav.VariantValue.StringVariantValue.Val).ToString();
                }
                return cs;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return "";
            }
        }

        private bool compare(string s, string a)
        {
            bool r = false;
            // Exact ordinal comparison is the only mode here; any other mode returns false without
            // logging.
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
