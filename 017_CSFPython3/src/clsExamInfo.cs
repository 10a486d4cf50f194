namespace CSFPython3
{
    public class clsExamInfo
    {
        /// <summary>
        /// 成績資料取得網址
        /// </summary>
        public string WEBPath { get; set; }
        /// <summary>
        /// 考試代號
        /// </summary>
        public string ExamNo { get; set; }
        /// <summary>
        /// 考試地點代號
        /// </summary>
        public string ExamPlaceNo { get; set; }
        /// <summary>
        /// 試卷卷號
        /// </summary>
        public string PaperNo { get; set; }
        /// <summary>
        /// 身份證號
        /// </summary>
        public string PersonalID { get; set; }
        /// <summary>
        /// 身份證號碼(加密)
        /// </summary>
        public string PersonalIDENC { get; set; }
        /// <summary>
        /// 考試日期（考試系統填入格式 yyyy/mm/dd, yyyy-mm-dd）
        /// </summary>
        public string ExamDate { get; set; }
        /// <summary>
        /// 請求評分題號（以,分隔）
        /// </summary>
        public string TBLList { get; set; }
        public clsExamInfo(string[] arg)
        {
            WEBPath = arg[0];
            ExamNo = arg[1];
            ExamPlaceNo = arg[2];
            PaperNo = arg[3];
            PersonalID = arg[4];
            PersonalIDENC = arg[5];
            ExamDate = arg[6];
            if (arg.Length >= 8) TBLList = arg[7];
        }
    }
}
