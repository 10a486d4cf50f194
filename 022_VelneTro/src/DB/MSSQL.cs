/*
 * Implements the same IDatabase contract over a SqlConnection: SetConnection opens the connection,
 * the ExecSQL overloads run SQL text, and CloseConnection closes and disposes it. The non-query
 * overload retries a statement up to three times while it reports zero rows, pausing a second
 * after each failure. The query overloads share GetDataTable and do not retry. Errors go into
 * sLastError instead of being thrown, except when opening the connection.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace VelneTro.DB
{
  internal class MSSQL : IDatabase
  {
    private SqlConnection _objConn = null;
    private string _sLastError = "";
    private int _mCmdTimeout = 180;
    private string _sConnectionString = "";
    public object objConn { get { return _objConn; } }

    public string sConnectionString { get { return _sConnectionString; } set { _sConnectionString = value; } }

    public string sLastError { get { return _sLastError; } set { _sLastError = value; } }

    public int mCmdTimeout { get { return _mCmdTimeout; } set { _mCmdTimeout = value; } }

    public MSSQL()
    {
    }

    /// <summary>
    /// 設定資料庫連線
    /// </summary>
    public void SetConnection() 
    {
      if ((_objConn != null) && (_objConn.State != ConnectionState.Closed))
      {
        CloseConnection();
      }      

      try
      {
        _sConnectionString = sConnectionString;
        _objConn = new SqlConnection(sConnectionString);

        // A failed Open is rethrown as a new Exception that carries a fixed prefix and the
        // original message text.
        _objConn.Open();        
      }
      catch (Exception ex)
      {
        throw new Exception("無法連線資料庫：" + ex.Message);
      }
    }

    /// <summary>
    /// 關閉資料庫的連線
    /// </summary>
    public void CloseConnection()
    {
      try
      {
        if ((_objConn != null) && (_objConn.State != ConnectionState.Closed))
        {
          _objConn.Close();
          _objConn.Dispose();
        }
      }
      catch
      {
      }
    }

    /// <summary>
    /// 執行一無傳回值的SQL命令
    /// </summary>
    /// <param name="strSQL">SQL命令</param>
    /// <param name="AffectedRows">影響筆數</param>
    public void ExecSQL(string strSQL, out Int32 AffectedRows)
    {
      int intRecord = 0;
      int retry = 0;

      try
      {
        // The loop ends on the first nonzero count or after three attempts. A statement that
        // succeeds but matches no rows also returns 0, so it is executed three times. Example: a
        // failure, a second failure, then 2 rows gives AffectedRows 2, with sLastError still
        // holding the second failure.
        while ((intRecord == 0) && (retry < 3))
        {
          SqlCommand objCommand = new SqlCommand(strSQL, this._objConn);
          objCommand.CommandTimeout = _mCmdTimeout;

          try
          {
            intRecord = objCommand.ExecuteNonQuery();
          }
          catch (Exception ex)
          {
            _sLastError = "x ExecSQL：[ " + strSQL + "  ] " + ex.Message;
            // The pause also follows the third failure, so a statement that keeps failing costs
            // about three extra seconds.
            System.Threading.Thread.Sleep(1000);
          }
          finally
          {
            retry += 1;
            objCommand.Dispose();
          }
        }
      }
      catch (Exception ex)
      {
        // Reached only by errors outside the per-attempt try, such as a CommandTimeout value the
        // command rejects.
        _sLastError = "x ExecSQL：[ " + strSQL + "  ] " + ex.Message;
      }

      AffectedRows = intRecord;
    }

    /// <summary>
    /// 執行傳回結果集的SQL命令
    /// </summary>
    /// <param name="strSQL">SQL命令</param>
    /// <param name="AffectedRows">影響筆數</param>
    /// <param name="ReturnData">回傳結果集的DataTable</param>
    public void ExecSQL(string strSQL, out Int32 AffectedRows, out DataTable ReturnData)
    {
      ReturnData = GetDataTable(strSQL);
      // Counts the rows returned, not the rows changed; a failed query gives an empty table and 0.
      AffectedRows = ReturnData.Rows.Count;
    }

    /// <summary>
    /// 執行傳回結果集的SQL命令
    /// </summary>
    /// <param name="strSQL">SQL命令</param>
    /// <param name="AffectedRows">影響筆數</param>
    /// <param name="ReturnData">回傳結果集的DataRowCollection</param>
    public void ExecSQL(string strSQL, out Int32 AffectedRows, out DataRowCollection ReturnData)
    {
      ReturnData = GetDataTable(strSQL).Rows;
      AffectedRows = ReturnData.Count;
    }

	/// <summary>
    /// 執行傳回結果集的SQL命令
    /// </summary>
    /// <param name="strSQL">SQL命令</param>
    /// <param name="AffectedRows">影響筆數</param>
    /// <param name="ReturnData">回傳結果集的第一筆DataRow</param>
    public void ExecSQL(string strSQL, out Int32 AffectedRows, out DataRow ReturnData)
    {
      Int32 intRecord = 0;
      DataRowCollection drc = GetDataTable(strSQL).Rows;
      ReturnData = null;
      // Returns at most one row: AffectedRows is 1 whenever any row exists, else 0 with ReturnData
      // null.
      if ((drc != null) && (drc.Count > 0))
      {
        ReturnData = drc[0];
        intRecord = 1;
      }
      AffectedRows = intRecord;
    }

    #region Private Function

    /// <summary>
    /// 執行SQL命令
    /// </summary>
    /// <param name="strSQL">SQL命令</param>
    /// <returns>傳回影響結果集</returns>
    private DataTable GetDataTable(string strSQL)
    {
      SqlCommand objCommand = new SqlCommand();
      SqlDataAdapter objDataAdapter = new SqlDataAdapter();
      DataTable objData = new DataTable();

      try
      {
        objCommand.CommandTimeout = _mCmdTimeout;
        objCommand.CommandText = strSQL;
        objCommand.Connection = this._objConn;
        objDataAdapter.SelectCommand = objCommand;

        // Fill opens a closed connection for the call and closes it afterwards; on error a table
        // is still returned and the error text goes to sLastError.
        objDataAdapter.Fill(objData);
      }
      catch (Exception ex)
      {
        _sLastError = "x GetDataTable：[ " + strSQL + "  ] " + ex.Message;
      }
      finally
      {
        objDataAdapter.Dispose();
        objCommand.Dispose();
      }

      return objData;
    }
  #endregion
}
}
