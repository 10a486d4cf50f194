using System;
using System.Data;
using System.IO;
using RalnoVex;

namespace RalnoVexProcessService
{
    /// <summary>
    /// Scores one question: RalnoVexProcessService &lt;Word|Excel|PowerPoint&gt; &lt;question id&gt; &lt;candidate file&gt; &lt;answer key .ans&gt;.
    /// Prints the scoring steps (msg_dt), OutputStr and the score; the scorers log to wolog.log beside the program.
    /// With no arguments it runs as the service that ValdaLor installs, starts and stops.
    /// </summary>
    static class Program
    {
        static int Main(string[] args)
        {
            Console.OutputEncoding = new System.Text.UTF8Encoding(false);
            if (args.Length == 0)
            {
                // Started by the service manager (ValdaLor's services screen): it runs until the manager stops it.
                System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
            }
            if (args.Length != 4)
            {
                Console.WriteLine("RalnoVexProcessService <Word|Excel|PowerPoint> <question id> <candidate file> <answer key .ans>");
                return 2;
            }
            string appPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/', '\\');
            string file = Path.GetFullPath(args[2]);
            string folder = Path.GetDirectoryName(file);
            string ans = Path.GetFullPath(args[3]);
            DataTable msg_dt = new DataTable();
            msg_dt.Columns.Add("id", typeof(int));
            msg_dt.Columns.Add("項目");
            msg_dt.Columns.Add("結果");

            string output;
            double score, eScore;
            switch (args[0].ToLower())
            {
                case "word":
                    WordScore word = new WordScore { ScoreNum = args[1], SDocxFile = file, SDocxPath = folder, AnsFile = ans, AppPath = appPath, msg_dt = msg_dt };
                    word.ExecScore();
                    output = word.OutputStr; score = word.Score; eScore = word.EScore;
                    break;
                case "excel":
                    ExcelScore excel = new ExcelScore { ScoreNum = args[1], SpreadsheetFile = file, SpreadsheetPath = folder, AnsFile = ans, AppPath = appPath, msg_dt = msg_dt };
                    excel.ExecScore();
                    output = excel.OutputStr; score = excel.Score; eScore = excel.EScore;
                    break;
                case "powerpoint":
                    PPTScore ppt = new PPTScore { ScoreNum = args[1], SPptxFile = file, SPptxPath = folder, AnsFile = ans, AppPath = appPath, msg_dt = msg_dt };
                    ppt.ExecScore();
                    output = ppt.OutputStr; score = ppt.Score; eScore = ppt.EScore;
                    break;
                default:
                    Console.WriteLine("Word, Excel or PowerPoint, not " + args[0]);
                    return 2;
            }

            foreach (DataRow row in msg_dt.Rows)
                Console.WriteLine(row["項目"] + "\t" + row["結果"]);
            if (!File.Exists(file))
            {
                Console.WriteLine(args[2] + " is not found");
                return 1;
            }
            Console.Write(output);
            Console.WriteLine("score " + score + " / " + eScore);
            return 0;
        }
    }
}
