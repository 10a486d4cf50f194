/*
 * Builds connection objects without opening them: one for a local SQL Server database and one for
 * an Excel workbook read through the ACE OLE DB provider. If building the object throws, the error
 * is shown in a message box and null is returned, so callers must check for null and open the
 * connection themselves.
 */
using System;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Windows;
namespace Eng_Score_Converge
{
    class DbCommon
    {
        #region SQL Server連線
        //單機
        public static SqlConnection GetDbCon()
        {
            try
            {
                // Uses the default local instance and the Windows account of the running user.
                string sqlstring = "Data Source=(local); Initial Catalog=TQCexamonline; Integrated Security=True";  //單機
                SqlConnection cn = new SqlConnection(sqlstring);
                return cn;
            }
            catch (Exception e)
            {
                MessageBox.Show(e.ToString());
                return null;
            }
        }
        #endregion
        #region Excel上傳資料連線
        public static System.Data.OleDb.OleDbConnection GetExcelOrAccessCon(string filepath, string hdr, string imex)
        {
            try
            {
                // The file path goes inside single quotes. The hdr and imex values are inserted as
                // given into Extended Properties, where HDR controls whether the first row is read
                // as column names.
                string cnstring = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source='" + filepath + "';Extended Properties='Excel 12.0 Xml;HDR="+hdr+";IMEX="+imex+";'";
                OleDbConnection cn = new OleDbConnection(cnstring);
                return cn;
            }
            catch (Exception e)
            {
                MessageBox.Show(e.ToString());
                return null;
            }

        }
        #endregion
    }
}
