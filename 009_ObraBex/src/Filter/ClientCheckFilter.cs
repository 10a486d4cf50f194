/*
 * Plain string properties describing one client machine: its name, address, source path and
 * version.
 */
namespace ObraBex.Filter
{
    public class ClientCheckFilter
    {
        public string PCName { get; set; }
        public string IPAddress { get; set; }
        public string SourcePath { get; set; }
        public string ClientVersion { get; set; }  //調整為字串

    }


}
