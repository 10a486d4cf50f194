namespace Encryption
{
    /// <summary>
    /// 考生資料(身分證號、姓名、卡號、密碼)的加解密，與設定檔使用同一加密格式
    /// </summary>
    public class InitEncrypt
    {
        /// <summary>
        /// bEnCrypt：true= 加密 false= 解密
        /// </summary>
        public string Crypto(string sInput, bool bEnCrypt)
        {
            return bEnCrypt ? ObraBex.Common.StringEncrypt(sInput) : ObraBex.Common.StringDecrypt(sInput);
        }
    }
}
