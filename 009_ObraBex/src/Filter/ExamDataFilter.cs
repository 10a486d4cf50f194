/*
 * Groups the identifiers of one exam sitting with three lists of answer-card records that
 * IExamFlow's UploadAPANS, UploadSELANS and UploadSCORE receive. The lists have no initializer, so
 * they stay null until assigned.
 */
using System.Collections.Generic;
using ObraBex.Model;

namespace ObraBex.Filter
{
    public class ExamDataFilter
    {
        public string ItemClassNo { get; set; }
        public string ExamPlaceNo { get; set; }
        public string ExamNo { get; set; }
        public string ExamPaperNo { get; set; }
        public string ID { get; set; }  // 學員證號
        public string DIRADD { get; set; }

        //學科(劃記卡)答案選項清單
        public List<APANS> uploadAPANS { get; set; }
        //學科(劃記卡)答案選項清單
        public List<SELANS> uploadSELANS { get; set; }
        //學科(劃記卡)成績清單
        public List<SCORE> uploadSCORE { get; set; }

    }


}
