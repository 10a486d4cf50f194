/*
 * Grades animation settings on one slide of a presentation against an expected value taken from a
 * pipe-delimited encodeStr. Score parses encodeStr into fields that every other method reads,
 * finds the slide, and locates the main SequenceTimeNode in its timing tree. It then either counts
 * the nodes in the first ParallelTimeNode (chksqpas), or walks to a chosen ParallelTimeNode
 * (getParallelTimeNode) and reads one behavior property from it (chkparaeeltimenode, getAr). Every
 * read ends in compare, which logs mismatches. The caller must set log and encodeStr before
 * calling Score; outcomes are written to log and summarized in err.
 */
using System;
using System.IO;
using System.Data.Odbc;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using DocumentFormat.OpenXml.Presentation;
using DocumentFormat.OpenXml.Drawing;
 namespace RalnoVex.PowerPoint
{
    class AnimationChecker
    {
        /// <summary>
        /// Presentation handed in by the constructor; this class only reads it.
        /// </summary>
        PresentationDocument Stu_doc;
        public StreamWriter log = null;
        /// <summary>
        /// Filled by Score from encodeStr and read by every private method, so Score must run
        /// first; the values stay until the next Score call.
        /// </summary>
        string Compare = "", ObjGet = "", ObjData = "", SlideIdx = "";
        string ObjType = "", PropertyName = "", ObjIndex = "", lineNum = "";
        /// <summary>
        /// encodeStr is the input that must be set before Score; errMsg keeps the last message
        /// built for the log and err a short reason taken from errs.
        /// </summary>
        public string encodeStr = "", errMsg = "", err = "";
        /// <summary>
        /// err takes errs[0] when the animation value does not match and the last entry when a
        /// lookup throws.
        /// </summary>
        string[] errs = {"動畫設定錯誤", "找不到物件屬性"};
        /// <summary>
        /// Prefix written into each log line right after lineNum.
        /// </summary>
        string topic = "第PP505題:";

        public AnimationChecker(PresentationDocument s)
        {
            Stu_doc = s;
        }

