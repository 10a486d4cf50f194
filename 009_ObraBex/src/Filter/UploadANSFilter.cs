/*
 * Names the exam, paper, examinee and file for one upload. ID is its own settable property and is
 * not computed from DIRADD here.
 */
namespace ObraBex.Filter
{
    public class UploadANSFilter
    {
        public string PID { get; set; }
        public string ExamNo { get; set; }
        public string ExamPaperNo { get; set; }
        /// <summary>
        /// 學員證號,從DIRADD中取得 
        /// </summary>
        public string ID { get; set; }
        public string DIRADD { get; set; }
        public string SourcePath { get; set; }
        public string FileName { get; set; }
    }


}
