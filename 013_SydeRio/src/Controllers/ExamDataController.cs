/*
 * Passes exam data between HTTP clients and the static ExamDataService. Four GET actions send a
 * raw query string through and return the list of records the service builds. Three POST actions
 * hand the request body to the matching upload method. This controller keeps no state and does no
 * validation: each action is one service call wrapped in a try block. Success gives 200 with the
 * list, or with no content for uploads. Any exception gives 400 with the exception message as the
 * body.
 */
using ObraBex.Model;
using MideVik;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Web;
using System.Web.Http;

namespace SydeRio.Controllers
{
    public class ExamDataController : ApiController
    {
        /// <summary>
        /// 取得 CSFAP 資料庫共用資料
        /// </summary>
        /// <param name="sQuery"></param>
        /// <returns></returns>
        public IHttpActionResult GetCSFAP(string sQuery)
        {
            try
            {
                // sQuery reaches the service unchanged, and the service decides how it filters. An
                // empty list is still returned as a 200.
                List<CSFAP> list = ExamDataService.GetCSFAP(sQuery);
                return Ok(list);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 取得 CSFSEL 資料庫共用資料
        /// </summary>
        /// <param name="sQuery"></param>
        /// <returns></returns>
        public IHttpActionResult GetCSFSEL(string sQuery)
        {
            try
            {
                // Same pass-through as GetCSFAP, but the service returns CSFSEL records instead.
                List<CSFSEL> list = ExamDataService.GetCSFSEL(sQuery);
                return Ok(list);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 取得選述題作答檔
        /// </summary>
        /// <param name="sQuery"></param>
        /// <returns></returns>
        public IHttpActionResult GetSCRAPANS(string sQuery)
        {
            try
            {
                // The list comes back as APANS records, typed differently from the SELANS list
                // returned by GetSCRSELANS below.
                List<APANS> list = ExamDataService.GetSCRAPANS(sQuery);
                return Ok(list);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 取得選擇題作答檔
        /// </summary>
        /// <param name="sQuery"></param>
        /// <returns></returns>
        public IHttpActionResult GetSCRSELANS(string sQuery)
        {
            try
            {
                List<SELANS> list = ExamDataService.GetSCRSELANS(sQuery);
                return Ok(list);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 上傳選述題作答檔
        /// </summary>
        /// <param name="oInputFilter"></param>
        /// <returns></returns>
        [HttpPost]
        [ActionName("UploadSCRAPANS")]
        public IHttpActionResult UploadSCRAPANS(object oInputFilter)
        {
            try
            {
                // The body arrives as an untyped object and is forwarded without being read, so
                // its format is checked only inside the service. If the service throws on it, the
                // caller gets a 400 with that message.
                ExamDataService.UploadSCRAPANS(oInputFilter);
                return Ok();
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 上傳選擇題題作答檔
        /// </summary>
        /// <param name="oInputFilter"></param>
        /// <returns></returns>
        [HttpPost]
        [ActionName("UploadSCRSELANS")]
        public IHttpActionResult UploadSCRSELANS(object oInputFilter)
        {
            try
            {
                // Same forwarding as UploadSCRAPANS, sent to the service's SELANS upload.
                ExamDataService.UploadSCRSELANS(oInputFilter);
                return Ok();
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 上傳SCRSCORE作答檔
        /// </summary>
        /// <param name="oInputFilter"></param>
        /// <returns></returns>
        [HttpPost]
        [ActionName("UploadSCRSCORE")]
        public IHttpActionResult UploadSCRSCORE(object oInputFilter)
        {
            try
            {
                // Unlike the GET actions, a successful upload returns 200 with an empty body.
                // Clients can only tell success from the status code.
                ExamDataService.UploadSCRSCORE(oInputFilter);
                return Ok();
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
    }
}
