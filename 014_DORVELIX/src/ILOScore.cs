// What a LibreOffice (ODF) scoring object offers its host: the examinee and question it scores, the key and
// answer folders, and the steps of one run (extract the answers, decode the keys, score, write the result).
// clsTypeN writes Score.txt and a STD_Score row, clsTypeY T3OAScore.log and an OAANS row.
using System.Collections.Generic;

namespace DORVELIX
{
    public interface ILOScore
    {
        string sID { get; set; }
        string sStuName { get; set; }
        string sAPName { get; set; }
        string sKindNo { get; set; }
        string sFileNo { get; set; }
        string sSTDDir { get; set; }
        string sANSDir { get; set; }
        string sFileName { get; set; }
        string sKindName { get; set; }
        float mScoreFromExam { get; set; }
        string sExamPlaceNo { get; set; }
        string sExamNo { get; set; }
        bool bLOG { get; set; }
        string GetInfo();
        List<string> GetExtractFolder();
        List<string> GetANWFile();
        void ExScore(string sANSDir, string sANWFile);
        void WriteFile();
        void WriteMDB();
    }
}
