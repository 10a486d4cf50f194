// Stand-in for the remote scoring web service that CSFPython3 (017 modWEBAPI) calls, on 127.0.0.1:
//   ScoringService <port> <scores folder>
// The scores of one paper and examinee are the lines "SerialNo,FileNo,Score,Status" of
// <scores folder>/<PaperNo>/<PersonalID>.csv.
//   GET /GetFinalScore?ExamPlaceNo&PaperNo&PersonalID&ExamDate&TBLList -> {ExamPlaceNo, PaperNo, ExamDate, PersonalID, Scores:[{SerialNo, FileNo, Score, Status}]}
//       (only the serial numbers listed in TBLList, when it is given)
//   GET /ClearScore?ExamPlaceNo&PaperNo&PersonalID&ExamDate -> {msg, success}: removes those scores
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Web.Script.Serialization;

namespace ScoringService
{
    /// <summary>
    /// Answers the two scoring requests over HttpListener one at a time. Each request's PaperNo and
    /// PersonalID pick a CSV file under the scores folder: GetFinalScore reads that file into JSON,
    /// and ClearScore deletes it. An exception while answering is printed to the console, and the
    /// loop takes the next request.
    /// </summary>
    static class Program
    {
        static void Main(string[] args)
        {
            if (args.Length != 2)
            {
                Console.WriteLine("ScoringService <port> <scores folder>");
                return;
            }
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + args[0] + "/");
            listener.Start();
            Console.WriteLine("Scoring service on http://127.0.0.1:" + args[0] + "/, scores in " + Path.GetFullPath(args[1]));
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                try
                {
                    Answer(context, args[1]);
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.Message);
                }
            }
        }

        private static void Answer(HttpListenerContext context, string folder)
        {
            var query = context.Request.QueryString;
            string action = context.Request.Url.Segments.Last().ToLowerInvariant();
            object result;
            int status = 200;
            if (new[] { "PaperNo", "PersonalID" }.Any(k => string.IsNullOrEmpty(query[k])))
            {
                result = new { msg = "PaperNo and PersonalID are required", success = false };
            }
            else
            {
                string file = Path.Combine(folder, query["PaperNo"], query["PersonalID"] + ".csv");
                if (action == "clearscore")
                {
                    bool had = File.Exists(file);
                    if (had) File.Delete(file);
                    result = new { msg = had ? "cleared" : "no scores", success = true };
                }
                else if (action == "getfinalscore")
                {
                    var wanted = (query["TBLList"] ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(s => s.Trim()).ToList();
                    var scores = new List<object>();
                    if (File.Exists(file))
                    {
                        foreach (string line in File.ReadAllLines(file).Where(l => l.Trim() != ""))
                        {
                            string[] f = line.Split(',');
                            if (wanted.Count > 0 && !wanted.Contains(f[0].Trim())) continue;
                            scores.Add(new { SerialNo = int.Parse(f[0]), FileNo = f[1].Trim(), Score = float.Parse(f[2], CultureInfo.InvariantCulture), Status = f.Length > 3 ? f[3].Trim() : "" });
                        }
                    }
                    result = new { ExamPlaceNo = query["ExamPlaceNo"], PaperNo = query["PaperNo"], ExamDate = query["ExamDate"], PersonalID = query["PersonalID"], Scores = scores };
                }
                else
                {
                    status = 404;
                    result = new { msg = "unknown action " + action, success = false };
                }
            }
            byte[] body = Encoding.UTF8.GetBytes(new JavaScriptSerializer().Serialize(result));
            context.Response.StatusCode = status;
            context.Response.ContentType = "application/json; charset=utf-8";
            context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.Close();
        }
    }
}
