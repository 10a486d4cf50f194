/*
 * Holds a staff member's exam date, exam place, card credentials and integer privilege level.
 */
namespace ObraBex.Model
{
    public class ExamWorker
    {
        public string ExamDate { get; set; }
        public string EXAMPLCNAME { get; set; }
        public string EXAMPLCNO { get; set; }
        public string CARDID { get; set; }
        public string CARDPASS { get; set; }
        public int mPrivilege { get; set; }
    }

}
