// DORVELIXScore.clsScore: the ODF scoring engine behind clsTypeN / clsTypeY. An answer (.odt/.ods/.odp) is a zip
// of XML parts; it is extracted by 015's clsModel and checked against the decoded key (.ans -> .anw, score sections
// of XPath check sets over content.xml, styles.xml, ...) by 008's AlroNo.clsScore, which this engine builds on. It
// sits here, beside its callers, because AlroNo itself extracts through 015.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using AlroNo.Model;
using VelneTro.DB;

namespace DORVELIXScore
{
    public class clsScore
    {
        private readonly List<clsScoreSection> _listScoreSection = new List<clsScoreSection>();
        private float _mScore, _mFinalScore;

        public bool bLOG { get; set; }

        public string GetExtractFolder(string sFile, string sTempDir)
        {
            return clsModel.ExtractFile(sFile, sTempDir);
        }

        public string GetANWFile(string sANSFile, string sTempDir)
        {
            string sANWFile = new AlroNo.clsScore().GetANWFromFile(sANSFile);
            string sTarget = Path.Combine(sTempDir, Path.GetFileName(sANWFile));
            if (Path.GetFullPath(sTarget) != Path.GetFullPath(sANWFile))
            {
                File.Copy(sANWFile, sTarget, true);
                File.Delete(sANWFile);
            }
            return sTarget;
        }

        /// <summary>Scores one extracted answer against one key; the sections add up over the calls of a run.</summary>
        public void ExScore(string sExtractFolder, string sANWFile, string sSTDDir, string sANSDir)
        {
            var objScore = new AlroNo.clsScore(bLOG ? new VelneTro.LOG() : null);
            _listScoreSection.AddRange(objScore.ExScore(sExtractFolder, sANWFile));
        }

        /// <summary>A section counts when its rules hold and each check set is met (or passed by a rule).</summary>
        private static bool IsPassed(clsScoreSection section)
        {
            return section.listRule.All(r => r.bPass) && section.listCheckSet.All(c => c.bPass
                || c.listscorekey.All(b => b.bPass) && c.listscoreitem.All(i => i.listBlock.All(b => b.bPass))
                   && c.listUIScoreItem.All(u => u.listUIComponent.All(x => x.bPass)));
        }

        public float GetDefinedScore()
        {
            return (float)_listScoreSection.Sum(s => s.mDefinedScore);
        }

        /// <summary>The points of the sections met; with the exam's points for the question, scaled to them and rounded.</summary>
        public float GetFinalScore(float mScoreFromExam)
        {
            _mScore = (float)_listScoreSection.Where(IsPassed).Sum(s => s.mDefinedScore);
            float mDefined = GetDefinedScore();
            _mFinalScore = mScoreFromExam > 0 && mDefined > 0
                ? (float)Math.Round(mScoreFromExam * _mScore / mDefined, 0, MidpointRounding.AwayFromZero) : _mScore;
            return _mFinalScore;
        }

        /// <summary>Appends the result to sFiles[0] (score file) and, with bLOG, to sFiles[1] (log).</summary>
        public void WriteFile(string[] sFiles, string sAPName, string sFileNo)
        {
            var sb = new StringBuilder();
            sb.AppendLine("本次評分題號：" + sAPName + " 第 " + sFileNo + " 題");
            sb.AppendLine("評分日期:" + DateTime.Now);
            foreach (clsScoreSection section in _listScoreSection)
                sb.AppendLine("第" + sFileNo + "題:" + section.SectionName + " 得" + (IsPassed(section) ? section.mDefinedScore : 0) + "分");
            sb.AppendLine("本題原始配分:" + GetDefinedScore() + "，實得總分為" + _mScore + "，經配分調整後實得總分為" + _mFinalScore);
            File.AppendAllText(sFiles[0], sb.ToString(), Encoding.Default);
            if (bLOG && sFiles.Length > 1)
                File.AppendAllText(sFiles[1], sb.ToString(), Encoding.Default);
        }

        public void WriteMDB(string sMDBPath, string sPassword, string sSQL)
        {
            if (!File.Exists(sMDBPath))
                throw new Exception(sMDBPath + " 資料庫檔案不存在，無法紀錄成績。");
            IDatabase objDB = DBFunction.GetDBObject(DBFunction.DBType.ACCESS);
            objDB.sConnectionString = "Provider=Microsoft.Jet.Oledb.4.0;Data Source=" + sMDBPath + ";Jet OLEDB:Database Password=" + sPassword;
            try
            {
                objDB.SetConnection();
                objDB.ExecSQL(sSQL, out int iRet);
                if (objDB.sLastError != "")
                    throw new Exception(sMDBPath + " 無法紀錄成績 : " + objDB.sLastError);
            }
            finally
            {
                objDB.CloseConnection();
            }
        }
    }
}
