namespace CSFPython3
{
    interface IGetScore
    {
        /// <summary>
        /// 以 | 分隔的參數字串，清除指定試卷成績
        /// </summary>
        /// <param name="sArgs">
        /// 1~7 個參數 
        /// 1) 成績資料取得網址
        /// 2) 考試代號
        /// 3) 考試地點代號
        /// 4) 試卷卷號
        /// 5) 身份證號
        /// 6) 身份證號碼(加密)
        /// 7) 考試日期（考試系統填入格式 yyyy-mm-dd）
        /// </param>
        void ClearScore(string sArgs);

        /// <summary>
        /// 以 | 分隔的參數字串，執行評分動作，並寫成績檔
        /// </summary>
        /// <param name="sArgs">
        /// 1~8 參數
        /// 1) 成績資料取得網址
        /// 2) 考試代號
        /// 3) 考試地點代號
        /// 4) 試卷卷號
        /// 5) 身份證號
        /// 6) 身份證號碼(加密)
        /// 7) 考試日期（考試系統填入格式 yyyy-mm-dd）
        /// 8) 請求評分題號（以,分隔）
        /// </param>
        void GetFinalScore(string sArgs);
    }
}
