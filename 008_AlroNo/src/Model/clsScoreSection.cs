// The parts of an .anw answer key as clsScore.InitScoreSections reads them: score sections of check sets and
// rules; a check set names the file it checks and holds the XPath blocks of its score key, its score items
// and its UI score items (JSON keys of the screen file). ExScore marks what the answer meets (bPass).
using System.Collections.Generic;
using System.Xml.Linq;

namespace AlroNo.Model
{
    public class clsScoreSection
    {
        public string SectionName { get; set; }
        public double mDefinedScore { get; set; }
        public List<clsCheckSet> listCheckSet { get; set; } = new List<clsCheckSet>();
        public List<clsRule> listRule { get; set; } = new List<clsRule>();
    }

    public class clsCheckSet
    {
        public string checksetName { get; set; }
        public string sScoreFile { get; set; }
        public List<clsBlock> listscorekey { get; set; } = new List<clsBlock>();
        public List<clsScoreItem> listscoreitem { get; set; } = new List<clsScoreItem>();
        public List<clsUIScoreItem> listUIScoreItem { get; set; } = new List<clsUIScoreItem>();
        public XElement ScoreKeyElement { get; set; }
        public string RootXPath { get; set; } = "";
        public string sSpecifiedValue { get; set; } = "";
        public bool bPass { get; set; }
    }

    public class clsScoreItem
    {
        public string ScoreItemName { get; set; }
        public string ScoreRoot { get; set; } = "";
        public List<clsBlock> listBlock { get; set; } = new List<clsBlock>();
        public XElement ScoreItemElement { get; set; }
        public string RootXPath { get; set; } = "";
        public string sSpecifiedValue { get; set; } = "";
    }

    public class clsBlock
    {
        public string XPath { get; set; }
        public string XPathNodeValue { get; set; } = "";
        public Dictionary<string, string> CheckAttributes { get; set; } = new Dictionary<string, string>();
        public bool bPass { get; set; }
        public string sCheckResult { get; set; } = "";
    }

    public class clsRule
    {
        public string sRule { get; set; } = "";
        public bool bPass { get; set; }
    }

    public class clsUIScoreItem
    {
        public string UIScoreItemName { get; set; }
        public List<clsUIComponent> listUIComponent { get; set; } = new List<clsUIComponent>();
    }

    public class clsUIComponent
    {
        public string sKey { get; set; }
        public string sValue { get; set; }
        public bool bPass { get; set; }
        public string sCheckResult { get; set; } = "";
    }
}
