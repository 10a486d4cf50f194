/*
 * Runs a score aggregation pass over a list of database work keys and logs each step. Sys_Open
 * must be called first, because it creates the log and sets the 30-day retention and 60-second
 * interval that the other methods read. Sys_GetWorkList refreshes the check log and then fetches
 * the to-do keys. Each key goes to Sys_DoWork, which skips blank keys and hands the rest to
 * DoWork. Failures are logged with an "x" prefix, and Sys_Close trims old log entries.
 */
using System;
using System.Collections.Generic;

using VelneTro;
using CalreNia;

namespace clsScoreProcess
{

    public class clsFunctions
    {
        private LOG myLog;
        private int mLogKeepDays;
        private int mWorkInterval;

        /// <summary>
        /// 系統初始化工作：建立 LOG 物件並設定工作參數
        /// </summary>
        public void Sys_Open()
        {
            //  製作 LOG 物件，並設定 LOG 保留 30 天的紀錄
            myLog = new LOG();
            mLogKeepDays = 30;
            mWorkInterval = 60; // 每 60 seconds run Sys_DoWork once.
            myLog.WriteLog("v Sys_Open() 完成");
        }

        /// <summary>
        /// 系統結束工作：重新整理LOG的檔案內容，移除超過 mLogKeepDays 天以前的紀錄
        /// </summary>
        public void Sys_Close()
        {
            if (myLog == null)
                return;


            //  Double Check, 必須清除 30 天前的 LOG 內容
            myLog.ClearLog(mLogKeepDays);

            myLog.WriteLog("v Sys_Close() 完成");
        }

        /// <summary>
        /// 取得裝置處理工作的間隔毫秒數
        /// </summary>
        /// <returns>裝置處理工作的間隔毫秒數</returns>
        public int Sys_GetWorkInterval()
        {
            // The interval is kept in seconds, so the default 60 gives 60000 milliseconds.
            return 1000 * mWorkInterval;   // 每 60 seconds run Sys_DoWork 執行一次
        }

        /// <summary>
        /// 取得這一次 Sys_DoWork 執行時的承辦工作辨識碼串列內容
        /// <para>例：
        ///   var WorkList = myF.Sys_GetWorkList();
        /// </para>
        /// </summary>
        public List<string> Sys_GetWorkList()
        {
            List<string> myWorkList = null;
            // A failed refresh is only logged, so the list is still fetched.
            DoCollectLog();

            try
            {
                myWorkList = CalreNia.DBFunctions.GetAggregationToDoList();
                // 此處取得的 List內容，必須逐一呼叫 Sys_DoWork 處理
            }
            catch (Exception ex)
            {
                myLog.WriteLogAndThrowException("x Sys_GetWorkList：" + ex.Message);
            }

            return myWorkList;
        }

        public void Sys_DoWork(string Key)
        {


            // Blank or whitespace keys are skipped; a null key throws here, outside the try.
            if (Key.Trim() == "")
            {
                //  Do None
            }
            else
            {
                try
                {
                    DoWork(Key);
                }
                catch (Exception ex)
                {
                    myLog.WriteLogAndThrowException("x Sys_DoWork(" + Key + ") 發生例外：" + ex.Message);
                }
            }
        }

        private void DoWork(string Key)
        {
            myLog.WriteLog("");
            myLog.WriteLog("v DoWork(開始處理 " + Key + ")");

            try
            {

                var Ary = Key.Split(',');
                // A key such as "A,B" is split on commas and only its first two parts are used; a
                // key with no comma throws IndexOutOfRangeException, which is logged below.
                CalreNia.DBFunctions.AggreateANSScore(Ary[0], Ary[1]);

            }
            catch (Exception ex)
            {


                myLog.WriteLog("  x DoWork(" + Key + ")：" + ex.Message);
                // Only the message is carried up, and Sys_DoWork adds the key to it.
                throw new Exception(ex.Message);
            }
        }

        private void DoCollectLog()
        {
            try
            {
                CalreNia.DBFunctions.RefreshCheckLog();
            }
            catch (Exception ex)
            {
                myLog.WriteLog("  x RefreshCheckLog()：" + ex.Message);
            }
        }
    }
}
