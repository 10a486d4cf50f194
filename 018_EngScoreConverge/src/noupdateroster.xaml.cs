/*
 * Lets an operator at one exam place list and export application records. The two buttons switch
 * dataGrid1 between unpaid records and the export action, and each disables itself while enabling
 * the other. Export runs a stored procedure for the current userid and saves the result through
 * Excel automation. Only after a successful save does it run a second procedure for the same user.
 * All database access uses the configured connection string after decrypting it with Crypt.
 * Closing the window ends the whole application.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using Excel = Microsoft.Office.Interop.Excel;
using System.ComponentModel;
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
    /// NoUpdateRoster.xaml 的互動邏輯
    /// </summary>
    public partial class NoUpdateRoster : Window
    {
        /// <summary>
        /// The "sqlstring" entry in the configuration holds Base64 DES text made by Crypt.Encrypt,
        /// not a plain connection string.
        /// </summary>
        Crypt c = new Crypt();
        public NoUpdateRoster(string userid, string examPlaceNo, string examPlaceName, string examDate, string examNo)
        {
            InitializeComponent();
            this.userid = userid;
            lab_ExamDate.Content = examDate;
            lab_ExamPlace.Content = examPlaceName + "(" + examPlaceNo + ")";
            lab_ExamNo.Content = examNo;
        }

        private string userid;

        private void btn_NoData_Click(object sender, RoutedEventArgs e)
        {
            btn_NoData.IsEnabled = false;
            btn_NoPay.IsEnabled = true;
            GoExportDataToExcel();
        }
        private void NoApply()
        {
            SqlConnection cn = new SqlConnection(c.Decrypt(ConfigurationManager.ConnectionStrings["sqlstring"].ToString()));
            SqlCommand command = new SqlCommand("SELECT * FROM KeyinApply WHERE IsApply='false'", cn);
            SqlDataAdapter da = new SqlDataAdapter(command);
            DataTable dt = new DataTable();
            // Fill opens the closed connection itself and closes it again afterwards.
            da.Fill(dt);
            this.dataGrid1.DataContext = dt;
        }

        private void btn_NoPay_Click(object sender, RoutedEventArgs e)
        {
            btn_NoData.IsEnabled = true;
            btn_NoPay.IsEnabled = false;
            // Nothing here catches errors, so a bad connection string or a query failure
            // propagates out of the click handler.
            SqlConnection cn = new SqlConnection(c.Decrypt(ConfigurationManager.ConnectionStrings["sqlstring"].ToString()));
            SqlCommand command = new SqlCommand("SELECT * FROM KeyinApply WHERE paystatus='0'", cn);
            SqlDataAdapter da = new SqlDataAdapter(command);
            DataTable dt = new DataTable();
            da.Fill(dt);
            this.dataGrid1.DataContext = dt;
        }

        #region 離開時關閉應用程式
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Ends the application with exit code 0 even if other windows are still open.
            Application.Current.Shutdown(0);
        }
        #endregion

        #region 未登打資料到excel
        private void GoExportDataToExcel()
        {
            SqlConnection cn = new SqlConnection(c.Decrypt(ConfigurationManager.ConnectionStrings["sqlstring"].ToString()));
            SqlCommand cmd = new SqlCommand("sp_ExportKeyinApplyNotYetUpdate", cn);
            //定義Command物件
            cmd.CommandType = CommandType.StoredProcedure;
            // A userid longer than 20 characters is cut to 20 when sent.
            cmd.Parameters.Add("@userid", SqlDbType.NVarChar, 20).Value = userid;

            SqlDataAdapter adt = new SqlDataAdapter(cmd);
            // The table name becomes the worksheet name in ExportDataTableToExcel.
            DataTable dt = new DataTable("問題名單");
            adt.Fill(dt);


            Microsoft.Win32.SaveFileDialog dialog = new Microsoft.Win32.SaveFileDialog();
            dialog.DefaultExt = ".xls";
            dialog.Filter = "Excel Files|*.xls;*.xlsx";


            bool? result = dialog.ShowDialog(); // Show save file dialog box
            bool res = false;
            if (result == true)
            {
                // Returns false after showing the error if Excel automation fails at any step.
                res = ExportDataToExcel.ExportDataTableToExcel(dt, dialog.FileName);
            }

            if (res == false)
            {
                System.Windows.MessageBox.Show("匯出失敗！");
            }
            else
            {
                try
                {
                    // The same command object is reused, so @userid is still in Parameters and the
                    // second procedure receives the same user. It runs only after the save
                    // succeeded.
                    cmd.CommandText = "sp_DeleteApplyTempByUserID";
                    cmd.CommandType = CommandType.StoredProcedure;
                    // Unlike Fill, ExecuteNonQuery needs a connection that is already open. The
                    // finally block closes it whether the procedure succeeds or throws.
                    cn.Open();
                    cmd.ExecuteNonQuery();
                    System.Windows.MessageBox.Show("匯出完成！");
                }
                catch (Exception ex)
                {
                    System.Windows.MessageBox.Show(ex.ToString());
                }
                finally
                {
                    cn.Close();
                }
            }
        }
        #endregion

        private void btn_export_Click(object sender, RoutedEventArgs e)
        {

        }
    }
}
