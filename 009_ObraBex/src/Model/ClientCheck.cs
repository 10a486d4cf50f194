/*
 * One client's log_ClientCheck entry: machine name, IP, OS and Office versions, use status.
 */
namespace ObraBex.Model
{
    public class ClientCheck
    {
        public string PCName { get; set; }
        public string IPAddress { get; set; }
        public string OSVersion { get; set; }
        public string OfficeVersion { get; set; }
        public bool UseStatus { get; set; }
    }
}
