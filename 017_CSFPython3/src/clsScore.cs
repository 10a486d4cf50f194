/*
 * Holds one question's result, filled by deserializing the service's JSON.
 */
namespace CSFPython3
{
    public class clsScore
    {
        public int SerialNo { get; set; }
        public string FileNo { get; set; }
        public float Score { get; set; }
        public string Status { get; set; }
    }
}
