/*
 * One row of the CSFSEL table as a plain class: each of its thirteen columns, from TNO to sortID,
 * is a string property with a getter and setter.
 */
namespace ObraBex.Model
{
    public class CSFSEL
    {
        public string TNO { get; set; }
        public string TBMP { get; set; }
        public string TOPIC { get; set; }
        public string PROG1 { get; set; }
        public string PROG2 { get; set; }
        public string PROG3 { get; set; }
        public string PROG4 { get; set; }
        public string LEVEL { get; set; }
        public string TYPE { get; set; }
        public string ANSWER { get; set; }
        public string TNODB { get; set; }
        public string Attribute { get; set; }
        public string sortID { get; set; }
    }
}
