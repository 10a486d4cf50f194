/*
 * Lets exam clients check for update packages, download them and confirm installation, all through
 * the static LocalUpdateService. HaveUpdateFile asks whether files are pending for a named client,
 * and GetUpdateZipFile returns the packed archive. FilesUpdated writes a marker for the client
 * that makes later checks on the same server date report false for it.
 */
using SydeRio.Services;
using System;
using System.Net.Http;
using System.Web.Http;

namespace SydeRio.Controllers
{
    public class LocalUpdateController : ApiController
    {
        /// <summary>
        /// 檢查是否有新更新檔
        /// </summary>
        /// <param name="ClientName"></param>
        /// <returns></returns>
        [HttpGet]
        public IHttpActionResult HaveUpdateFile(string ClientName)
        {
            try
            {
                return Ok(LocalUpdateService.NeedUpdate(ClientName));
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 檢查是否有新更新檔(手動更新)
        /// </summary>
        /// <returns></returns>
        [HttpGet]
        public IHttpActionResult HaveUpdateFileManual()
        {
            try
            {
                // The empty name selects the branch of NeedUpdate that ignores update markers, so
                // the answer depends only on what the update folders contain.
                return Ok(LocalUpdateService.NeedUpdate(""));
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// 取得壓縮包路徑
        /// </summary>
        /// <returns></returns>
        public IHttpActionResult GetUpdateZipFile()
        {
            try
            {
                //取得壓縮包路徑
                string sFilePath = LocalUpdateService.GetUpdateFilePath();
                // GetUpdateFilePath may build the archive during this call. An empty path means
                // neither update folder had anything to pack.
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
        /// 更新後註記
        /// </summary>
        /// <param name="oInputFilter"></param>
        [HttpPost]
        [ActionName("FilesUpdated")]
        public IHttpActionResult FilesUpdated(object oInputFilter)
        {
            // A client name that places the marker outside the UpdateLog folder makes the service
            // throw an ArgumentException, which ends up here as a 400.
            try
            {
                //建立log file
                LocalUpdateService.SaveUpdatedLog(oInputFilter);
                return Ok();
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
    }
}
