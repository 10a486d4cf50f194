// Stand-in for the remote exam-date web API that ValdaLor (011 WebAPI.GetExamDate) calls, on 127.0.0.1:
//   ExamDateService <port> <exam-date file>
// The file holds one exam a line: "ExamPlaceNo,ItemClassName,ExamNo,ExamDate" (ExamDate yyyyMMdd).
//   POST .../LatestExamDate {ExamPlaceNo, ItemClassName, ExamNo, ExamDateFrom, ExamDateTo}
//       -> the latest ExamDate of the lines that fit every given field (as a JSON string), or "" when none fits
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Web.Script.Serialization;

namespace ExamDateService
{
    static class Program
    {
        static void Main(string[] args)
        {
            if (args.Length != 2)
            {
                Console.WriteLine("ExamDateService <port> <exam-date file>");
                return;
            }
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + args[0] + "/");
            listener.Start();
            Console.WriteLine("Exam-date service on http://127.0.0.1:" + args[0] + "/, dates in " + Path.GetFullPath(args[1]));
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
                    context.Response.StatusCode = 500;
                    context.Response.Close();
                }
            }
        }

        private static void Answer(HttpListenerContext context, string file)
        {
            var serializer = new JavaScriptSerializer();
            string json = "\"\"";
            int status = 200;
            if (context.Request.HttpMethod != "POST" || !context.Request.Url.AbsolutePath.EndsWith("/LatestExamDate", StringComparison.OrdinalIgnoreCase))
            {
                status = 404;
            }
            else
            {
                Dictionary<string, object> filter;
                using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                    filter = serializer.Deserialize<Dictionary<string, object>>(reader.ReadToEnd()) ?? new Dictionary<string, object>();
                Func<string, string> given = k => filter.ContainsKey(k) && filter[k] != null ? filter[k].ToString().Trim() : "";

                string latest = File.ReadAllLines(file)
                    .Select(l => l.Split(',').Select(f => f.Trim()).ToArray())
                    .Where(f => f.Length >= 4
                             && (given("ExamPlaceNo") == "" || f[0] == given("ExamPlaceNo"))
                             && (given("ItemClassName") == "" || f[1] == given("ItemClassName"))
                             && (given("ExamNo") == "" || f[2] == given("ExamNo"))
                             && (given("ExamDateFrom") == "" || string.CompareOrdinal(f[3], given("ExamDateFrom")) >= 0)
                             && (given("ExamDateTo") == "" || string.CompareOrdinal(f[3], given("ExamDateTo")) <= 0))
                    .Select(f => f[3]).OrderBy(d => d, StringComparer.Ordinal).LastOrDefault();
                json = serializer.Serialize(latest ?? "");
            }
            byte[] body = Encoding.UTF8.GetBytes(json);
            context.Response.StatusCode = status;
            context.Response.ContentType = "application/json; charset=utf-8";
            context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.Close();
        }
    }
}
