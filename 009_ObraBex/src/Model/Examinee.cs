/*
 * Holds what the client knows about one examinee: place, room and seat, subject and item names,
 * personal data in plain and _ENC forms, exam timing, scores, card credentials, nine free remark
 * slots, and the M_ fields that track transfer, aggregation, score paper and relogin progress.
 * IExamFlow.ExamineeLogin returns this type. Most fields are strings. Seat number, counts, times
 * and M_ClientStatus are integers, the two scores are doubles, and the auto-score and exam flags
 * are bools.
 */
namespace ObraBex.Model
{
    public class Examinee
    {
        public string EXAMPLCNO { get; set; }
        public string EXAMPLCNAME { get; set; }
        public string EXAMNO { get; set; }
        public string ITEMNO { get; set; }
        public string ITEMNAME { get; set; }
        public string ITEMCLASSNAME { get; set; }
        public string SUBNAME { get; set; }
        public string SUBJECTNAME { get; set; }
        public string APNAME { get; set; }
        public string EXAMCLASSNAME { get; set; }
        public string CLASSROOMNO { get; set; }
        public string CLASSROOMNAME { get; set; }
        public string CLASSNAME { get; set; }
        public int SEATNO { get; set; }
        public string ID { get; set; }
        public string ID_ENC { get; set; }
        public string NAME { get; set; }
        public string NAME_ENC { get; set; }
        public string PASSWORD { get; set; }
        public string EXAMDATE { get; set; }
        public string DIRADD { get; set; }
        public string FileRouteAdd { get; set; }
        public string MODEL { get; set; }
        public int COURSENUM { get; set; }
        public int SKILLNUM { get; set; }
        public string COURSEDIS { get; set; }
        public string SKILLDIS { get; set; }
        public string BGNTIME { get; set; }
        public string ENDTIME { get; set; }
        public int COURSETIME { get; set; }
        public int SKILLTIME { get; set; }
        /// <summary>
        /// These scores are doubles, but the ScoreReport fields that print scores are strings, so a
        /// value has to be converted when it moves between the two.
        /// </summary>
        public double CourseScore { get; set; }
        public double SkillScore { get; set; }
        public string ISABSET { get; set; }
        public string CARDID { get; set; }
        public string CARDPASS { get; set; }
        public string PCNAME { get; set; }
        /// <summary>
        /// Both spend times are integers here, while ClientStatusFilter holds SPENDTIME as a
        /// string, so copying between them needs a conversion.
        /// </summary>
        public int CourseSPENDTIME { get; set; }
        public int SPENDTIME { get; set; }
        public string REMARK1 { get; set; }
        public string REMARK2 { get; set; }
        public string REMARK3 { get; set; }
        public string REMARK4 { get; set; }
        public string REMARK5 { get; set; }
        public string REMARK6 { get; set; }
        public string REMARK7 { get; set; }
        public string REMARK8 { get; set; }
        public string REMARK9 { get; set; }
        public bool AutoScore { get; set; }
        public bool SkillAutoScore { get; set; }
        public string UPDATESTATUS { get; set; }
        public string SOURCEDATA { get; set; }
        public string SubjectNo { get; set; }
        public string StudentID { get; set; }
        public string CEntryName { get; set; }
        public bool IsExaming { get; set; }
        public string PID { get; set; }

        /// <summary>
        /// Every M_ status field is a string except M_ClientStatus, and nothing in this class
        /// limits their allowed values.
        /// </summary>
        public string M_ANSFileStatus { get; set; }
        public string M_AggregationStatus { get; set; }
        public string M_ScorePaperStatus { get; set; }
        public string M_ScorePaperPrintStatus { get; set; }
        public string M_GetReloginStatus { get; set; }
        /// <summary>
        /// Uses the same code table as ClientStatusFilter.ClientStatus, so a value can be copied
        /// between the two unchanged.
        /// </summary>
        public int M_ClientStatus { get; set; }//0:閒置 1：考試中 2:結束 3:答案檔傳送中 4:成績單傳送中,5:成績匯總中,6:模擬考,錯誤狀態:-1:登入問題 -2:更新答案檔 -3:答案檔傳送 -4:成績匯總,其餘為-9
        public string LoginTime { get; set; }
        public int SkillSubNum { get; set; }
        public string RealPCName { get; set; }
        public string OSVersion { get; set; }
        public string OfficeVersion { get; set; }




    }
}
