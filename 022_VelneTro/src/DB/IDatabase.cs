using System;
using System.Data;

namespace VelneTro.DB
{
  public interface IDatabase
  {
    object objConn { get; }

    string sConnectionString { get; set; }
    string sLastError { get; set; }
    int mCmdTimeout { get; set; }

    /// <summary>
    /// 設定資料庫連線
    /// </summary>
    void SetConnection();

    /// <summary>
    /// 關閉資料庫的連線
    /// </summary>
    void CloseConnection();

    /// <summary>
    /// 執行一無傳回值的SQL命令
    /// </summary>
    /// <param name="strSQL">SQL命令</param>
    /// <param name="AffectedRows">影響筆數</param>
    void ExecSQL(string strSQL, out Int32 AffectedRows);

    /// <summary>
    /// 執行傳回結果集的SQL命令
    /// </summary>
    /// <param name="strSQL">SQL命令</param>
    /// <param name="AffectedRows">影響筆數</param>
    /// <param name="ReturnData">回傳結果集的DataTable</param>
    void ExecSQL(string strSQL, out Int32 AffectedRows, out DataTable ReturnData);

    /// <summary>
    /// 執行傳回結果集的SQL命令
    /// </summary>
    /// <param name="strSQL">SQL命令</param>
    /// <param name="AffectedRows">影響筆數</param>
    /// <param name="ReturnData">回傳結果集的DataRowCollection</param>
    void ExecSQL(string strSQL, out Int32 AffectedRows, out DataRowCollection ReturnData);

	/// <summary>
    /// 執行傳回結果集的SQL命令
    /// </summary>
    /// <param name="strSQL">SQL命令</param>
    /// <param name="AffectedRows">影響筆數</param>
    /// <param name="ReturnData">回傳結果集的第一筆DataRow</param>	
    void ExecSQL(string strSQL, out Int32 AffectedRows, out DataRow ReturnData);
  }
}
