/*
 * Scores one animation check on a student's PowerPoint slide, driven by a '|'-separated
 * instruction in encodeStr that the caller sets, along with log, before calling Score. Score
 * parses the instruction and finds the slide and the first sequence node under its timing tree. It
 * then either counts that sequence's children (chksqpas) or walks to one nested parallel time node
 * chosen by ObjType (getParallelTimeNode) and reads one value from it (chkparaeeltimenode). Values
 * that are read go through compare against the expected text. The result comes back as a bool,
 * with reasons in err and errMsg and lines written to log.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Drawing;
using DocumentFormat.OpenXml.Presentation;
using DocumentFormat.OpenXml.Packaging;
using System.Windows.Forms;


namespace RalnoVex.PowerPoint
{
    class Question503Scorer
    {
        private PresentationDocument Stu_doc;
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
        /// <summary>
        /// A check that returns false is recorded with the first entry, and the catch blocks use
        /// the last entry for exceptions.
        /// </summary>
        private string[] errs = new string[] { "動畫設定錯誤","找不到物件屬性" };
        private string topic = "第PP503題:";


        /// <summary>
        /// Only keeps the opened presentation, so encodeStr and log must be assigned before Score:
        /// Score splits encodeStr and writes to log without null checks.
        /// </summary>
        public Question503Scorer(PresentationDocument s) { Stu_doc = s; }
        public bool Score()
        {
            bool b = false;
            // Field layout: 0 is the line number, 3 the comparison mode, 4 the slide index passed
            // to pptfunc.getSlidePart3, 5 the object type, 6 the property name and 7 the expected
            // value; fields 1 and 2 are not read here. This parsing and Convert.ToInt32 sit
            // outside the try, so a string with fewer than eight fields or a non-numeric slide
            // index throws to the caller.
            string[] words = encodeStr.Split('|');
            lineNum = words[0].Trim() + ".";
            Compare = words[3].Trim();
            SlideIdx = words[4].Trim();
            ObjType = words[5].Trim();
            PropertyName = words[6].Trim();
            ObjData = words[7].Trim();


            DocumentFormat.OpenXml.Packaging.SlidePart slidePart = pptfunc.getSlidePart3(Stu_doc.PresentationPart, Convert.ToInt32(SlideIdx));


            //防呆
            if (slidePart == null)
            {
                log.WriteLine(lineNum +topic+ ObjData + "." + PropertyName + "錯誤,因為找不到投影片");
                err = "找不到投影片";
                return false;
            }
            try
            {

                // Walks slide timing, then the root parallel node, then its child list, then the
                // first sequence node. A slide without animations leaves one of these null, and
                // the resulting exception lands in the catch below, where it is reported as a null
                // value.
                SequenceTimeNode sqtn = slidePart.Slide.Timing.TimeNodeList.ParallelTimeNode.CommonTimeNode.ChildTimeNodeList.GetFirstChild<SequenceTimeNode>();

                // Both sequence-level types go to chksqpas. Every other ObjType must carry a path
                // code after the first underscore and a property code after the second, e.g.
                // 'timeing_pa201_am0'.
                if (ObjType.ToLower().Trim() == "timeing_sq_pas" || ObjType.ToLower().Trim() == "timeing_sq_para")  //專門判斷timeing_sq用的
                {
                    b = chksqpas(sqtn);//檢查sequence節點
                }
                else
                {
                    ParallelTimeNode pt = getParallelTimeNode(sqtn); //取得指定的parallelTimeNode
                    if (pt == null)
                    {
                        log.WriteLine(lineNum + topic + ObjData + "." + PropertyName + "錯誤,因為找不到動畫節點");
                        err = "找不到動畫節點";
                        return false;
                    }
                    b = chkparaeeltimenode(pt);

                }
                // This runs after the helpers return, so it replaces the err their catch blocks
                // set. err therefore ends up as the first entry even when the logged line reports
                // a null value.
                if(!b)
                {
                    err = errs[0];
                }
                return b;
            }
            catch
            {
                errMsg = lineNum + topic+ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }



        }

        /// <summary>
        /// Reads one value chosen by the third '_' segment of ObjType: am0 and am1 take the
        /// duration of the first or second Animate child, ae the shape id targeted by the first
        /// AnimateEffect, aegh the diagram id of that effect's graphic target, and ct the node's
        /// preset subtype. For 'timeing_pa201_am0', tmps[2] is 'am0', so the first Animate's
        /// duration string is compared with ObjData. An ObjType with only two segments throws at
        /// tmps[2] and lands in the catch; an unmatched suffix leaves tmp empty.
        /// </summary>
        private bool chkparaeeltimenode(ParallelTimeNode pt) //檢查最後一層parallelTimenode
        {
            try
            {

                string[] tmps = ObjType.Split('_');
                // Both lists are built before the switch whichever case runs. ams[1] with a single
                // Animate child throws ArgumentOutOfRangeException, which the catch below handles.
                List<Animate> ams = pt.CommonTimeNode.ChildTimeNodeList.Elements<Animate>().ToList();
                AnimateEffect ae = pt.CommonTimeNode.ChildTimeNodeList.GetFirstChild<AnimateEffect>();
                string tmp = "";
                switch (tmps[2].ToString())
                {
                    case "am0":
                        tmp = ams[0].CommonBehavior.CommonTimeNode.Duration.Value.ToString();
                        break;
                    case "am1":
                        tmp = ams[1].CommonBehavior.CommonTimeNode.Duration.Value.ToString();
                        break;
                    case "ae":
                        tmp = ae.CommonBehavior.TargetElement.ShapeTarget.ShapeId.Value.ToString();
                        break;
                    case "aegh":
                        tmp = ae.CommonBehavior.TargetElement.ShapeTarget.GraphicElement.Diagram.Id.Value.ToString();
                        break;
                    case "ct":
                        tmp = pt.CommonTimeNode.PresetSubtype.Value.ToString();
                        break;
                }
                return compare(tmp.Trim(), ObjData.Trim());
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
        /// Only 'timeing_sq_pas' with the property 'count' is checked. It counts the direct
        /// children of the main sequence's child list, so three child nodes give '3'.
        /// 'timeing_sq_para', or any other property, returns false without logging anything.
        /// </summary>
        private bool chksqpas(SequenceTimeNode sc) //檢查一層sequenceTimenode
        {
            try
            {
                bool b = false;
                if (ObjType.ToLower().Trim() == "timeing_sq_pas" && PropertyName.Trim().ToLower() == "count")
                {
                    string tmp = sc.CommonTimeNode.ChildTimeNodeList.ChildElements.Count.ToString();
                    b = compare(tmp.Trim(), ObjData.Trim());
                }

                return b;
            }
            catch
            {
                errMsg = lineNum+topic+ ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        /// <summary>
        /// Picks a nested parallel node by the second '_' segment of ObjType. For 'paX00' it takes
        /// the sequence's child at index X, then that node's first parallel child, then that
        /// child's first parallel child; 'paX01' takes index 1 at the last level instead. 'pa000'
        /// uses GetFirstChild at every level, and 'pa910' takes index 1 at the middle level and the
        /// first child at the last. Trace for 'pa201': sequence child 2, its first parallel child,
        /// then element 1 of that child's list. An unlisted code returns null, which Score reports
        /// as a missing animation node; a bad index or a non-parallel element throws into Score's
        /// catch.
        /// </summary>
        private ParallelTimeNode getParallelTimeNode(SequenceTimeNode sc)
        {
            ParallelTimeNode pt = null;


            switch (ObjType.Split('_')[1].ToString())
            {
                case "pa000":
                    pt = sc.CommonTimeNode.ChildTimeNodeList
                    .GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList
                    .GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList
                    .GetFirstChild<ParallelTimeNode>();
                    break;
                case "pa100":
                    pt = ((ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList.ElementAt(1)).CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>();
                    break;
                case "pa200":
                    pt = ((ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList.ElementAt(2)).CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>();
                    break;
                case "pa201":
                    pt = (ParallelTimeNode)((ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList.ElementAt(2)).CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.ElementAt(1);
                    break;
                case "pa300":
                    pt = ((ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList.ElementAt(3)).CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>();
                    break;
                case "pa301":
                    pt = (ParallelTimeNode)((ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList.ElementAt(3)).CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.ElementAt(1);
                    break;
                case "pa400":
                    pt = ((ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList.ElementAt(4)).CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>();
                    break;
                case "pa401":
                    pt = (ParallelTimeNode)((ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList.ElementAt(4)).CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.ElementAt(1);
                    break;
                case "pa500":
                    pt = ((ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList.ElementAt(5)).CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>();
                    break;
                case "pa501":
                    pt = (ParallelTimeNode)((ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList.ElementAt(5)).CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.ElementAt(1);
                    break;
                case "pa600":
                    pt = ((ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList.ElementAt(6)).CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>();
                    break;
                case "pa601":
                    pt = (ParallelTimeNode)((ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList.ElementAt(6)).CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.ElementAt(1);
                    break;
                case "pa700":
                    pt = ((ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList.ElementAt(7)).CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>();
                    break;
                case "pa701":
                    pt = (ParallelTimeNode)((ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList.ElementAt(7)).CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.ElementAt(1);
                    break;
                case "pa800":
                    pt = ((ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList.ElementAt(8)).CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>();
                    break;
                case "pa801":
                    pt = (ParallelTimeNode)((ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList.ElementAt(8)).CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.ElementAt(1);
                    break;
                case "pa900":
                    pt = ((ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList.ElementAt(9)).CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>();
                    break;
                case "pa910":
                    pt = ((ParallelTimeNode)((ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList.ElementAt(9)).CommonTimeNode.ChildTimeNodeList.ElementAt(1)).CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>();
                    break;
                case "pa901":
                    pt = (ParallelTimeNode)((ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList.ElementAt(9)).CommonTimeNode.ChildTimeNodeList.GetFirstChild<ParallelTimeNode>().CommonTimeNode.ChildTimeNodeList.ElementAt(1);
                    break;

            }
            return pt;
        }

        /// <summary>
        /// Only comparison mode '1' can pass. Any other mode returns false without logging, and
        /// Score then records the first errs entry. In mode '1' an expected value of '[not null]'
        /// passes whatever s holds, because a missing element has already thrown before reaching
        /// here. Otherwise the match is exact and case-sensitive, so '0.5' against '0.50' fails and
        /// the mismatch is logged.
        /// </summary>
        private bool compare(string s, string a)
        {
            bool b = false;
            if (Compare == "1")
            {
                if (a != "[not null]")
                {
                    if (s.Equals(a))
                    {
                        b = true;
                    }
                    else
                    {
                        errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                        log.WriteLine(errMsg);
                    }
                }
                else
                {
                    b = true;
                }
            }
            return b;


        }
    }
}
