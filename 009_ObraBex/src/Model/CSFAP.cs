/*
 * One row of the CSFAP table as a plain class: every column is a string property.
 */
namespace ObraBex.Model
{
    public class CSFAP
    {
        public string NO { get; set; }
        public string TYPE { get; set; }
        public string ANSWER { get; set; }
        public string EPSILON { get; set; }
        public string ERRDSCR { get; set; }
        public string AP_ExamID { get; set; }
        public string AP_NO { get; set; }
    }
}
