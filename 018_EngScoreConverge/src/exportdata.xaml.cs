/*
 * Shows a summary for one exam place and date, and saves the given rows to an .xls file. The
 * constructor copies each source row's English-named fields into exceldt under Chinese column
 * headings and puts the count strings into labels. The export button asks for a file name, renders
 * exceldt with ExportDataToExcel.RenderDataTableToExcel and writes the bytes to that file.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Data;
using System.Data.SqlClient;
using Excel = Microsoft.Office.Interop.Excel;
using System.IO;
using NPOI.HSSF.UserModel;
using NPOI.HSSF.Util;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NPOI.POIFS;
using NPOI.Util;
using NPOI.HPSF;
using NPOI.DDF;

namespace Eng_Score_Converge
{
    /// <summary>
    /// exportdata.xaml 的互動邏輯
    /// </summary>
    public partial class ExportData : Window
    {
        /// <summary>
        /// dt must contain every source column read below, such as Name and Score1, or the indexer
        /// throws while the window is being built.
        /// </summary>
        public ExportData(string userid, string examPlaceNo, string examPlaceName, string examDate, string NoPidcount, string NoApply, string nopay, string hasScore3, System.Data.DataTable dt)
        {
            InitializeComponent();
            // Columns added without a type are strings, and this order becomes the column order in
            // the exported sheet, since cells are placed by column ordinal.
            exceldt.Columns.Add("姓名");
            exceldt.Columns.Add("測驗一");
            exceldt.Columns.Add("錯誤一");
            exceldt.Columns.Add("測驗二");
            exceldt.Columns.Add("錯誤二");
            exceldt.Columns.Add("覆核成績");
            exceldt.Columns.Add("測驗日期");
            exceldt.Columns.Add("覆核錯誤率");
            exceldt.Columns.Add("輸入法");
            exceldt.Columns.Add("身分證統一編號");
            exceldt.Columns.Add("付款日期");
            exceldt.Columns.Add("是否已線上報名");
            exceldt.Columns.Add("是否已有成績");



            this.userid = userid;
            lab_ExamDate.Content = examDate;
            // An exam place named P with number 01 is shown as P(01).
            lab_ExamPlace.Content = examPlaceName + "(" + examPlaceNo + ")";
            NoPid.Content = NoPidcount;
            this.NoApply.Content = NoApply;
            NoPay.Content = nopay;
            this.hasScore3.Content = hasScore3;
            DataRow dr;
            // Exactly one exported row is made per source row, in the same order.
            foreach (DataRow item in dt.Rows)
            {
                 dr = exceldt.NewRow();
                dr["姓名"] = item["Name"];
                dr["測驗一"] = item["Score1"];
                dr["錯誤一"] = item["Errratio1"];
                dr["測驗二"] = item["Score2"];
                dr["錯誤二"] = item["Errratio2"];
                dr["覆核成績"] = item["Score3"];
                dr["測驗日期"] = item["DtExamdate"];
                dr["覆核錯誤率"] = item["ErrRatio3"];
                dr["輸入法"] = item["Examname"];
                dr["身分證統一編號"] = item["Personid"];
                dr["付款日期"] = item["Paydate"];
                dr["是否已線上報名"] = item["Isapply"];
                dr["是否已有成績"] = item["Hasscore3"];
                exceldt.Rows.Add(dr);
            }

        }

        private string userid;
        /// <summary>
        /// The field initializer runs before the constructor body, so the table already exists when
        /// the columns are added.
        /// </summary>
        DataTable exceldt = new DataTable();
        private void btn_export_Click(object sender, RoutedEventArgs e)
        {
            GoExportDataToExcel();
        }

        #region 未登打資料到excel
        private void GoExportDataToExcel()
        {
            Microsoft.Win32.SaveFileDialog dialog = new Microsoft.Win32.SaveFileDialog();
            dialog.DefaultExt = ".xls";
            // Both extensions are offered, but the content is always the binary .xls format, even
            // in a file saved as .xlsx.
            dialog.Filter = "Excel Files|*.xls;*.xlsx";


            bool? result = dialog.ShowDialog(); // Show save file dialog box
            bool res = false;
            // ShowDialog returns true only when the user confirms a file name. On cancel, res
            // stays false and the failure message below is shown.
            if (result == true)
            {
                try
                {
                    MemoryStream ms;
                    // ToArray copies the whole buffer no matter where the position is.
                    ms = ExportDataToExcel.RenderDataTableToExcel(exceldt) as MemoryStream;
                    // FileMode.Create overwrites an existing file. If the file is locked, for
                    // example open in Excel, the exception is caught below.
                    FileStream fs = new FileStream(dialog.FileName, FileMode.Create, FileAccess.Write);
                    byte[] data = ms.ToArray();
                    fs.Write(data, 0, data.Length);
                    fs.Flush();
                    fs.Close();

                    data = null;
                    fs.Close();
                    fs = null;
                    ms.Close();
                    ms = null;
                    res = true;
                }
                catch (Exception ex)
                {
                    res = false;
                    System.Windows.MessageBox.Show(ex.ToString());
                }

            }

            // This branch covers both a cancelled dialog and an exception during the write.
            if (res == false)
            {
                System.Windows.MessageBox.Show("匯出失敗！");
            }
            else
            {
                try
                {
                    System.Windows.MessageBox.Show("匯出完成！");
                }
                catch (Exception ex)
                {
                    System.Windows.MessageBox.Show(ex.ToString());
                }
            }
        }


        #endregion
    }
}
