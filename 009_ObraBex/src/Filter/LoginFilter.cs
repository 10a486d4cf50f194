/*
 * Carries login credentials with two integer flags: a role code, listed beside it, and a
 * trial-version marker.
 */
namespace ObraBex.Filter
{
    public class LoginFilter
    {
        public string sLoginID { get; set; }
        public string sCardID { get; set; }
        public string sCardPass { get; set; }

        //0 考生終端 1 簡易終端 2 工作人員端
        public int mLoginRole { get; set; }

        //判斷試用版
        public int mTestVersion { get; set; }

    }


}
