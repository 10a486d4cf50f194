using System;
using System.Configuration;
using System.Reflection;
using System.Threading;
using System.Web.Http;
using Microsoft.Owin.Hosting;
using Owin;

namespace BELVIFENExamService
{
    /// <summary>
    /// 考場測驗服務：以 OWIN 提供 SydeRio 的 Web API，連接埠取自 exe.config 的 Port
    /// </summary>
    class Program
    {
        static void Main()
        {
            string sUrl = "http://+:" + ConfigurationManager.AppSettings["Port"] + "/";
            using (WebApp.Start<Startup>(sUrl))
            {
                Console.WriteLine("BELVIFENExamService listening on " + sUrl);
                Thread.Sleep(Timeout.Infinite);
            }
        }
    }

    public class Startup
    {
        public void Configuration(IAppBuilder app)
        {
            // Web API looks for controllers in the loaded assemblies: load 013's.
            Assembly.Load("SydeRio");

            var config = new HttpConfiguration();
            config.Routes.MapHttpRoute("DefaultApi", "api/{controller}/{action}/{id}", new { id = RouteParameter.Optional });
            app.UseWebApi(config);
        }
    }
}
