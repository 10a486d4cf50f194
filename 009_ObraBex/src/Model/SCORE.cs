/*
 * One scored answer row: card, exam and place identifiers, a serial number, a question type and
 * number, two answer strings (answer and ans), a double score, an update stamp and an error flag.
 */
namespace ObraBex.Model
{
    public class SCORE
    {
        public string cardid { get; set; }
        public string examno { get; set; }
        public string examplaceno { get; set; }
        public int SerialNo { get; set; }
        public string TypeNo { get; set; }
        public string tno { get; set; }
        public string answer { get; set; }
        public string ans { get; set; }
        public double score { get; set; }
        public string updatedt { get; set; }
        public string updateid { get; set; }
        public string errflag { get; set; }
    }
}
