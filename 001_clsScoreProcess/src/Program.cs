/*
 * Runs one processing pass from the console: it opens the functions object, fetches the work list
 * and passes each key to Sys_DoWork. Sys_Close sits in finally, so log cleanup still runs after a
 * failure, whose message is printed.
 */
using clsScoreProcess;
using System;

namespace clsScoreProcess
{
    class Program
    {
        static void Main(string[] args)
        {

            clsFunctions myF = new clsFunctions();

            myF.Sys_Open();
            Console.WriteLine("Sys_Open()");

            try
            {
                // An empty key is skipped by Sys_DoWork, so this call does no work.
                myF.Sys_DoWork("");

                var WorkList = myF.Sys_GetWorkList();
                Console.WriteLine("Sys_GetWorkList().count = " + WorkList.Count.ToString());

                WorkList.ForEach(myF.Sys_DoWork);


            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
            }
            finally
            {
                myF.Sys_Close();
                Console.WriteLine("Sys_Close()");
            }

            Console.ReadLine();
        }
    }
}
