/*
 * Reads the auto-test time window from the ConfigData table of Examinee.mdb and, at login, claims
 * the next examinee not yet marked as auto-testing. Each method gets an already-open connection
 * from CommonFunction.GetDbConnection, runs its queries on it, and closes it in finally before the
 * using block disposes it. A missing config row falls back to a fixed four-digit default, so every
 * slot of the returned array is filled.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.OleDb;

using Dapper;

namespace MideVik
{
    public class AutoTestService
    {
        /// <summary>
        /// 取得考試開始及結束時間
        /// </summary>
        /// <returns></returns>
        public IEnumerable<string> GetExamTime()
        {
            // Slot 0 holds the end time and slot 1 holds the start time, so callers must read by
            // this index order.
            string[] retValue = new string[2];
            using (OleDbConnection conn = CommonFunction.GetDbConnection())
            {
                try
                {
                    //執行：讀取 AutoTestEndTime
                    string sSQL = "";
                    sSQL = "select ConfigValue from ConfigData where ConfigKey = 'AutoTestEndTime'";
                    // FirstOrDefault yields null both when no row has this key and when its
                    // ConfigValue is null; either case takes the default.
                    var v1 = conn.Query<string>(sql: sSQL).FirstOrDefault();
                    if (v1 == null)
                    {
                        retValue[0] = "2359";
                    }
                    else
                    {
                        retValue[0] = v1;
                    }

                    //執行：讀取 AutoTestStartTime
                    sSQL = "select ConfigValue from ConfigData where ConfigKey = 'AutoTestStartTime'";
                    var v2 = conn.Query<string>(sql: sSQL).FirstOrDefault();
                    if (v2 == null)
                    {
                        retValue[1] = "0900";
                    }
                    else
                    {
                        retValue[1] = v2;
                    }

                    return retValue;
                }
                catch (Exception ex)
                {
                    throw ex;
                }
                finally
                {
                    if (conn.State != ConnectionState.Closed)
                    {
                        conn.Close();
                    }
                }
            }
        }
        /// <summary>
        /// 取得登入資訊(身分證號碼、考試結束時間及開始時間)
        /// </summary>
        /// <returns></returns>
        public IEnumerable<string> GetLoginInfo()
        {
            // Slot 0 is the decrypted examinee ID, slot 1 the end time and slot 2 the start time.
            string[] retValue = new string[3];
            using (OleDbConnection conn = CommonFunction.GetDbConnection())
            {
                try
                {
                    //執行：更新並讀取考生帳號
                    string sSQL = "";
                    string v = "";
                    // Repeats until a conditional update claims a row. If another client claims
                    // the same examinee between the select and the update, Execute returns 0 and
                    // the loop selects the next unclaimed examinee.
                    while (v == "")
                    {
                        // A null IsAutoTesting counts as '0' through iif(IsNull(...)). Ordering by
                        // ExamNo and then SeatNo means the lowest exam number and seat is claimed
                        // first.
                        sSQL = "select ID from Examinee where iif(IsNull(IsAutoTesting), '0', IsAutoTesting) = '0' order by ExamNo, SeatNo";
                        // Throws when no unclaimed row remains, or when the first unclaimed row
                        // has a null ID.
                        if (conn.Query<string>(sql: sSQL).FirstOrDefault() == null)
                        {
                            //全部考生均進入自動測試，請檢查資料庫中考生的欄位 IsAutoTesting 是否有誤設成 "1"
                            throw new Exception("nodata(" + sSQL + ")");
                        }
                        v = conn.Query<string>(sql: sSQL).FirstOrDefault();

                        // Repeating the unclaimed test in the WHERE clause lets only one update
                        // turn this row from '0' to '1'.
                        sSQL = "update Examinee set IsAutoTesting = '1' where ID = @ID and iif(IsNull(IsAutoTesting), '0', IsAutoTesting) = '0'";
                        if (conn.Execute(sql: sSQL, param: new { ID = v }, transaction: null, commandTimeout: null, commandType: null) > 0)
                        {
                            // The ID column holds the encrypted form, and false selects
                            // decryption.
                            retValue[0] = CommonFunction.DoEnDecrypt(v, false);
                            break;
                        }
                        // Resetting to empty keeps the while condition true, so the loop tries
                        // again.
                        v = "";
                    }

                    //執行：讀取 AutoTestEndTime
                    sSQL = "select ConfigValue from ConfigData where ConfigKey = 'AutoTestEndTime'";
                    var v2 = conn.Query<string>(sql: sSQL).FirstOrDefault();
                    if (v2 == null)
                    {
                        retValue[1] = "2359";
                    }
                    else
                    {
                        retValue[1] = v2;
                    }

                    //執行：讀取 AutoTestStartTime
                    sSQL = "select ConfigValue from ConfigData where ConfigKey = 'AutoTestStartTime'";
                    var v3 = conn.Query<string>(sql: sSQL).FirstOrDefault();
                    if (v3 == null)
                    {
                        retValue[2] = "0900";
                    }
                    else
                    {
                        retValue[2] = v3;
                    }
                    
                    return retValue;
                }
                catch (Exception ex)
                {
                    throw ex;
                }
                finally
                {
                    if (conn.State != ConnectionState.Closed)
                    {
                        conn.Close();
                    }
                }
            }
        }
    }
}
