/*
 * Declares what a client does against an exam server: check that the manager is reachable and
 * login is open, log examinees in, download exam, answer, image and update files, send status, and
 * upload answers, scores, logs and check records. Each operation takes a URL or server path first,
 * then either plain strings or one of the ObraBex.Filter classes, which act as the request shapes.
 * Most uploads return bool for success, and several take an optional mUploadMethod that defaults
 * to 0. The interface fixes no call order between the download, exam and upload steps, so
 * implementers and callers must agree on it.
 */
using System.Collections.Generic;
using ObraBex.Filter;
using ObraBex.Model;
namespace ObraBex.Interface
{
    public interface IExamFlow
    {
        void DownloadExamIni(string sUrl, string sLocalFile);
        bool bManagerAvailable(string sUrl);
        bool bEnabledClientLogin(string sUrl);
        bool SendExamStatus(string sUrl, ClientStatusFilter oFilter);
        string GetExamWorkerPWD(string sUrl);
        void UploadCheckLog(string sServerPath, string sLocalIP, string sLocalPort, string sClientVersion);
        /// <summary>
        /// Asynchronous-named twin of UploadCheckLog with the same parameters; it returns void, so
        /// the signature gives callers no completion result to wait on.
        /// </summary>
        void UploadCheckLogAsync(string sServerPath, string sLocalIP, string sLocalPort, string sClientVersion);
        bool bLastSCRExisted(string sUrl, UploadANSFilter oFilter);
        /// <summary>
        /// Returns the Examinee and also hands back a numeric result code through the out
        /// parameter, so callers can branch on the code as well as on the returned object.
        /// </summary>
        Examinee ExamineeLogin(string sUrl, LoginFilter oFilter, out int mResultCode);
        void DeleteScoreFiles(string[] ScoreFiles);

        //共同使用方法
        void DownloadDATFile(string sServerPath, string DIRADD, string sLocalFile);

        void ReserveANSBAK(string sLocalPath);
        //取得術科項目檔列表
        string GetExamSkillTBList(string sServerPath, string DIRADD);

        //20170725增加取得劃記卡答案
        List<SELANS> GetSCRSELANSData(string sServerPath, ExamDataFilter oFilter);
        //20170725增加取得劃記卡配分
        List<APANS> GetSCRAPANSData(string sServerPath, ExamDataFilter oFilter);

        void DownloadANSFile(string sServerPath, string DIRADD, string sLocalPath);
        //20200430 下載學科圖檔路徑
        void DownloadExamImageFile(string sServerPath, string sLocalPath);
        //2021/10/1 依據檔名下載圖片
        void DownloadExamImageByFileName(string sServerPath, string FileName, string sLocalPath);
        void DownloadExamFile(string sServerPath, string DIRADD, string sLocalPath);
        void DownloadExamPaper(string sServerPath, string DIRADD, string sLocalFile);

        //20200103增加新考卷格式下載
        void DownloadEmptyANSDB(string sServerPath, string DIRADD, string sLocalFile);

        //需依考場條件設置ClassDirectory
        List<CSFAP> GetCSFAPData(string sServerPath, ExamDataFilter oFilter);
        //需依考場條件設置ClassDirectory
        List<CSFSEL> GetCSFSELData(string sServerPath, ExamDataFilter oFilter);
        bool UploadFileAsync(string sServerPath, UploadANSFilter oFilter, string sLocalFile);

        //上傳考試成績檔
        bool UploadScoreReport(string sServerPath, UploadANSFilter oFilter);
        //上傳考試Log檔
        bool UploadDATFile(string sServerPath, UploadANSFilter oFilter);

        //上傳考試紀錄檔
        bool UploadLogFile(string sServerPath, UploadANSFilter oFilter, string sZipFile, int mUploadMethod = 0);
        //斷點重傳
        bool UploadANSFileRetry(string sServerPath, UploadANSFilter oFilter, string sZipFile, int mUploadMethod = 0);
        /// <summary>
        /// Besides the zip it takes the answer file path, a progress-processing type and the score
        /// file names; that string array has the same shape DeleteScoreFiles accepts.
        /// </summary>
        bool UploadANSFile(string sServerPath, UploadANSFilter oFilter, string sZipFile, string sANSFilePath, int ProgessProcessType, string[] ScoreFiles, int mUploadMethod = 0);

        //20170920 增加OAANS做為檢核用途
        bool UploadOAANS(string sServerPath, UploadANSFilter oFilter);
        //20170808 增加劃記卡學科部分，上傳劃記卡答案
        bool UploadAPANS(string sServerPath, ExamDataFilter oFilter);
        bool UploadSELANS(string sServerPath, ExamDataFilter oFilter);
        bool UploadSCORE(string sServerPath, ExamDataFilter oFilter);

        //判斷是否有更新檔案
        bool HaveUpdateFile(string sServerPath, string sClientName);
        //非強制更新版本版號
        bool HaveUpdateFileManual(string sServerPath);
        void FilesUpdated(string sUrl, string sClientName);
        void DownloadUpdateFile(string sUrl, string sLocalPath);

        void DeleteLocalANSFiles(List<string> lstFile, List<string> lstDirectory);

        /// <summary>
        /// 取得劃記卡圖片緩存實際路徑
        /// </summary>
        /// <returns>
        /// 劃記卡緩存實際路徑
        /// </returns>
        string GetLocalExamImageFolder();
        //20210628 清除前一次localpath所有目錄
        void DeleteLocalTempFiles(List<string> lstFile, List<string> lstDirectory);
        /// <summary>
        /// Returns a two-dimensional string array for one examinee ID and exam number; unlike most
        /// members it takes no server path or URL.
        /// </summary>
        string[,] ClientGetOAANS(string sID, string ExamNo);
    }
}
