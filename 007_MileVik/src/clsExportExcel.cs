/*
 * Exports tabular data to an xlsx workbook through NPOI. ExportExcelFileFromSQL opens a SQL Server
 * connection, fills a DataSet from the given command and passes its first table to
 * ExportExcelFile. The three table exporters differ only in the layout code and the field/key pair
 * they forward to _ExportExcelByLayout. Each public method signals failure by returning false with
 * text in ErrorMessage. The private helpers build header and body cell styles on a given workbook,
 * and strip characters from a string meant for a sheet name.
 */
using System;
using System.Data;
using System.Data.SqlClient;

using NPOI.XSSF.UserModel;
using NPOI.SS.UserModel;

namespace MileVik
{
    public partial class clsExportExcel
    {
        /// <summary>
        /// Holds the text of the latest failure. No method here clears it on success, so it is only
        /// meaningful right after a call returned false.
        /// </summary>
        public string ErrorMessage { get; set; }

        /// <summary>
        /// 自訂提供給Class Libray使用/傳入資料來源為SQL指令的ExportExcel (預設白底黑字)
        /// </summary>
        public bool ExportExcelFileFromSQL(string tmpExcelName, string tmpSheetTitle, string DB_SQLCmd
                                           , string DB_IP
                                           , string DB_Name
                                           , string DB_Login
                                           , string DB_Password)
        {
            // Only empty strings are rejected here. A null value passes and becomes an empty
            // string through the ?? fallbacks below. The password is not checked, so an empty one
            // is allowed.
            if (DB_IP == "" || DB_Name == "" || DB_Login == "")
            {
                this.ErrorMessage = "ExportExcelFileFromSQL():資料庫連接資訊(DB_IP/DB_Name/DB_Login)請先輸入完成。";
                return false;
            }
            if (DB_SQLCmd == "")
            {
                this.ErrorMessage = "ExportExcelFileFromSQL():資料庫查詢指令(DB_SQLCmd)請先輸入完成。";
                return false;
            }

            //連線資料庫
            SqlConnection con;
            try
            {                
                // The builder assembles the connection string from separate parts and quotes each
                // value as needed, so a semicolon inside the password cannot split the string into
                // extra keywords.
                SqlConnectionStringBuilder connBuilder = new SqlConnectionStringBuilder();
                connBuilder.DataSource = DB_IP ?? "";
                connBuilder.InitialCatalog = DB_Name ?? "";
                connBuilder.UserID = DB_Login ?? "";
                connBuilder.Password = DB_Password ?? "";
                string sConn = connBuilder.ConnectionString;
                con = new SqlConnection();
                con.ConnectionString = sConn;
                con.Open();
            }
            catch (Exception e)
            {
                this.ErrorMessage = "ExportExcelFileFromSQL():連線資料庫錯誤，" + e.Message;
                return false;
            }


            //執行SQL取得資料表
            DataSet ds = new DataSet();
            System.Data.SqlClient.SqlCommand sqlComd = new System.Data.SqlClient.SqlCommand();
            System.Data.SqlClient.SqlDataAdapter adapter = new System.Data.SqlClient.SqlDataAdapter();

            try
            {
                sqlComd.CommandText = DB_SQLCmd;
                sqlComd.Connection = con;
                adapter.SelectCommand = sqlComd;

                // The connection is already open, so Fill leaves it open. It adds one DataTable
                // for each result set the command returns.
                adapter.Fill(ds);

            }
            catch (Exception e)
            {

                this.ErrorMessage = "ExportExcelFileFromSQL():指令執行失敗，" + e.Message;
                return false;
            }
            finally
            {

                // Runs whether Fill succeeded or failed, so the connection is closed before either
                // the early return or the export below.
                adapter.Dispose();
                sqlComd.Dispose();
                con.Close();
                con.Dispose();
            }

            // Only the first result set is exported, and tables from later statements in the
            // command are ignored. The file is written after the database connection has already
            // been closed.
            return ExportExcelFile(ds.Tables[0], tmpExcelName, tmpSheetTitle);
        }

        /// <summary>
        /// 自訂提供給Class Libray使用/傳入資料來源為Table的ExportExcel (預設白底黑字)
        /// </summary>
        public bool ExportExcelFile(DataTable dt, string tmpExcelName, string tmpSheetTitle)
        {
            bool bResult = false;

            try
            {
                // Passes layout code 0 with an empty field name and key value. Any exception from
                // building or writing the file is caught and only its message is kept.
                _ExportExcelByLayout(dt, tmpExcelName, tmpSheetTitle, 0, "", "");

                bResult = true;
            }
            catch (Exception e)
            {
                this.ErrorMessage = e.Message;
            }
            return bResult;
        }

        /// <summary>
        /// 自訂提供給Class Libray使用/傳入資料來源為Table的ExportExcel (雙色般紋)
        /// </summary>
        public bool ExportExcelFileByDualColor(DataTable dt, string tmpExcelName, string tmpSheetTitle)
        {
            bool bResult = false;

            try
            {
                // Identical to ExportExcelFile except that it passes layout code 1.
                _ExportExcelByLayout(dt, tmpExcelName, tmpSheetTitle, 1, "", "");

                bResult = true;
            }
            catch (Exception e)
            {
                this.ErrorMessage = e.Message;
            }
            return bResult;
        }

