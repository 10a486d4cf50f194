/*
 * Runs a scoring routine from a DLL chosen at run time and logs the result in a file beside the
 * executable. Main checks the arguments and that the DLL exists, loads it by path, creates its
 * clsGetScore class through reflection and calls ClearScore or GetFinalScore on it with the third
 * argument as the only parameter.
 */
using System;
using System.IO;
using System.Text;
using System.Reflection;

namespace QuavaLio
{
    class Program
    {
        static void Main(string[] args)
        {
            string str_LogFile = System.AppDomain.CurrentDomain.BaseDirectory + "AutoScoreGetResultScore.log";

            // 參數低於三個，則錯誤結束，數組元素含義如下：
            // [0]：程序集名，同時為命名空間名，類名固定為clsGetScore；
            // [1]：內容為”ClearScore 或 GetFinalScore”，預定義的評量成績函數名；
            // [2]：內容為傳入函數的參數，使用Json格式的執行參數文件名(比如：d:\hr2012\exe\runpara\20120217090437.para)；
            if (args.Length == 0 || args.Length < 3)
            {
                File.AppendAllText(str_LogFile, "QuavaLio.exe(): 傳入參數錯誤", Encoding.Default);

                Environment.Exit(0);
            }

            string memAssembledllName = args[0];
            // 檢查memAssembledllName 這個 dll 是否有存在
            string str_needDll = AppDomain.CurrentDomain.BaseDirectory + @"\" + memAssembledllName + ".dll";
            if (!File.Exists(str_needDll))
            {
                File.AppendAllText(str_LogFile, "QuavaLio.exe(): 遺失 " + str_needDll, Encoding.Default);

                Environment.Exit(0);
            }

            try
            {
                // 動態載入、建立 class
                Type clsGetScore = Assembly.LoadFile(AppDomain.CurrentDomain.BaseDirectory + @"\" + memAssembledllName + ".dll")
                                .GetType(memAssembledllName + ".clsGetScore");

                // If GetType found no such class it returns null, so this throws and the catch
                // logs a failure; the class also needs a public parameterless constructor.
                object memObj = Activator.CreateInstance(clsGetScore);

                // 呼叫 class 內 method
                switch (args[1].ToLower())
                {
                    // 清除評量資料
                    case "clearscore":
                        // The method is bound by name at run time, so it must be a public instance
                        // method that takes one argument able to accept the string; an exception
                        // thrown inside it arrives wrapped in TargetInvocationException.
                        clsGetScore.InvokeMember("ClearScore",
                            BindingFlags.Instance | BindingFlags.Public | BindingFlags.InvokeMethod, null,
                            memObj, new object[] { args[2] });

                        break;

                    // 取得評量成績
                    case "getfinalscore":
                        clsGetScore.InvokeMember("GetFinalScore",
                            BindingFlags.Instance | BindingFlags.Public | BindingFlags.InvokeMethod, null,
                            memObj, new object[] { args[2] });

                        break;
                }

                // An unrecognised second argument matches no case, calls nothing, and is still
                // logged as OK.
                File.AppendAllText(str_LogFile, "QuavaLio.exe(): " + args[0] + ".clsGetScore , " + args[1] + "(" + args[2] + ") OK", Encoding.Default);
            }
            catch (Exception e)
            {
                File.AppendAllText(str_LogFile, "QuavaLio.exe(): " + args[0] + ".clsGetScore , " + args[1] + "(" + args[2] + ") Failure: " + e.Message, Encoding.Default);
            }
        }
    }
}
