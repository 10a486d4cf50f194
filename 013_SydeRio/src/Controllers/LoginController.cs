/*
 * Handles exam client sign-in over HTTP by delegating to LoginService, with a new instance for
 * each request. ClientLogin returns the service's result object as the body. ReportClientStatus
 * forwards a status body and returns nothing. LoginAvailable reports a yes/no gate, and
 * GetExamWorkerPWD returns a string. Exceptions from the service become a 400 carrying their
 * message.
 */
using System;
using System.Net.Http;
using System.Web.Http;
using ObraBex;
using ObraBex.Model;
using MideVik;

namespace SydeRio.Controllers
{
    public class LoginController : ApiController
    {
        /// <summary>
        ///  客戶端考生登入
        /// </summary>
        /// <param name="oFilter"></param>
        /// <returns></returns>
        [HttpPost]
        [ActionName("ClientLogin")]
        public IHttpActionResult ClientLogin(object oFilter)
        {
            try
            {
                LoginService login = new LoginService();
                // oFilter is the request body bound as an untyped object and passed on without
                // being read. Whatever Logon returns is serialized as the 200 body.
                object res = login.Logon(oFilter);
                return Ok(res);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        ///  客戶端考生狀態
        /// </summary>
        /// <param name="oFilter"></param>
        /// <returns></returns>
        [HttpPost]
        [ActionName("ReportClientStatus")]
        public IHttpActionResult ReportClientStatus(object oFilter)
        {
            try
            {
                LoginService login = new LoginService();
                // Only success or failure reaches the client; a successful call returns an empty
                // 200.
                login.ClientStatus(oFilter);
                return Ok();
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 檢查Server時間，確認是否允許考生Log in
        /// </summary>
        /// <returns></returns>
        [HttpGet]
        public IHttpActionResult LoginAvailable()
        {
            try
            {
                LoginService login = new LoginService();

                // The boolean is returned explicitly on both paths, so clients receive true or
                // false in the body rather than an empty 200, unless the service throws.
                if (login.LoginAvailable())
                {
                    return Ok(true);
                }
                else
                {
                    return Ok(false);
                }
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 取得輸入考試登入密碼(Worker)
        /// </summary>
        /// <returns></returns>
        [HttpGet]
        public IHttpActionResult GetExamWorkerPWD()
        {
            try
            {
                LoginService login = new LoginService();
                // The string is sent as the 200 body as it is, even when empty.
                string sPWD = login.GetExamWorkerPWD();
                return Ok(sPWD);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
    }
}