        /// <summary>
        /// Splits encodeStr on '|' and uses fields 0 and 3 to 7: line label, compare mode, slide
        /// index, object type, property name and expected value. For example
        /// "7|a|b|1|2|x_pa00_am0|duration|500" reads the first Animate under the pa00 node of slide
        /// 2 and expects its duration text to be "500". Fewer than eight fields, or a non-numeric
        /// slide index, throw here before the try block and reach the caller.
        /// </summary>
        public bool Score()
        {

            bool r = false;
            string[] Var;
            Var = encodeStr.Split('|');
            lineNum = Var[0].Trim() + ".";
            Compare = Var[3].Trim();
            SlideIdx = Var[4].Trim();
            ObjType = Var[5].Trim();
            PropertyName = Var[6].Trim();
            ObjData = Var[7].Trim();
            
            // The slide lookup sits outside the try, so its exceptions also reach the caller; a
            // null result is logged and reported as a missing slide.
            SlidePart sp = pptfunc.getSlidePart3(Stu_doc.PresentationPart,
                Convert.ToInt32(SlideIdx));
            if (sp == null)
            {
                log.WriteLine(lineNum + topic + ObjData + "." +
                    PropertyName + "錯誤,因為找不到投影片");
                err = "找不到投影片";
                return false;
            }
            try
            {
                // Takes the first SequenceTimeNode under the root ParallelTimeNode of the slide's
                // timing tree; a slide without timing throws NullReferenceException, which the
                // catch below turns into the null-value message.
                DocumentFormat.OpenXml.Presentation.SequenceTimeNode sc =
                    sp.Slide.Timing.TimeNodeList.ParallelTimeNode.CommonTimeNode
                    .ChildTimeNodeList.GetFirstChild<DocumentFormat.OpenXml.Presentation.SequenceTimeNode>();

                // The whole lowercased ObjType selects the node-count check; every other ObjType
                // is read as underscore-separated parts by getParallelTimeNode and
                // chkparaeeltimenode.
                if (ObjType.ToLower().Trim() == "timeing_sq_pas")
                {
                    r = chksqpas(sc);
                }
                else
                {
                    DocumentFormat.OpenXml.Presentation.ParallelTimeNode pt = getParallelTimeNode(sc);
                    // An unrecognized path code in ObjType gives null here; this branch logs and
                    // returns false without setting err.
                    if (pt == null)
                    {
                     log.WriteLine(lineNum + topic + ObjData + "." +
                        PropertyName + "錯誤,因為找不到動畫節點");
                      return false;
                    } 
                    r = chkparaeeltimenode(pt);
                }
                // Any false result, including one whose inner catch set err to the last errs
                // entry, leaves err at errs[0].
                if (!r) { err = errs[0]; }
                return r;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName +
                    "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        /// <summary>
        /// Reads one property from the ParallelTimeNode chosen by getParallelTimeNode and compares
        /// it with ObjData. Part 2 of ObjType picks the child behavior and part 3 picks the animate
        /// value, so "x_pa00_am1_tav0" with PropertyName "stringvariantvalue" reads the string of
        /// the first TimeAnimateValue of the second Animate. A missing element, a too-short ObjType
        /// or an out-of-range index throws and is caught below.
        /// </summary>
        private bool chkparaeeltimenode(DocumentFormat.OpenXml.Presentation.ParallelTimeNode pt)
        {
            string[] oj = ObjType.Split('_');
            
            try
            {
                DocumentFormat.OpenXml.Presentation.Animate an = null;
                
                string res = "";
                // An unmatched code or property name leaves res empty, which matches only an empty
                // ObjData.
                switch (oj[2].ToString())
                {
                    case "am0":
                        // Elements<Animate> counts only Animate children, so index 0 is the first
                        // Animate even when other behavior types come before it.
                        an = pt.CommonTimeNode.ChildTimeNodeList
                         .Elements<DocumentFormat.OpenXml.Presentation.Animate>().ToList()[0];

                        if (PropertyName.Trim().ToLower() == "duration")
                        {
                            res = an.CommonBehavior.CommonTimeNode.Duration.Value.ToString();
                        }
                        else if (PropertyName.Trim().ToLower() == "stringvariantvalue")
                        {
                            if (oj[3].ToString() == "tav0")
                            {
                                res = an.TimeAnimateValueList
                                    .Elements<DocumentFormat.OpenXml.Presentation.TimeAnimateValue>().ToList()[0].VariantValue.StringVariantValue.Val.ToString();
                            }
                            else if (oj[3].ToString() == "tav1")
                            {
                                res = an.TimeAnimateValueList
                            .Elements<DocumentFormat.OpenXml.Presentation.TimeAnimateValue>().ToList()[1].VariantValue.StringVariantValue.Val.ToString();
                            }
                        }
                        break;

                    case "am1":
                        an = pt.CommonTimeNode.ChildTimeNodeList
                         .Elements<DocumentFormat.OpenXml.Presentation.Animate>().ToList()[1];

                        if (PropertyName.Trim().ToLower() == "duration")
                        {
                            res = an.CommonBehavior.CommonTimeNode.Duration.Value.ToString();
                        }
                        else if (PropertyName.Trim().ToLower() == "stringvariantvalue")
                        {
                            if (oj[3].ToString() == "tav0")
                            {
                                res = an.TimeAnimateValueList
                                    .Elements<DocumentFormat.OpenXml.Presentation.TimeAnimateValue>().ToList()[0].VariantValue.StringVariantValue.Val.ToString();
                            }
                            else if (oj[3].ToString() == "tav1")
                            {
                                res = an.TimeAnimateValueList
                              .Elements<DocumentFormat.OpenXml.Presentation.TimeAnimateValue>().ToList()[1].VariantValue.StringVariantValue.Val.ToString();
                            }
                        }
                        break;

                    case "st":
                        // Reads the delay of the first start condition on the chosen
                        // ParallelTimeNode itself, not on one of its child behaviors.
                        res = pt.CommonTimeNode.StartConditionList. 
                        GetFirstChild<DocumentFormat.OpenXml.Presentation.Condition>().Delay.Value.ToString();
                        break;

                    case "amo": 
                        // Only the first AnimateMotion child is read, whatever its position among
                        // the other children.
                        DocumentFormat.OpenXml.Presentation.AnimateMotion am =  
                            pt.CommonTimeNode.ChildTimeNodeList
                        .GetFirstChild<DocumentFormat.OpenXml.Presentation.AnimateMotion>();

                        if (PropertyName.Trim().ToLower() == "path")
                        {
                            res = am.Path.Value.ToString();
                        }
                        else if (PropertyName.Trim().ToLower() == "patheditmode")
                        {
                            res = am.PathEditMode.Value.ToString();
                        }
                        break;

                    case "ar0":

                        // ar0 to ar3 take the first to fourth AnimateRotation among the node's
                        // children; getAr then reads the property named by PropertyName.
                        List<DocumentFormat.OpenXml.Presentation.AnimateRotation>  ary= 
                        pt.CommonTimeNode.ChildTimeNodeList
                        .Elements<DocumentFormat.OpenXml.Presentation.AnimateRotation>().ToList();
                        res = getAr(ary[0]);
                        break;

                    case "ar1":

                        List<DocumentFormat.OpenXml.Presentation.AnimateRotation>  ary1= 
                        pt.CommonTimeNode.ChildTimeNodeList
                        .Elements<DocumentFormat.OpenXml.Presentation.AnimateRotation>().ToList();
                        res = getAr(ary1[1]);
                        break;

                    case "ar2":

                        List<DocumentFormat.OpenXml.Presentation.AnimateRotation>  ary2= 
                        pt.CommonTimeNode.ChildTimeNodeList
                        .Elements<DocumentFormat.OpenXml.Presentation.AnimateRotation>().ToList();
                        res = getAr(ary2[2]);
                        break;

                    case "ar3":

                        List<DocumentFormat.OpenXml.Presentation.AnimateRotation>  ary3= 
                        pt.CommonTimeNode.ChildTimeNodeList
                        .Elements<DocumentFormat.OpenXml.Presentation.AnimateRotation>().ToList();
                        res = getAr(ary3[3]);
                        break;
                }
                
                // Both sides are trimmed, so surrounding spaces in the document value or in
                // ObjData do not cause a mismatch.
                return compare(res.Trim(), ObjData.Trim());
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName +
                    "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }

        /// <summary>
        /// Returns the text of the rotation's By value for "by", or the delay of its first start
        /// condition for "delay"; any other PropertyName returns an empty string. A missing element
        /// throws into the caller's catch.
        /// </summary>
        private string getAr(DocumentFormat.OpenXml.Presentation.AnimateRotation ary)
        {
            string res = "";
            switch (PropertyName.Trim().ToLower())
            {
                
                    case "by":
                        res = ary.By.Value.ToString();
                        break;
                   
                    
                    case "delay":
                        res = ary.CommonBehavior.CommonTimeNode.StartConditionList.
                        GetFirstChild<DocumentFormat.OpenXml.Presentation.Condition>().Delay.Value.ToString();
                        break;
                   
                
            }
            return res;
        }

        /// <summary>
        /// Walks down from the main sequence according to part 1 of ObjType. pa00 takes the first
        /// ParallelTimeNode of the first ParallelTimeNode, and pa000 goes one first-child level
        /// deeper. pa01 takes the element at index 1 among the first ParallelTimeNode's children,
        /// and pa010 takes the first ParallelTimeNode under that element. Any other code returns
        /// null.
        /// </summary>
        private DocumentFormat.OpenXml.Presentation.ParallelTimeNode 
            getParallelTimeNode(DocumentFormat.OpenXml.Presentation.SequenceTimeNode sc)
        {
            DocumentFormat.OpenXml.Presentation.ParallelTimeNode pt = null;
            string[] types = ObjType.Split('_');
            switch (types[1].ToString())
            {
                case "pa000":
                    pt = sc.CommonTimeNode.ChildTimeNodeList
                    .GetFirstChild<DocumentFormat.OpenXml.Presentation.ParallelTimeNode>().
                    CommonTimeNode.ChildTimeNodeList.GetFirstChild<DocumentFormat.OpenXml.Presentation.ParallelTimeNode>().
                    CommonTimeNode.ChildTimeNodeList.GetFirstChild<DocumentFormat.OpenXml.Presentation.ParallelTimeNode>();
                    break;
                case "pa010":
                    // ElementAt counts every child element, whatever its type; if that element is
                    // not a ParallelTimeNode the cast throws InvalidCastException, which Score
                    // catches.
                    pt = ((DocumentFormat.OpenXml.Presentation.ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList
                    .GetFirstChild<DocumentFormat.OpenXml.Presentation.ParallelTimeNode>().
                    CommonTimeNode.ChildTimeNodeList.ElementAt<DocumentFormat.OpenXml.OpenXmlElement>(1)).
                    CommonTimeNode.ChildTimeNodeList.GetFirstChild<DocumentFormat.OpenXml.Presentation.
                    ParallelTimeNode>();
                    break;
                case "pa00":
                    pt = sc.CommonTimeNode.ChildTimeNodeList
                   .GetFirstChild<DocumentFormat.OpenXml.Presentation.ParallelTimeNode>().
                   CommonTimeNode.ChildTimeNodeList.GetFirstChild<DocumentFormat.OpenXml.Presentation.ParallelTimeNode>();
                    break;
                case "pa01":
                    pt = (DocumentFormat.OpenXml.Presentation.ParallelTimeNode)sc.CommonTimeNode.ChildTimeNodeList
                    .GetFirstChild<DocumentFormat.OpenXml.Presentation.ParallelTimeNode>().
                   CommonTimeNode.ChildTimeNodeList.ElementAt<DocumentFormat.OpenXml.OpenXmlElement>(1);
                    break;
            }
            return pt;  
        }

        /// <summary>
        /// Counts all child elements of the first ParallelTimeNode under the main sequence and
        /// compares the count as text, so three child nodes match ObjData "3". A PropertyName other
        /// than "count" returns false without logging.
        /// </summary>
        private bool chksqpas(DocumentFormat.OpenXml.Presentation.SequenceTimeNode sc)
        {
            try
            {
                bool res = false;
                if (PropertyName.Trim().ToLower() == "count")
                {
                    string s = sc.CommonTimeNode.ChildTimeNodeList
                    .GetFirstChild<DocumentFormat.OpenXml.Presentation.ParallelTimeNode>().
                   CommonTimeNode.ChildTimeNodeList.ChildElements.Count.ToString();
                    res = compare(s.Trim(), ObjData.Trim());
                }
                return res;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName +
                    "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
                return false;
            }
        }
        /// <summary>
        /// Only compare mode "1" is handled: it is an ordinal, case-sensitive equality test that
        /// logs both values on a mismatch. Any other mode returns false with nothing logged.
        /// </summary>
        private bool compare(string s, string a)
        {
            bool sign = false;
            if (Compare == "1")
            {
                if (s.Equals(a))
                {
                    sign = true;
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName +
                        "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            return sign;
        }
    }
}
