/*
 * Holds one client's reported status; ClientStatus is an integer code whose values are listed
 * beside it, while the other fields, SPENDTIME included, are strings.
 */
namespace ObraBex.Filter
{
    public class ClientStatusFilter
    {
        public string sPID { get; set; }
        public string EXAMPLCNO { get; set; }
        public string EXAMNO { get; set; }
        public string ID { get; set; }
        public int ClientStatus { get; set; }//0:閒置 1：考試中 2:結束 3:答案檔傳送中 4:成績單傳送中,5:成績匯總中,6:模擬考,錯誤狀態:-1:登入問題 -2:更新答案檔 -3:答案檔傳送 -4:成績匯總,其餘為-9
        public string PCName { get; set; }
        public string SPENDTIME { get; set; }
    }

}
