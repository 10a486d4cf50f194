/*
 * Exposes two read-only Web API actions. Each one builds a new AutoTestService, gets a sequence of
 * strings from it and returns that sequence as a 200 body.
 */
using MideVik;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Web.Http;

namespace SydeRio.Controllers
{
    public class AutoTestController : ApiController
    {
        public IHttpActionResult GetLoginInfo()
        {
            try
            {
                AutoTestService auto = new AutoTestService();
                IEnumerable<string> list = auto.GetLoginInfo();
                return Ok(list);
            }
            catch (Exception ex)
            {
                // Any exception from the service becomes a 400 whose body is only the exception's
                // message.
                return BadRequest(ex.Message);
            }
        }
        public IHttpActionResult GetExamTime()
        {
            try
            {
                AutoTestService auto = new AutoTestService();
                IEnumerable<string> list = auto.GetExamTime();
                return Ok(list);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
    }
}
