/*
 * Serves exam files to clients and accepts their answer uploads; all file logic is delegated to
 * FileAccessService. The download actions mostly follow one pattern. The service resolves a path,
 * and an empty string means there is nothing to send, giving a 200 with no body. Any other path
 * goes to DownloadFile, which builds the HttpResponseMessage that ResponseMessage returns
 * unchanged. The upload actions come in pairs: one binds the body as an object, and an Async twin
 * passes the raw multipart request to the service. An exception inside each action's try block
 * becomes a 400 carrying the exception message.
 */
using SydeRio.Services;
using System;
using System.Threading.Tasks;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using ObraBex;
using System.IO;
using System.Web;

namespace SydeRio.Controllers
{
    public class FileAccessController : ApiController
    {
        /// <summary>
        /// 取得ANS.DB之完整檔案
        /// </summary>
        /// <returns></returns>
        public IHttpActionResult GetEmptyANSDB()
        {
            try
            {
                // An empty string from the service is the only "nothing to send" value checked
                // here. Any other value is passed to DownloadFile as a path.
                string sFilePath = FileAccessService.GetEmptyANSDB();
                if (sFilePath == "")
                {
                    return Ok();
                }
                else
                {
                    // DownloadFile returns a finished HttpResponseMessage, and ResponseMessage
                    // passes it through, so its headers and content reach the client untouched.
                    return ResponseMessage(FileAccessService.DownloadFile(sFilePath));
                }
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 取得ANS壓縮包路徑
        /// </summary>
        /// <param name="DIRADD"></param>
        /// <returns></returns>
        public IHttpActionResult GetANSZipFile(string DIRADD)
        {
            //取得壓縮包路徑
            try
            {
                // DIRADD comes from the request and is passed on unchanged. The service decides
                // which answer archive it maps to.
                string sFilePath = FileAccessService.GetANSFilePath(DIRADD);
                if (sFilePath == "")
                {
                    return Ok();
                }
                else
                {
                    return ResponseMessage(FileAccessService.DownloadFile(sFilePath));
                }
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 取得題庫壓縮包路徑
        /// </summary>
        /// <param name="DIRADD"></param>
        /// <returns></returns>
        public IHttpActionResult GetExamZipFile(string DIRADD)
        {
            //取得壓縮包路徑
            try
            {
                // Same empty-means-absent rule as above, but resolving the exam archive for
                // DIRADD.
                string sFilePath = FileAccessService.GetExamFilePath(DIRADD);
                if (sFilePath == "")
                {
                    return Ok();
                }
                else
                {
                    return ResponseMessage(FileAccessService.DownloadFile(sFilePath));
                }
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 紙本題目圖形物件
        /// </summary>
        /// <returns></returns>
        public IHttpActionResult GetImageZipFile()
        {
            //紙本題目圖形物件
            try
            {
                // No request input reaches the service here, so the path depends only on what the
                // service itself resolves.
                string sFilePath = FileAccessService.GetImageFilePath();
                if (sFilePath == "")
                {
                    return Ok();
                }
                else
                {
                    return ResponseMessage(FileAccessService.DownloadFile(sFilePath));
                }
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 圖物件
        /// </summary>
        /// <returns></returns>
        public IHttpActionResult GetImageByFileName(string DIRFile)
        {
            //個別圖形
            try
            {
                // DIRFile picks one image by file name. An empty result gives an empty 200 rather
                // than a 404, so clients must treat a success with no body as "not found".
                string sFilePath = FileAccessService.GetImageByFileName(DIRFile);
                if (sFilePath == "")
                {
                    return Ok();
                }
                else
                {
                    return ResponseMessage(FileAccessService.DownloadFile(sFilePath));
                }
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 取得PDF檔
        /// </summary>
        /// <param name="DIRADD"></param>
        /// <returns></returns>
        public IHttpActionResult GetExamPDFFile(string DIRADD)
        {
            try
            {
                // Resolves the PDF for DIRADD. The same empty-path rule decides between a file
                // response and an empty 200.
                string sFilePath = FileAccessService.GetExamPDFFilePath(DIRADD);
                if (sFilePath == "")
                {
                    return Ok();
                }
                else
                {
                    return ResponseMessage(FileAccessService.DownloadFile(sFilePath));
                }
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 取得技術題序號
        /// </summary>
        /// <param name="DIRADD"></param>
        /// <returns></returns>
        public IHttpActionResult GetExamSkillTBList(string DIRADD)
        {
            try
            {
                // Unlike the other download actions, this one returns the string itself as the
                // body, not a file. An empty string is sent as it is.
                string sTBList = FileAccessService.GetExamSkillTBList(DIRADD);
                return Ok(sTBList);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        ///  下載前一位學員之作答檔案（.ZIP）
        /// </summary>
        /// <param name="DIRADD"></param>
        /// <returns></returns>
        public IHttpActionResult GetSCRZipFile(string DIRADD)
        {
            //取得壓縮包路徑
            string sFilePath = "";
            // sFilePath is declared outside the try so the catch can append whichever path was
            // resolved before the failure. If the first service call throws, nothing is appended
            // because the variable is still empty.
            try
            {
                sFilePath = FileAccessService.GetSCRFilePath(DIRADD);
                if (sFilePath == "")
                {
                    // When no previous answer archive exists for DIRADD, this falls back to the
                    // exam archive for the same DIRADD. The client gets an empty 200 only if both
                    // lookups return empty.
                    sFilePath = FileAccessService.GetExamFilePath(DIRADD);
                }
                if (sFilePath == "")
                {
                    return Ok();
                }
                else
                {
                    return ResponseMessage(FileAccessService.DownloadFile(sFilePath));
                }
            }
            catch (Exception ex)
            {
                // Message and path are joined with no separator; for example, message "X" and path
                // "D:\a.zip" give "XD:\a.zip".
                return BadRequest(ex.Message + sFilePath);
            }
        }
        /// <summary>
        ///  下載作答DAT檔
        /// </summary>
        /// <param name="DIRADD"></param>
        /// <returns></returns>
        public IHttpActionResult GetSCRDATFile(string DIRADD)
        {
            string sFilePath = "";
            try
            {
                // There is no fallback here: an empty path from the service ends in an empty 200.
                sFilePath = FileAccessService.GetSCRDATFile(DIRADD);
                if (sFilePath == "")
                {
                    return Ok();
                }
                else
                {
                    return ResponseMessage(FileAccessService.DownloadFile(sFilePath));
                }
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message + sFilePath);
            }
        }
        /// <summary>
        /// 檢查是否有新設定檔
        /// </summary>
        /// <returns></returns>
        [HttpGet]
        public IHttpActionResult HaveNewSetting()
        {
            try
            {
                // Here absence is tested with File.Exists instead of comparing to an empty string.
                // A resolved path whose file is missing, or an empty path, both give an empty 200.
                string sFilePath = FileAccessService.GetExamINIFilePath();
                if (!File.Exists(sFilePath))
                {
                    return Ok();
                }
                else
                {
                    return ResponseMessage(FileAccessService.DownloadFile(sFilePath));
                }
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 判斷是否有尚未上傳線上考試系統之作答檔檔案
        /// </summary>
        /// <param name="oInputFilter"></param>
        [HttpPost]
        [ActionName("IsLastSCRExisted")]
        public IHttpActionResult IsLastSCRExisted(object oInputFilter)
        {
            try
            {
                // The service's result, whatever its type, becomes the 200 body. The request body
                // is forwarded without being read.
                return Ok(FileAccessService.IsLastSCRExisted(oInputFilter));
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 上傳作答檔
        /// </summary>
        /// <param name="oInputFilter"></param>
        [HttpPost]
        [ActionName("UploadANSFile")]
        public IHttpActionResult UploadANSFile(object oInputFilter)
        {
            try
            {
                // Body-bound variant: Web API binds the body as an object and the service writes
                // it. Success returns an empty 200.
                FileAccessService.UploadANSFile(oInputFilter);
                return Ok();
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 上傳作答檔(使用http Content方式)
        /// </summary>
        [HttpPost]
        [ActionName("UploadANSFileAsync")]
        public async Task<IHttpActionResult> UploadANSFileAsync()
        {
            // The multipart check runs before the try, so a request that isn't multipart gets 415
            // without reaching the service. After the check, the whole request is passed on so the
            // service can read the parts itself.
            if (!Request.Content.IsMimeMultipartContent())
            {
                return StatusCode(HttpStatusCode.UnsupportedMediaType);
            }
            try
            {
                // Awaiting inside the try keeps exceptions from the service's asynchronous read in
                // this catch, so they also become a 400.
                await FileAccessService.UploadANSFileAsync(Request);
                return Ok();
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 上傳DAT檔案
        /// </summary>
        /// <param name="oInputFilter"></param>
        [HttpPost]
        [ActionName("UploadDATFile")]
        public IHttpActionResult UploadDATFile(object oInputFilter)
        {
            try
            {
                // Body-bound DAT upload, paired with the multipart variant below.
                FileAccessService.UploadDATFile(oInputFilter);
                return Ok();
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// Multipart counterpart of UploadDATFile. It makes the same 415 check before the service
        /// is called.
        /// </summary>
        [HttpPost]
        [ActionName("UploadDATFileAsync")]
        public async Task<IHttpActionResult> UploadDATFileAsync()
        {
            if (!Request.Content.IsMimeMultipartContent())
            {
                return StatusCode(HttpStatusCode.UnsupportedMediaType);
            }
            try
            {
                await FileAccessService.UploadDATFileAsync(Request);
                return Ok();
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 上傳OAANS資料
        /// </summary>
        /// <param name="oInputFilter"></param>
        [HttpPost]
        [ActionName("UploadOAANS")]
        public IHttpActionResult UploadOAANS(object oInputFilter)
        {
            try
            {
                // Forwards the bound body to the service's OAANS upload. Success returns an empty
                // 200.
                FileAccessService.UploadOAANS(oInputFilter);
                return Ok();
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 上傳OAANS資料(使用http Content)
        /// </summary>
        [HttpPost]
        [ActionName("UploadOAANSAsync")]
        public async Task<IHttpActionResult> UploadOAANSAsync()
        {
            if (!Request.Content.IsMimeMultipartContent())
            {
                return StatusCode(HttpStatusCode.UnsupportedMediaType);
            }
            try
            {
                // Multipart OAANS upload: the service receives the whole request after the 415
                // check has passed.
                await FileAccessService.UploadOAANSAsync(Request);
                return Ok();
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 上傳成績報告
        /// </summary>
        /// <param name="oInputFilter"></param>
        [HttpPost]
        [ActionName("UploadScoreReport")]
        public IHttpActionResult UploadScoreReport(object oInputFilter)
        {
            try
            {
                // Body-bound score report upload, following the same pattern as the other uploads.
                FileAccessService.UploadScoreReport(oInputFilter);
                return Ok();
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 上傳成績報告(使用http Content)
        /// </summary>
        [HttpPost]
        [ActionName("UploadScoreReportAsync")]
        public async Task<IHttpActionResult> UploadScoreReportAsync()
        {
            if (!Request.Content.IsMimeMultipartContent())
            {
                return StatusCode(HttpStatusCode.UnsupportedMediaType);
            }
            try
            {
                // Multipart score report upload. Exceptions are caught only after the content-type
                // check has passed.
                await FileAccessService.UploadScoreReportAsync(Request);
                return Ok();
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 使用語音作答檔案列表
        /// </summary>
        /// <param name="oInputFilter"></param>
        [HttpPost]
        [ActionName("UploadCheckLog")]
        public IHttpActionResult UploadCheckLog(object oInputFilter)
        {
            try
            {
                // Forwards the body to UploadCheckLog. Success returns an empty 200.
                FileAccessService.UploadCheckLog(oInputFilter);
                return Ok();
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 使用語音作答檔案列表
        /// </summary>
        [HttpPost]
        [ActionName("UploadCheckLogAsync")]
        public async Task<IHttpActionResult> UploadCheckLogAsync()
        {
            if (!Request.Content.IsMimeMultipartContent())
            {
                return StatusCode(HttpStatusCode.UnsupportedMediaType);
            }
            try
            {
                // This variant calls UploadCheckLogByHttpContent rather than an Async-named
                // method, but it is awaited the same way.
                await FileAccessService.UploadCheckLogByHttpContent(Request);
                return Ok();
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
    }
}
