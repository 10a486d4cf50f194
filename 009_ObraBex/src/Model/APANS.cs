namespace ObraBex.Model
{
    public class APANS
    {
        public string EXAMPLCNO { get; set; }
        public string EXAMNO { get; set; }
        public string ID { get; set; }
        public int EXAMID { get; set; }
        public string TNO { get; set; }
        public string ANSWER { get; set; }
        public int SPENDTIME { get; set; }
    }
}
