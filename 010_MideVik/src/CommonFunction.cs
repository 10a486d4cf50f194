/*
 * Holds shared helpers: a cipher object used for all ID, name and card encryption, and two
 * factories that return connections that are already open and that the caller must dispose.
 */
using System;
using System.Data.OleDb;
using System.IO;

namespace MideVik
{
    /// <summary>
    /// 保存一般常用的方法
    /// </summary>
    public class CommonFunction
    {
        /// <summary>
        /// 共用加/解密物件
        /// </summary>
        private static Encryption.InitEncrypt _enDecrypt;

        /// <summary>
        /// 加/解密
        /// </summary>
        /// <param name="sInput">輸入值</param>
        /// <param name="bEnCrypt">bEnCrypt：1= 加密 0= 解密</param>
        /// <returns></returns>
        public static string DoEnDecrypt(string sInput, bool bEnCrypt)
        {
            // Created on the first call and then reused by every later call, because the field is
            // static.
            if (_enDecrypt == null)
            {
                _enDecrypt = new Encryption.InitEncrypt();
            }

            return _enDecrypt.Crypto(sInput, bEnCrypt);
        }
        /// <summary>
        /// 取得 Connection 物件
        /// </summary>
        /// <returns></returns>
        public static OleDbConnection GetDbConnection()
        {
            // A trailing backslash is added so the file name can be appended directly, e.g.
            // C:\X\DATA becomes C:\X\DATA\Examinee.mdb.
            var DataFolder = ObraBex.Common.GetExamSetting("ExamMang", "DataFolder", @"C:\ExamMang.belvifen\DATA\");
            if (DataFolder.EndsWith(@"\") == false)
                DataFolder = DataFolder + @"\";

            // Checked before opening, so a missing file gives this message instead of a provider
            // error.
            if (System.IO.File.Exists(DataFolder + @"Examinee.mdb") == false)
                throw new Exception("Examinee.mdb cannot be found.");

            OleDbConnection conn = new OleDbConnection(@"Provider=Microsoft.Jet.Oledb.4.0;Data Source=" + DataFolder + @"Examinee.mdb" + ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD");
            conn.Open();
            return conn;
        }
        /// <summary>
        /// 取得 Connection 物件
        /// </summary>
        /// <param name="sAccess"></param>
        /// <param name="sPassword"></param>
        /// <returns></returns>
        public static OleDbConnection GetDbConnection(string sAccess, string sPassword)
        {
            // This overload does no existence check; the callers in ExamDataService check for the
            // file, or create it, before calling.
            OleDbConnection conn = new OleDbConnection(@"Provider=Microsoft.Jet.Oledb.4.0;Data Source=" + sAccess + ";Jet OLEDB:Database Password=" + sPassword);
            conn.Open();
            return conn;
        }
    }
}
