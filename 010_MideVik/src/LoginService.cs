/*
 * Handles examinee login against Examinee.mdb. It checks a config flag that gates logins, looks up
 * examinee rows for a login ID, records status changes as the client moves through the exam, and
 * reads a worker password. Encrypted columns are decoded with CommonFunction.DoEnDecrypt.
 * ClientStatus always encrypts the incoming ID before matching, while Logon does so only when
 * mTestVersion is 1. Each method opens its own connection and closes it in finally. ClientStatus
 * is called repeatedly with different status codes, and its login code acts differently on the
 * first and later logins of the same examinee.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.OleDb;

using Dapper;

using ObraBex;
using ObraBex.Model;
using ObraBex.Filter;

using System.Web.Script.Serialization;

namespace MideVik
{
    public class LoginService
    {
        /// <summary>
        /// 登入系統，會回傳使用者資料
        /// </summary>
        /// <param name="oInputFilter"></param>
        /// <returns></returns>
        public object Logon(object oInputFilter)
        {
            //參數：
            var filter = new JavaScriptSerializer { MaxJsonLength = Int32.MaxValue }.Deserialize<LoginFilter>(oInputFilter.ToString());


            List<Examinee> aCSFEXAMINEE = null;
            using (OleDbConnection conn = CommonFunction.GetDbConnection())
            {
                try
                {
                    //每次登入產生新PID
                    string guid = Guid.NewGuid().ToString();

                    // The new GUID is put into the select as a literal PID column, so every call
                    // returns a fresh PID with the rows; it is not written to the table.
                    string sSQL = "select EXAMPLCNO, EXAMPLCNAME, ExamNo, ItemNo, ItemName, ItemClassName,SUBNAME, SubjectName, APName, EXAMCLASSNAME, ClassroomNo, ClassroomName, classname,SeatNo, ID, NAME, ExamDate, DIRADD, FileRouteAdd, Model, CourseNum, SkillNum, CourseDis, SkillDis, bgntime, endtime, Coursetime, SkillTime, CARDID, CARDPASS,Remark1, Remark2, Remark3, Remark4, Remark5, Remark6, Remark7, Remark8, Remark9,AutoScore, SkillAutoScore, SOURCEDATA, SubjectNo, studentid, CEntryName,PASSWORD, CourseSPENDTIME, SPENDTIME, ISABSET, PCNAME,'" + guid + "' as PID, LoginTime from Examinee where ";
                    string sID;
                    // With version 1 the stored ID is ciphertext, so the login ID is uppercased
                    // and then encrypted. For example, "a123" and "A123" both encrypt "A123",
                    // which makes login case-insensitive. Other versions match the uppercased
                    // plain ID. Both branches use the same WHERE clause.
                    if (filter.mTestVersion == 1)
                    {
                        sSQL = sSQL + "ID =@ID";
                        sID = CommonFunction.DoEnDecrypt(filter.sLoginID.ToUpper(), true);
                    }
                    else
                    {
                        sSQL = sSQL + "ID =@ID";
                        sID = filter.sLoginID.ToUpper();
                    }

                    //取得 Query 物件
                    aCSFEXAMINEE = conn.Query<Examinee>(sql: sSQL, param: new { ID = sID ?? "" }).ToList();

                    // Columns are decrypted only for version 1; other versions return the raw
                    // column values.
                    if (aCSFEXAMINEE != null && filter.mTestVersion == 1)
                    {
                        // ID is restored from the typed login ID rather than decrypted, since that
                        // is the value that was encrypted for the match. The ciphertexts are kept
                        // in ID_ENC and NAME_ENC, and the card fields and SOURCEDATA are decrypted
                        // in place.
                        foreach (Examinee o in aCSFEXAMINEE)
                        {
                            //取得密文
                            o.ID_ENC = o.ID;
                            //取得明文
                            o.ID = filter.sLoginID.ToUpper();

                            //取得密文
                            o.NAME_ENC = o.NAME;
                            //取得明文
                            o.NAME = CommonFunction.DoEnDecrypt(o.NAME, false);

                            o.CARDID = CommonFunction.DoEnDecrypt(o.CARDID, false);
                            o.CARDPASS = CommonFunction.DoEnDecrypt(o.CARDPASS, false);
                            o.SOURCEDATA = CommonFunction.DoEnDecrypt(o.SOURCEDATA, false);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Only the inner message is kept, prefixed with "Logon():".
                    throw new Exception("Logon():" + ex.Message);
                }
                finally
                {
                    if (conn.State != ConnectionState.Closed)
                    {
                        conn.Close();
                    }
                }
            }
            // An empty list means no examinee matched.
            return aCSFEXAMINEE;
        }
        /// <summary>
        /// 檢測是否允許登入
        /// </summary>
        /// <returns></returns>
        public bool LoginAvailable()
        {
            // Stays false if anything throws, so a query failure or missing table blocks login.
            bool bLoginAvailable = false;
            using (OleDbConnection conn = CommonFunction.GetDbConnection())
            {
                try
                {
                    //檢測標記，1：可以登入 0：不可登入。但如果標記不存在則允許登入。
                    string sSQL = "select ConfigValue from ConfigData where ConfigKey = 'M_LoginAvailable'";
                    // No config row at all allows login.
                    if (conn.Query(sql: sSQL).Count() == 0)
                    {
                        bLoginAvailable = true;
                    }
                    else
                    {
                        // Login is allowed when any row for the key has the value '1'; any other
                        // value, such as '0', blocks it.
                        sSQL = "select ConfigValue from ConfigData where ConfigKey = 'M_LoginAvailable' and ConfigValue='1'";
                        if (conn.Query(sql: sSQL).Count() > 0)
                        {
                            bLoginAvailable = true;
                        }
                    }
                }
                catch
                {
                    //資料表中沒有此列
                }
                finally
                {
                    if (conn.State != ConnectionState.Closed)
                    {
                        conn.Close();
                    }
                }
            }
            return bLoginAvailable;
        }
        /// <summary>
        /// 更新應考人狀態
        /// </summary>
        /// <param name="oInputFilter"></param>
        public void ClientStatus(object oInputFilter)
        {
            //參數：
            var filter = new JavaScriptSerializer { MaxJsonLength = Int32.MaxValue }.Deserialize<ClientStatusFilter>(oInputFilter.ToString());

            //指定當下時間
            string sNow = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff");

            using (OleDbConnection conn = CommonFunction.GetDbConnection())
            {
                try
                {
                    string sSQL = "";
                    object[] aParams = null;
                    // Case 0 and any code not listed leave sSQL empty, so no update runs.
                    switch (filter.ClientStatus)
                    {
                        case 0:
                            break;
                        case 1:
                            //登入,ClientStatus=9 的比對
                            int iUpdateCount = 0;
                            // On the first login only, rows whose LoginTime is null or empty are
                            // updated, which records the first login time. The status code is an
                            // int, so concatenating it into the SQL is direct; sNow goes in as a
                            // quoted literal.
                            sSQL = "update Examinee set ISExaming=1, PCNAME=?,ISABSET='1',LoginTime='" + sNow + "',ClientStatus=" + filter.ClientStatus.ToString() + " where EXAMNO=? and id=? and (LoginTime is null or LoginTime='')";
                            // The ? placeholders are positional, so the array order must follow
                            // the SQL: PCNAME, EXAMNO, then the encrypted id.
                            aParams = new object[] { filter.PCName, filter.EXAMNO, CommonFunction.DoEnDecrypt(filter.ID, true) };
                            OleDbCommand cmd = new OleDbCommand(sSQL, conn);
                            AddParameters(cmd, aParams);
                            try
                            {
                                iUpdateCount = cmd.ExecuteNonQuery();
                            }
                            catch (Exception exc)
                            {
                                throw new Exception("Examinee.mdb cannot update [Examinee]:" + sSQL + " : " + exc.Message);
                            }
                            finally
                            {
                                cmd.Dispose();
                                // Clearing sSQL here means a successful first-login update skips
                                // the shared execution block below.
                                sSQL = "";
                            }

                            // Zero rows means LoginTime was already set, or no examinee matched.
                            // The second statement then overwrites LoginTime and sets
                            // IsSecondLogin='1', and the shared block below runs it.
                            if (iUpdateCount == 0)
                            {
                                sSQL = "update Examinee set ISExaming=1, PCNAME=?,ISABSET='1',LoginTime='" + sNow + "',ClientStatus=" + filter.ClientStatus.ToString() + ",IsSecondLogin='1' where EXAMNO=? and id=?";
                                aParams = new object[] { filter.PCName, filter.EXAMNO, CommonFunction.DoEnDecrypt(filter.ID, true) };
                            }

                            break;
                        case 2:
                            //考試中
                            sSQL = "update Examinee set ISExaming=1, PCNAME=?,ISABSET='1',ClientStatus=" + filter.ClientStatus.ToString() + " where EXAMNO=? and id=?";
                            // Marks the examinee as in the exam and refreshes PCNAME without
                            // touching LoginTime.
                            aParams = new object[] { filter.PCName, filter.EXAMNO, CommonFunction.DoEnDecrypt(filter.ID, true) };
                            break;
                        case 3:
                            //操作考試中時間
                            sSQL = "update Examinee set SPENDTIME=?,ClientStatus=" + filter.ClientStatus.ToString() + " where EXAMNO=? and id=?";
                            // Cases 3 and 5 both take filter.SPENDTIME; case 3 writes SPENDTIME
                            // and case 5 writes CourseSPENDTIME.
                            aParams = new object[] { filter.SPENDTIME, filter.EXAMNO, CommonFunction.DoEnDecrypt(filter.ID, true) };
                            break;
                        case 4:
                            //自動交卷
                            sSQL = "update Examinee set ClientStatus=" + filter.ClientStatus.ToString() + " where EXAMNO=? and id=?";
                            // Only the status code changes here.
                            aParams = new object[] { filter.EXAMNO, CommonFunction.DoEnDecrypt(filter.ID, true) };
                            break;
                        case 5:
                            //筆試考試中時間
                            sSQL = "update Examinee set CourseSPENDTIME=?,ClientStatus=" + filter.ClientStatus.ToString() + " where EXAMNO=? and id=?";
                            aParams = new object[] { filter.SPENDTIME, filter.EXAMNO, CommonFunction.DoEnDecrypt(filter.ID, true) };
                            break;
                        case 9:
                            //交卷
                            sSQL = "update Examinee set ISExaming=0, LogoutTime='" + sNow + "',ClientStatus=" + filter.ClientStatus.ToString() + ",ISExistsAggregation='' where EXAMNO=? and id=?";
                            // Case 9 clears ISExaming, stamps LogoutTime and empties
                            // ISExistsAggregation.
                            aParams = new object[] { filter.EXAMNO, CommonFunction.DoEnDecrypt(filter.ID, true) };
                            break;
                    }

                    // Runs the statement chosen by the switch, including the repeat-login update
                    // prepared in case 1.
                    if (sSQL != "")
                    {
                        //變更
                        OleDbCommand cmd = new OleDbCommand(sSQL, conn);
                        AddParameters(cmd, aParams);
                        try
                        {
                            cmd.ExecuteNonQuery();
                        }
                        catch (Exception exc)
                        {
                            throw new Exception("Examinee.mdb cannot update [Examinee]:" + exc.Message);
                        }
                        finally
                        {
                            cmd.Dispose();
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Inner failures reach the caller with two prefixes, e.g.
                    // "ClientStatus():Examinee.mdb cannot update [Examinee]:...".
                    throw new Exception("ClientStatus():" + ex.Message);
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
        /// 依序加入查詢參數
        /// </summary>
        /// <param name="cmd"></param>
        /// <param name="aValues"></param>
        private static void AddParameters(OleDbCommand cmd, object[] aValues)
        {
            // A null array adds no parameters.
            if (aValues == null)
                return;

            foreach (object oValue in aValues)
            {
                // OLE DB binds parameters by position and ignores the "?" name. A null value is
                // sent as an empty string, so the column gets "" rather than NULL.
                cmd.Parameters.AddWithValue("?", oValue ?? "");
            }
        }
        /// <summary>
        /// 取得考試員密碼
        /// </summary>
        /// <returns></returns>
        public string GetExamWorkerPWD()
        {
            String sPWD = "";
            using (OleDbConnection conn = CommonFunction.GetDbConnection())
            {
                try
                {
                    // No ORDER BY, so the value comes from whichever row Jet returns first.
                    string sSQL = "select top 1 CARDPASS from Examinee";
                    dynamic dPWD = conn.Query(sql: sSQL).FirstOrDefault();

                    if (dPWD != null)
                    {
                        var rowdata = dPWD as IDictionary<string, object>;
                        // Takes the first column of the dynamic row, which is the only one here
                        // (CARDPASS); a null value becomes "".
                        String sVal = (String)rowdata.Keys.Select(n => (rowdata[n] == null) ? "" : rowdata[n].ToString()).ToArray()[0];
                        // An empty value is returned as "" without being decrypted.
                        if (sVal != "")
                        {
                            sPWD = CommonFunction.DoEnDecrypt(sVal, false);
                        }
                    }
                }
                catch
                {
                }
                finally
                {
                    if (conn.State != ConnectionState.Closed)
                    {
                        conn.Close();
                    }
                }
            }
            // No rows or any exception also gives "".
            return sPWD;
        }
    }
}