        /// <summary>
        /// 自訂提供給Class Libray使用/傳入資料來源為Table的ExportExcel (記憶顏色)
        /// </summary>
        /// <param name="tmpFieldName">要記憶判斷的欄位</param>
        /// <param name="tmpKeyValue">記憶鍵值</param>
        public bool ExportExcelFileByMemoColor(DataTable dt, string tmpExcelName, string tmpSheetTitle, string tmpFieldName, string tmpKeyValue)
        {
            bool bResult = false;

            try
            {
                // Layout code 2 is the only one that forwards a field name and key value; the
                // other exporters pass empty strings.
                _ExportExcelByLayout(dt, tmpExcelName, tmpSheetTitle, 2, tmpFieldName, tmpKeyValue);

                bResult = true;
            }
            catch (Exception e)
            {
                this.ErrorMessage = e.Message;
            }
            return bResult;
        }


        /// <summary>
        /// 設定物件內文字資料的樣式(標題)
        /// </summary>        
        /// <returns>XSSFCellStyle物件</returns>
        private XSSFCellStyle GetTitleFormat(XSSFWorkbook wb)
        {
            // Each call adds a new style and a new font to the workbook, so one returned style
            // should be shared by all header cells.
            XSSFCellStyle tmpStyle = (XSSFCellStyle)wb.CreateCellStyle();
            tmpStyle.VerticalAlignment = VerticalAlignment.Center;
            tmpStyle.Alignment = HorizontalAlignment.Center;

            //儲存格字型
            XSSFFont tmpFont = (XSSFFont)wb.CreateFont();
            tmpFont.FontName = "微軟正黑體";
            tmpFont.FontHeightInPoints = 12.0;
            tmpFont.IsBold = true;
            tmpFont.Color = 9;  //色彩索引, 代表白色
            tmpStyle.SetFont(tmpFont);

            //儲存格底色
            tmpStyle.FillForegroundColor = 23; //色彩索引, 代表灰色
            // SolidForeground makes the foreground color fill the cell; without a fill pattern the
            // color set above is not shown.
            tmpStyle.FillPattern = FillPattern.SolidForeground;

            //儲存格外框
            tmpStyle.BorderBottom = BorderStyle.Thin;
            tmpStyle.BorderLeft = BorderStyle.Thin;
            tmpStyle.BorderRight = BorderStyle.Thin;
            tmpStyle.BorderTop = BorderStyle.Thin;

            return tmpStyle;
        }

        /// <summary>
        /// 設定物件內文字資料的樣式(Body)
        /// </summary>        
        /// <returns>XSSFCellStyle物件</returns>
        private XSSFCellStyle GetColumnFormat(XSSFWorkbook wb, short FillColor, short FontColor)
        {
            // Borders are set unconditionally, while the fill and font color depend on the two
            // arguments.
            XSSFCellStyle tmpStyle = (XSSFCellStyle)wb.CreateCellStyle();

            //儲存格外框
            tmpStyle.BorderBottom = BorderStyle.Thin;
            tmpStyle.BorderLeft = BorderStyle.Thin;
            tmpStyle.BorderRight = BorderStyle.Thin;
            tmpStyle.BorderTop = BorderStyle.Thin;

            //儲存格底色
            if (FillColor > 0)
            {
                // Reached only for a positive index. A value of 0 or less leaves the cell
                // unfilled, so FillColor 0 gives a bordered cell on the default background.
                tmpStyle.FillForegroundColor = FillColor;
                tmpStyle.FillPattern = FillPattern.SolidForeground;
            }

            //儲存格字型
            XSSFFont tmpFont = (XSSFFont)wb.CreateFont();
            tmpFont.FontName = "Segoe";
            tmpFont.FontHeightInPoints = 10.0;
            // A FontColor of 0 or less keeps the font's default color; only positive indexes are
            // applied.
            if (FontColor > 0)
            {
                tmpFont.Color = FontColor;
            }
            tmpStyle.SetFont(tmpFont);


            return tmpStyle;
        }

        private string GetSheetFormat(string sInput)
        {
            string sTmp = sInput;

            // Removes, rather than substitutes, eleven ASCII characters: those Excel rejects in
            // sheet names plus < > " and |, and also the full-width form of each. For example,
            // "A/B:C" becomes "ABC". A null input throws, because Replace is called on it.
            return sTmp.
                        Replace("<", "").
                        Replace(">", "").
                        Replace("*", "").
                        Replace("?", "").
                        Replace("\"", "").
                        Replace("|", "").
                        Replace(":", "").
                        Replace("/", "").
                        Replace("\\", "").
                        Replace("[", "").
                        Replace("]", "").
                        Replace("＜", "").
                        Replace("＞", "").
                        Replace("＊", "").
                        Replace("？", "").
                        Replace("＂", "").
                        Replace("｜", "").
                        Replace("：", "").
                        Replace("／", "").
                        Replace("＼", "").
                        Replace("［", "").
                        Replace("］", "");
        }
    }
}
