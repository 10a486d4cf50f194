/*
 * Holds one row of exam results as settable properties, with nullable scores and ratios so that a
 * missing value stays null rather than becoming zero.
 */
namespace Eng_Score_Converge
{
    /// <summary>
    /// 成績 Excel 一列（欄名對應見 MainWindow.Btn_openfile_Click），上傳時再填入其餘欄位後 BulkCopy 至暫存表
    /// </summary>
    public class ExcelStruct
    {
        public string Name { get; set; }
        public double? Score1 { get; set; }
        public double? Errratio1 { get; set; }
        public double? Score2 { get; set; }
        public double? Errratio2 { get; set; }
        public string Score3 { get; set; }  // 覆核成績，缺考為「缺」
        public double? Errratio3 { get; set; }
        public string Apno { get; set; }  // ENG、CHN、JPN、NUM，上傳時改為科目代碼
        /// <summary>
        /// Dates, including Paydate and Insertdate, are kept as text, so their format is whatever
        /// the code that fills them supplies.
        /// </summary>
        public string DtExamdate { get; set; }
        public string Personid { get; set; }
        public string Exampaper { get; set; }

        /// <summary>
        /// Grade is nullable like the scores, while the three bool flags read false until they are
        /// set.
        /// </summary>
        public string Result { get; set; }
        public int? Grade { get; set; }
        public string Examname { get; set; }
        public bool Isabset { get; set; }
        public bool Isapply { get; set; }
        public string Paydate { get; set; }
        public bool Hasscore3 { get; set; }
        public string Insertuser { get; set; }
        public string Insertdate { get; set; }
        public string Updateip { get; set; }
        public string Examplaceno { get; set; }
    }
}
