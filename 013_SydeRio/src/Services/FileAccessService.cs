/*
 * Serves exam and scoring files from two configured root folders, DataFolder and SCRCenterFolder,
 * and receives uploaded answer, result, score-report and check-log files into SCRCenterFolder. The
 * getter methods read a root from ObraBex.Common.GetExamSetting, build a path under it, run most
 * caller-supplied segments through CheckPathInFolder, and return the path or an empty string.
 * Several getters build a 7z archive with DoCompressDir or DoCompress on first request and reuse
 * it afterwards. Each upload method takes a JSON filter, either as an object or as the FILTER part
 * of a multipart request, and stages the file under a temporary name before replacing the final
 * file. The answer, DAT and score-report uploads then report 0 or -1 for the client host through
 * ManagerService.UpdateStatus_logClientCheck.
 */
using System;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using System.Net;
using System.Net.Http.Headers;
using System.Web.Http;

using ObraBex;
using ObraBex.Data;
using ObraBex.DataAccess;
using ObraBex.DataAccessACCDB;
using ObraBex.Entity;
using ObraBex.Filter;
using ObraBex.Utility;

using MideVik;
using MideVik.DAO;

using System.Xml.Serialization;
using System.Net.Http.Formatting;
using Microsoft.CSharp;
using System.Dynamic;
using System.Web.Script.Serialization;

namespace SydeRio.Services
{
    public class FileAccessService
    {
        /// <summary>
        /// Pipe-delimited list of file names handed to DoCompressDir. It starts and ends with '|'
        /// so every name is enclosed by delimiters. Callers append one more name followed by '|',
        /// such as "ANS.7Z|", which keeps that form.
        /// </summary>
        private static string _ExceptFiles = "|EXAM.MDB|EXAM.LDB|ANS.MDB|ANS.LDB|WOLOG.LOG|T3OASCORE.LOG|AutoScoreResultScore.txt|AutoScoreGetResultScore.log|AutoScoreClearScore.log|";

        /// <summary>
        /// Throws ArgumentException unless path lies under baseDir once both are resolved by
        /// Path.GetFullPath, which collapses "." and ".." and makes relative paths absolute.
        /// Example: baseDir C:\SCRCenter\ and path C:\SCRCenter\E01\..\..\Windows\a.txt resolve to
        /// C:\Windows\a.txt, which does not start with C:\SCRCenter\, so it throws. Nothing is
        /// returned on success; callers use it only as a gate before touching the file system.
        /// </summary>
        private static void CheckPathInFolder(string baseDir, string path)
        {
            string fullBase = System.IO.Path.GetFullPath(baseDir);
            // Appending the separator makes the prefix test match whole folder names. Without it,
            // C:\SCRCenter2\x would start with C:\SCRCenter and pass.
            if (!fullBase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString())) fullBase += System.IO.Path.DirectorySeparatorChar;
            string fullPath = System.IO.Path.GetFullPath(path);
            // Case is ignored because Windows paths are case-insensitive. A path equal to the base
            // folder passes only if it keeps its trailing separator.
            if (!fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase))
            {
                throw new ArgumentException("Path is outside of the target folder.");
            }
        }

        /// <summary>
        /// 파일 다운로드
        /// </summary>
        /// <param name="SourceFilePath"></param>
        /// <returns></returns>
        public static HttpResponseMessage DownloadFile(string SourceFilePath)
        {
            // Builds a 200 response that carries the whole file, read into memory at once, as an
            // application/octet-stream attachment. The Content-Disposition file name is
            // SourceFilePath exactly as passed, and ContentLength is the byte count. If the file
            // is missing or unreadable, File.ReadAllBytes throws and the exception goes to the
            // caller.
            var result = new HttpResponseMessage(HttpStatusCode.OK);
            var fileResult = File.ReadAllBytes(SourceFilePath);
            result.Content = new ByteArrayContent(fileResult);
            result.Content.Headers.ContentDisposition =
                new ContentDispositionHeaderValue("attachment")
                {
                    FileName = SourceFilePath
                };
            result.Content.Headers.ContentType =
                new MediaTypeHeaderValue("application/octet-stream");
            result.Content.Headers.ContentLength = fileResult.Length;
            return result;
        }

        /// <summary>
        /// Returns DataFolder\EXAMCENTER.BELVIFEN\TQCANS.mdb without checking that the file exists,
        /// so a caller gets a path even when the database is absent.
        /// </summary>
        public static String GetEmptyANSDB()
        {
            string strReturn = "";
            // Reads the DataFolder setting of the ExamMang section. The same
            // read-then-append-backslash pair opens most methods here, so later concatenation
            // never depends on whether the configured value ended in a backslash.
            string Path = ObraBex.Common.GetExamSetting("ExamMang", "DataFolder", @"C:\ExamMang.belvifen\DATA\");
            if (!Path.EndsWith(@"\")) Path += @"\";

            string SourceFilePath = Path + @"EXAMCENTER.BELVIFEN\" + "TQCANS.mdb";
            strReturn = SourceFilePath;
            
            return strReturn;
        }
        /// <summary>
        /// Returns the path of ANS.7z in DataFolder\EXAMCENTER.BELVIFEN{DIRADD}\ANS\ and builds
        /// that archive from the ANS folder on first request. DIRADD goes directly after
        /// EXAMCENTER.BELVIFEN, so it needs a leading backslash: "\E01" gives
        /// ...\EXAMCENTER.BELVIFEN\E01\ANS\ANS.7z. An empty result means the archive neither
        /// existed nor was reported as built.
        /// </summary>
        public static String GetANSFilePath(string DIRADD)
        {
            string strReturn = "";
            string SourceFilePath = "";
            string Path = ObraBex.Common.GetExamSetting("ExamMang", "DataFolder", @"C:\ExamMang.belvifen\DATA\");
            if (!Path.EndsWith(@"\")) Path += @"\";

            SourceFilePath = Path + @"EXAMCENTER.BELVIFEN" + DIRADD + @"\ANS\ANS.7z";
            // Rejects any DIRADD that resolves outside EXAMCENTER.BELVIFEN before a file is looked
            // up or compressed.
            CheckPathInFolder(Path + @"EXAMCENTER.BELVIFEN\", SourceFilePath);

            // An existing archive is returned as is and never rebuilt here. Changes to the ANS
            // folder made after the first request are not picked up until ANS.7z is removed.
            if (!File.Exists(SourceFilePath))
            {
                // Compresses the ANS folder into ANS.7z and passes the shared list plus "ANS.7Z|",
                // so the archive's own name is in the list. Only a return value of 1 yields the
                // path; the remaining arguments ("", 3, true) are passed through unchanged.
                if (ObraBex.Common.DoCompressDir(Path + @"EXAMCENTER.BELVIFEN" + DIRADD + @"\ANS\", SourceFilePath, _ExceptFiles + "ANS.7Z|", "", 3, true) == 1)
                {
                    strReturn = SourceFilePath;
                }
            }
            else
            {
                strReturn = SourceFilePath;
            }

            return strReturn;
        }

        /// <summary>
        /// Follows the scheme of GetANSFilePath for the EXAM subfolder. It returns
        /// ...\EXAMCENTER.BELVIFEN{DIRADD}\EXAM\EXAM.7z and creates it from the EXAM folder only
        /// when it does not yet exist. It returns an empty string when DoCompressDir does not
        /// report 1.
        /// </summary>
        public static String GetExamFilePath(string DIRADD)
        {
            string strReturn = "";

            string SourceFilePath = "";
            string Path = ObraBex.Common.GetExamSetting("ExamMang", "DataFolder", @"C:\ExamMang.belvifen\DATA\");
            if (!Path.EndsWith(@"\")) Path += @"\";

            SourceFilePath = Path + @"EXAMCENTER.BELVIFEN" + DIRADD + @"\EXAM\EXAM.7z";
            CheckPathInFolder(Path + @"EXAMCENTER.BELVIFEN\", SourceFilePath);
            if (!File.Exists(SourceFilePath))
            {
                // "EXAM.7Z|" is appended to the shared list, matching the "ANS.7Z|" entry in
                // GetANSFilePath.
                if (ObraBex.Common.DoCompressDir(Path + @"EXAMCENTER.BELVIFEN" + DIRADD + @"\EXAM\", SourceFilePath, _ExceptFiles + "EXAM.7Z|", "", 3,true ) == 1)
                {
                    strReturn = SourceFilePath;
                }
            }
            else
            {
                strReturn = SourceFilePath;
            }

            return strReturn;
        }

        /// <summary>
        /// Returns EXAMImage.7Z under EXAMCENTER.BELVIFEN. When the archive is absent, it is
        /// created from the ATTBMP folder and then the BMPLIB folder, each only if that folder
        /// holds at least one top-level file. This method takes no caller input.
        /// </summary>
        public static String GetImageFilePath()
        {
            string strReturn = "";
            String SourceFilePath = "";
            string Path = ObraBex.Common.GetExamSetting("ExamMang", "DataFolder", @"C:\ExamMang.belvifen\DATA\");
            if (!Path.EndsWith(@"\")) Path += @"\";

            SourceFilePath = Path + @"\EXAMCENTER.BELVIFEN\EXAMImage.7Z";
            if (!File.Exists(SourceFilePath))
            {
                string SourceDir = Path + @"\EXAMCENTER.BELVIFEN\ATTBMP\";
                // Directory.GetFiles lists only the folder's top level and throws
                // DirectoryNotFoundException when the folder is missing. Both ATTBMP and BMPLIB
                // therefore must exist whenever the archive has to be created.
                if (Directory.GetFiles(SourceDir).Length > 0)
                {
                    ObraBex.Common.DoCompress(SourceFilePath, SourceDir, "", 3, true);
                }

                SourceDir = Path + @"\EXAMCENTER.BELVIFEN\BMPLIB\";
                if (Directory.GetFiles(SourceDir).Length > 0)
                {
                    // Both DoCompress calls target the same SourceFilePath, ATTBMP first and
                    // BMPLIB second. Neither return value is checked, so success is judged only by
                    // the archive's existence below.
                    ObraBex.Common.DoCompress(SourceFilePath, SourceDir, "", 3, true);
                }
                
                // If both folders were empty, no archive is written and the method returns an
                // empty string.
                if (File.Exists(SourceFilePath))
                {
                    strReturn = SourceFilePath;
                }
            }
            else
            {
                strReturn = SourceFilePath;
            }
            return strReturn;
        }

        /// <summary>
        /// Resolves DIRFile relative to EXAMCENTER.BELVIFEN and returns the full path only when
        /// that file exists. Example: "ATTBMP\q1.bmp" becomes
        /// DataFolder\EXAMCENTER.BELVIFEN\ATTBMP\q1.bmp. A name such as "..\x" that climbs out of
        /// that folder makes the check below throw.
        /// </summary>
        public static String GetImageByFileName(string DIRFile)
        {
            string strReturn = "";
            String SourceFilePath = "";
            string Path = ObraBex.Common.GetExamSetting("ExamMang", "DataFolder", @"C:\ExamMang.belvifen\DATA\");
            if (!Path.EndsWith(@"\")) Path += @"\";

            SourceFilePath = Path + @"\EXAMCENTER.BELVIFEN\" + DIRFile ; 
            CheckPathInFolder(Path + @"EXAMCENTER.BELVIFEN\", SourceFilePath);
            if (File.Exists(SourceFilePath))
            {
                strReturn = SourceFilePath;
            }

            return strReturn;
        }

        /// <summary>
        /// Reads the CSV named after the last segment of DIRADD from its EXAM folder, decrypts it,
        /// and returns its lines joined with "%7C", the URL encoding of '|'. Example: DIRADD
        /// "\E01\P02" reads ...\EXAMCENTER.BELVIFEN\E01\P02\EXAM\P02.csv. A missing or empty file
        /// gives an empty string.
        /// </summary>
        public static string GetExamSkillTBList( string DIRADD )
        {
            string strResult = "";
            string Path = ObraBex.Common.GetExamSetting("ExamMang", "DataFolder", @"C:\ExamMang.belvifen\DATA\");
            if (!Path.EndsWith(@"\")) Path += @"\";

            string SourceFilePath = Path + @"EXAMCENTER.BELVIFEN" + DIRADD + @"\EXAM\" + DIRADD.Substring(DIRADD.LastIndexOf(@"\") + 1).Trim() + ".csv" ;
            if (File.Exists(SourceFilePath))
            {
                string strReturn = "";
                // Encoding.Default on .NET Framework is the system ANSI code page, so the file is
                // read in the server's locale encoding.
                strReturn = File.ReadAllText(SourceFilePath, Encoding.Default);
                if (strReturn != "")
                {
                    // Line breaks in the stored file are removed before decrypting, so the
                    // encrypted text is treated as one continuous string. The line breaks handled
                    // next are the ones inside the decrypted text.
                    strReturn = strReturn.Replace(Environment.NewLine, "");
                    strResult = CommonFunction.DoEnDecrypt(strReturn, false);
                    // A separator is appended before the replacement and all trailing ones are
                    // trimmed afterwards, which removes any number of trailing line breaks.
                    // Example: decrypted "a\r\nb\r\n" becomes "a\r\nb\r\n%7C", then "a%7Cb%7C%7C",
                    // and the loop cuts it to "a%7Cb".
                    strResult += "%7C";
                    strResult = strResult.Replace("\r\n", "%7C");
                    while (strResult.EndsWith("%7C"))
                    {
                        // Each pass removes exactly the three characters of one "%7C", so a
                        // decrypted text made only of line breaks ends up empty.
                        strResult = strResult.Substring(0, strResult.Length - 3);
                    }
                }
            }

            return strResult;
        }
        /// <summary>
        /// Returns SCRCenterFolder\{DIRADD}.7z and, when that archive is absent, compresses the
        /// folder SCRCenterFolder\{DIRADD} into it. Here DIRADD has no leading backslash because it
        /// follows the root directly. Example: with SCRCenterFolder C:\SCRCenter\, DIRADD "E01\P02"
        /// gives C:\SCRCenter\E01\P02.7z, and "P02.7Z|" is added to the list passed to
        /// DoCompressDir.
        /// </summary>
        public static String GetSCRFilePath( string DIRADD )
        {
            string strReturn = "";
            var Path = ObraBex.Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\");
            if (!Path.EndsWith(@"\")) Path += @"\";

            string SourceFilePath = Path + DIRADD + ".7z";
            // DIRADD decides both the folder to compress and the archive path, so each is checked
            // before either is used.
            CheckPathInFolder(Path, Path + DIRADD);
            CheckPathInFolder(Path, SourceFilePath);
            if (File.Exists(SourceFilePath))
            {
                strReturn = SourceFilePath;
            }
            else if (ObraBex.Common.DoCompressDir(Path + DIRADD, SourceFilePath,
                    _ExceptFiles +  DIRADD.Substring(DIRADD.LastIndexOf(@"\") + 1).Trim() + ".7Z|", "", 3, true) == 1)
            {
                strReturn = SourceFilePath;
            }
            
            return strReturn;
        }
        /// <summary>
        /// Returns the PDF named after the last segment of DIRADD inside that folder, or an empty
        /// string when the file does not exist; nothing is built. Example: DIRADD "\E01\P02" gives
        /// ...\EXAMCENTER.BELVIFEN\E01\P02\P02.PDF.
        /// </summary>
        public static String GetExamPDFFilePath(string DIRADD)
        {
            string strReturn = "";
            string Path = ObraBex.Common.GetExamSetting("ExamMang", "DataFolder", @"C:\ExamMang.belvifen\DATA\");
            if (!Path.EndsWith(@"\")) Path += @"\";

            string SourceFilePath = Path + "EXAMCENTER.BELVIFEN" + DIRADD;
            // The split runs on the joined path rather than on DIRADD. With an empty DIRADD the
            // last segment is therefore "EXAMCENTER.BELVIFEN". A DIRADD ending in a backslash
            // leaves an empty last segment and a file name of just ".PDF".
            string[] DIRArr = SourceFilePath.Split('\\');
            string strFile = DIRArr[DIRArr.Length - 1];
            SourceFilePath = SourceFilePath + @"\" + strFile + ".PDF";
            CheckPathInFolder(Path + @"EXAMCENTER.BELVIFEN\", SourceFilePath);
            
            if (File.Exists(SourceFilePath))
            {
                strReturn = SourceFilePath;
            }
            else {
                strReturn = "";
            }

            return strReturn;
        }


        /// <summary>
        /// Returns DataFolder\UPDATE\BELVIFENExam.ini without checking that the file exists.
        /// </summary>
        public static String GetExamINIFilePath()
        {
            string strReturn = ObraBex.Common.GetExamSetting("ExamMang", "DataFolder", @"C:\ExamMang.belvifen\DATA\");
            if (!strReturn.EndsWith(@"\")) strReturn += @"\";

            return strReturn + "UPDATE\\" + "BELVIFENExam.ini";
        }

        /// <summary>
        /// Returns SCRCenterFolder\TestResult\{DIRADD} when that file exists, else an empty string.
        /// This is the tree UploadDATFile writes to as TestResult\{ExamNo}\{FileName}, so DIRADD
        /// there is ExamNo and FileName joined by a backslash.
        /// </summary>
        public static String GetSCRDATFile(string DIRADD)
        {
            String Path = "";
            String strReturn = "";

            Path = ObraBex.Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\");
            if (!Path.EndsWith(@"\")) Path += @"\";

            String SourceFilePath = Path + @"TestResult\" + DIRADD;
            CheckPathInFolder(Path + @"TestResult\", SourceFilePath);
            if (File.Exists(SourceFilePath))
            {
                strReturn = SourceFilePath;
            }

            return strReturn;
        }

        /// <summary>
        /// Deserializes the JSON text of oInputFilter into UploadANSFilter. It reports whether
        /// SCRCenterFolder\{ExamNo}\{ExamPaperNo}\{FileName} exists, the same layout UploadANSFile
        /// writes to.
        /// </summary>
        public static bool IsLastSCRExisted(Object oInputFilter)
        {
            JavaScriptSerializer JSserializer = new JavaScriptSerializer();
            // JavaScriptSerializer limits input to 2,097,152 characters unless MaxJsonLength is
            // raised. Every deserializer in this class sets it to int.MaxValue so large filters
            // still parse.
            JSserializer.MaxJsonLength = int.MaxValue;
            // oInputFilter.ToString() must produce the JSON text; a null argument throws
            // NullReferenceException here.
            var filter = JSserializer.Deserialize<UploadANSFilter>(oInputFilter.ToString());

            var Path = ObraBex.Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\");
            if (!Path.EndsWith(@"\")) Path += @"\";
            var DIR = Path + @filter.ExamNo + @"\" + @filter.ExamPaperNo + @"\" + @filter.FileName;
            if (File.Exists(DIR))
            {
                return true;
            }
            
            return false;
        }


        #region DIGITAL SCR UploadANSFile 파일로 업로드

        /// <summary>
        /// 파일로 업로드 OA용
        /// </summary>
        /// <param name="oInputFilter"></param>
        public static void UploadOAANS(Object oInputFilter)
        {
            
            // Fetches an OA answer file from the URL in filter.SourcePath and stores it as
            // SCRCenterFolder\{ExamNo}\{ExamPaperNo}\{ID}\{FileName}, one folder per ID. The file
            // is downloaded first to {FileName without extension}.tmp in the same folder and then
            // moved over the target. The client host derived from SourcePath is reported to
            // ManagerService as 0 on success or -1 on each failure path.
            JavaScriptSerializer JSserializer = new JavaScriptSerializer();
            JSserializer.MaxJsonLength = int.MaxValue;
            var filter = JSserializer.Deserialize<UploadANSFilter>(oInputFilter.ToString());

            var Path = ObraBex.Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\");
            if (!Path.EndsWith(@"\")) Path += @"\";

            var sTargetDir = Path + @"" + @filter.ExamNo + @"\" + @filter.ExamPaperNo + @"\"+ @filter.ID + @"\";
            // The folder is checked before CreateDirectory, so an ExamNo, ExamPaperNo or ID that
            // climbs out of the root is rejected before any folder is made.
            CheckPathInFolder(Path, sTargetDir);

            //디렉토리 없으면 만들어
            if (!Directory.Exists(sTargetDir)) Directory.CreateDirectory(sTargetDir);

            string sTargetFile = sTargetDir + @filter.FileName;
            // FileName is checked against the ID folder separately, because it can carry its own
            // separators or "..".
            CheckPathInFolder(sTargetDir, sTargetFile);

            // A leftover .tmp from an earlier attempt is deleted, so the existence test after the
            // download reflects only this download.
            if (File.Exists(sTargetDir + System.IO.Path.GetFileNameWithoutExtension(sTargetFile) + ".tmp")) File.Delete(sTargetDir + System.IO.Path.GetFileNameWithoutExtension(sTargetFile) + ".tmp");

            string ClientIP = filter.SourcePath.Replace("http://","");
            
            if (ClientIP != "") ClientIP = ClientIP.Substring(0, ClientIP.Length - 1);
            // The > 0 test leaves a string unchanged when it has no ':' or starts with one.
            if (ClientIP != "" && ClientIP.LastIndexOf(":") > 0) ClientIP = ClientIP.Substring(0, ClientIP.LastIndexOf(":"));
                
            try
            {
                // The download goes to the .tmp name, so an existing target file stays intact if
                // the transfer throws.
                ObraBex.Common.DownloadFile(filter.SourcePath ,sTargetDir + System.IO.Path.GetFileNameWithoutExtension(sTargetFile) + ".tmp");

                if (File.Exists(sTargetDir + System.IO.Path.GetFileNameWithoutExtension(sTargetFile) + ".tmp"))
                {
                    try
                    {
                        // File.Move throws IOException when the destination exists, so the old
                        // target is deleted first. Between the delete and the move, no target file
                        // exists.
                        if (File.Exists(sTargetFile)) File.Delete(sTargetFile);
                        File.Move(sTargetDir + System.IO.Path.GetFileNameWithoutExtension(sTargetFile) + ".tmp", sTargetFile);
                        // Status 0 is recorded only after the file is in place under its final
                        // name.
                        ManagerService.UpdateStatus_logClientCheck(ClientIP, 0);
                    }
                    catch (Exception ex) {
                        // Delete or move failures are recorded as -1 and written to the console
                        // but not thrown, so the caller sees the call complete normally.
                        ManagerService.UpdateStatus_logClientCheck(ClientIP, -1);
                        Console.WriteLine(ex.Message);
                    }
                }
                else {
                    // The download returned without producing the .tmp file, which is recorded as
                    // -1 without an exception.
                    ManagerService.UpdateStatus_logClientCheck(ClientIP, -1);
                }
            }
            catch (Exception ex)
            {
                // Download exceptions are recorded as -1 and then rethrown to the caller.
                ManagerService.UpdateStatus_logClientCheck(ClientIP, -1);
                throw ex;
            }
        }


        /// <summary>
        /// 파일로 업로드 OA용
        /// </summary>
        /// <param name="httpRequest"></param>
        /// <returns></returns>
        public static async Task UploadOAANSAsync(HttpRequestMessage httpRequest)
        {
            // Multipart form of UploadOAANS. The request must carry a FILTER part with the JSON
            // filter and a FILENAME part whose body is the file; MultipartMemoryStreamProvider
            // buffers both in memory. Target layout, .tmp naming, replacement and status codes
            // match UploadOAANS. Nothing is reported when the .tmp file is absent after writing.
            JavaScriptSerializer JSserializer = new JavaScriptSerializer();
            JSserializer.MaxJsonLength = int.MaxValue;

            UploadANSFilter filter = null;

            MultipartMemoryStreamProvider provider = new MultipartMemoryStreamProvider();
            await httpRequest.Content.ReadAsMultipartAsync(provider);

            // Parts are matched by the Name in their Content-Disposition header, and the first one
            // named exactly "FILTER" is used. If there is none, FirstOrDefault yields null and the
            // read on the next line throws.
            var FILTERContent = provider.Contents.Where(x => x.Headers.ContentDisposition.Name == "FILTER").FirstOrDefault();
            string filterText = await FILTERContent.ReadAsStringAsync();
            // Null and empty text both throw before any folder is touched; any other text goes to
            // the deserializer.
            switch (filterText)
            {
                case null:
                case "":
                    throw new Exception("FILTER is empty.");
                default:
                    filter = JSserializer.Deserialize<UploadANSFilter>(filterText);
                    break;
            }

            var Path = ObraBex.Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\");
            if (!Path.EndsWith(@"\")) Path += @"\";

            var sTargetDir = Path + @"" + @filter.ExamNo + @"\" + @filter.ExamPaperNo + @"\" + @filter.ID + @"\";
            CheckPathInFolder(Path, sTargetDir);

            //디렉토리 없으면 만들어
            if (!Directory.Exists(sTargetDir)) Directory.CreateDirectory(sTargetDir);

            string sTargetFile = sTargetDir + @filter.FileName;
            CheckPathInFolder(sTargetDir, sTargetFile);
            // The temp path keeps the target's folder and base name with a .tmp extension; for
            // example, answer.dat stages as answer.tmp in the same ID folder.
            string sTempFile = sTargetDir + System.IO.Path.GetFileNameWithoutExtension(sTargetFile) + ".tmp";
            if (File.Exists(sTempFile)) File.Delete(sTempFile);


            // Host extraction works as in UploadOAANS.
            var newIP = filter.SourcePath.Replace("http://", "");

            if (newIP != "") newIP = newIP.Substring(0, newIP.Length - 1);
            if (newIP != "" && newIP.LastIndexOf(":") > 0) newIP = newIP.Substring(0, newIP.LastIndexOf(":"));
            try
            {
                // Reading and writing happen inside the try, so any failure here still reports -1
                // before the exception is rethrown.
                HttpContent httpContent = provider.Contents.Where(x => x.Headers.ContentDisposition.Name == "FILENAME").FirstOrDefault();

                string fileName = httpContent.Headers.ContentDisposition.FileName.Trim(new Char[] { '"' });
                // The stored file is named from filter.FileName; the part's body is read whole
                // into a byte array.
                byte[] contentBuffer = await httpContent.ReadAsByteArrayAsync();

                // FileMode.Create truncates any existing temp file. The using block closes the
                // stream before the existence test and the move, which need the handle released.
                using (Stream fileStream = new FileStream(sTempFile, FileMode.Create, FileAccess.Write))
                {
                    await fileStream.WriteAsync(contentBuffer, 0, contentBuffer.Length);
                }

                if (File.Exists(sTempFile))
                {
                    try
                    {
                        if (File.Exists(sTargetFile)) File.Delete(sTargetFile);
                        File.Move(sTempFile, sTargetFile);
                        ManagerService.UpdateStatus_logClientCheck(newIP, 0);
                    }
                    catch (Exception ex)
                    {
                        ManagerService.UpdateStatus_logClientCheck(newIP, -1);
                        Console.WriteLine(ex.Message);
                    }
                }

            }
            catch (Exception ex)
            {
                ManagerService.UpdateStatus_logClientCheck(newIP, -1);
                throw ex;
            }
        }
        /// <summary>
        /// 파일로 업로드
        /// </summary>
        /// <param name="oInputFilter"></param>
        public static void UploadANSFile(Object oInputFilter)
        {
            // Uses the same download-and-replace flow as UploadOAANS, but the file goes directly
            // into SCRCenterFolder\{ExamNo}\{ExamPaperNo}\ with no per-ID folder. The temp name is
            // {ID}_{HHmmss}.tmp; for example, ID "S01" at 14:03:09 gives S01_140309.tmp. Two
            // uploads with the same ID in the same second share one temp name.
            JavaScriptSerializer JSserializer = new JavaScriptSerializer();
            JSserializer.MaxJsonLength = int.MaxValue;
            var filter = JSserializer.Deserialize<UploadANSFilter>(oInputFilter.ToString());

            var Path = ObraBex.Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\");
            if (!Path.EndsWith(@"\")) Path += @"\";

            var sTargetDir = Path + @"" + @filter.ExamNo + @"\" + @filter.ExamPaperNo + @"\";
            CheckPathInFolder(Path, sTargetDir);

            //디렉토리 없으면 만들어
            if (!Directory.Exists(sTargetDir)) Directory.CreateDirectory(sTargetDir);

            string sTargetFile = sTargetDir + @filter.FileName;
            // HHmmss is the 24-hour time to the second. The temp path is checked separately
            // because ID is caller input.
            string sTempFile = sTargetDir + @filter.ID + "_" + DateTime.Now.ToString("HHmmss") + ".tmp";
            CheckPathInFolder(sTargetDir, sTargetFile);
            CheckPathInFolder(sTargetDir, sTempFile);

            if (File.Exists(sTempFile)) File.Delete(sTempFile);

            var newIP = filter.SourcePath.Replace("http://", "");
            if (newIP != "") newIP = newIP.Substring(0, newIP.Length - 1);
            if (newIP != "" && newIP.LastIndexOf(":") > 0) newIP = newIP.Substring(0, newIP.LastIndexOf(":"));
            try
            {
                // ObraBex.Common.DownloadFile fetches from SourcePath; its result is judged only
                // by whether the temp file exists afterwards.
                ObraBex.Common.DownloadFile(filter.SourcePath, sTempFile);

                if (File.Exists(sTempFile))
                {
                    try
                    {
                        if (File.Exists(sTargetFile)) File.Delete(sTargetFile);
                        // The temp file is renamed rather than copied, so no temp file remains
                        // after a successful replacement.
                        File.Move(sTempFile, sTargetFile);

                        ManagerService.UpdateStatus_logClientCheck(newIP, 0);
                    }
                    catch (Exception ex)
                    {
                        ManagerService.UpdateStatus_logClientCheck(newIP, -1);
                        Console.WriteLine(ex.Message);
                    }
                }
                else
                {
                    // No temp file after the download is treated as a failure and reported as -1.
                    ManagerService.UpdateStatus_logClientCheck(newIP, -1);
                }
            }
            catch (Exception ex)
            {
                ManagerService.UpdateStatus_logClientCheck(newIP, -1);
                throw ex;
            }
        }


        /// <summary>
        /// 파일로 업로드
        /// </summary>
        /// <param name="httpRequest"></param>
        /// <returns></returns>
        public static async Task UploadANSFileAsync(HttpRequestMessage httpRequest)
        {
            // Multipart counterpart of UploadANSFile. The FILTER part gives the folder and names,
            // and the FILENAME part gives the bytes. The file is staged as {ID}_{HHmmss}.tmp in
            // the ExamPaperNo folder before it replaces {FileName}.
            JavaScriptSerializer JSserializer = new JavaScriptSerializer();
            JSserializer.MaxJsonLength = int.MaxValue;

            UploadANSFilter filter = null;

            MultipartMemoryStreamProvider provider = new MultipartMemoryStreamProvider();
            await httpRequest.Content.ReadAsMultipartAsync(provider);

            var FILTERContent = provider.Contents.Where(x => x.Headers.ContentDisposition.Name == "FILTER").FirstOrDefault();
            string filterText = await FILTERContent.ReadAsStringAsync();
            switch (filterText)
            {
                case null:
                case "":
                    throw new Exception("FILTER is empty.");
                default:
                    filter = JSserializer.Deserialize<UploadANSFilter>(filterText);
                    break;
            }

            var Path = ObraBex.Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\");
            if (!Path.EndsWith(@"\")) Path += @"\";

            // There is no ID level here, unlike UploadOAANSAsync; all files of one exam paper
            // share a folder.
            var sTargetDir = Path + @"" + @filter.ExamNo + @"\" + @filter.ExamPaperNo + @"\" ;
            CheckPathInFolder(Path, sTargetDir);

            //디렉토리 없으면 만들어
            if (!Directory.Exists(sTargetDir)) Directory.CreateDirectory(sTargetDir);

            string sTargetFile = sTargetDir + @filter.FileName;
            string sTempFile = sTargetDir + @filter.ID + "_" + DateTime.Now.ToString("HHmmss") + ".tmp";
            CheckPathInFolder(sTargetDir, sTargetFile);
            CheckPathInFolder(sTargetDir, sTempFile);
            
            if (File.Exists(sTempFile)) File.Delete(sTempFile);
            
            var newIP = filter.SourcePath.Replace("http://", "");
        
            if (newIP != "") newIP = newIP.Substring(0, newIP.Length - 1);
            if (newIP != "" && newIP.LastIndexOf(":") > 0) newIP = newIP.Substring(0, newIP.LastIndexOf(":"));
            try
            {
                HttpContent httpContent = provider.Contents.Where(x => x.Headers.ContentDisposition.Name == "FILENAME").FirstOrDefault();

                string fileName = httpContent.Headers.ContentDisposition.FileName.Trim(new Char[] { '"' });
                byte[] contentBuffer = await httpContent.ReadAsByteArrayAsync();

                using (Stream fileStream = new FileStream(sTempFile, FileMode.Create, FileAccess.Write))
                {
                    await fileStream.WriteAsync(contentBuffer, 0, contentBuffer.Length);
                }

                if (File.Exists(sTempFile))
                {
                    try
                    {
                        if (File.Exists(sTargetFile)) File.Delete(sTargetFile);
                        File.Move(sTempFile, sTargetFile);
                        ManagerService.UpdateStatus_logClientCheck(newIP, 0);
                    }
                    catch (Exception ex)
                    {
                        ManagerService.UpdateStatus_logClientCheck(newIP, -1);
                        Console.WriteLine(ex.Message);
                    }
                }

            }
            catch (Exception ex)
            {
                ManagerService.UpdateStatus_logClientCheck(newIP, -1);
                throw ex;
            }
        }
        #endregion 파일로 업로드

        #region DIGITAL SCR UploadDATFile 파일로 업로드

        /// <summary>
        /// 파일로 업로드
        /// </summary>
        /// <param name="oInputFilter"></param>
        public static void UploadDATFile(Object oInputFilter)
        {
            // Stores a result (DAT) file as SCRCenterFolder\TestResult\{ExamNo}\{FileName},
            // downloading it from SourcePath first to {ID}DAT_{HHmmss}.tmp, e.g.
            // S01DAT_140309.tmp. GetSCRDATFile reads from this same TestResult tree. Status
            // reporting matches UploadANSFile, except that nothing is reported when the download
            // leaves no temp file.
            JavaScriptSerializer JSserializer = new JavaScriptSerializer();
            JSserializer.MaxJsonLength = int.MaxValue;
            var filter = JSserializer.Deserialize<UploadANSFilter>(oInputFilter.ToString());

            var Path = ObraBex.Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\");
            if (!Path.EndsWith(@"\")) Path += @"\";

            // Result files sit under TestResult and are grouped only by ExamNo, with no
            // ExamPaperNo or ID folder.
            var sTargetDir = Path + @"TestResult\" + @filter.ExamNo + @"\" ;
            CheckPathInFolder(Path, sTargetDir);

            //디렉토리 없으면 만들어
            if (!Directory.Exists(sTargetDir)) Directory.CreateDirectory(sTargetDir);

            string sTargetFile = sTargetDir + @filter.FileName;
            string sTempFile = sTargetDir + @filter.ID + "DAT_" + DateTime.Now.ToString("HHmmss") + ".tmp";
            CheckPathInFolder(sTargetDir, sTargetFile);
            CheckPathInFolder(sTargetDir, sTempFile);

            if (File.Exists(sTempFile)) File.Delete(sTempFile);


            String ClientIP = filter.SourcePath.Replace("http://", "");
            if (ClientIP != "") ClientIP = ClientIP.Substring(0, ClientIP.Length - 1);
            if (ClientIP != "" && ClientIP.LastIndexOf(":") > 0) ClientIP = ClientIP.Substring(0, ClientIP.LastIndexOf(":"));
            try
            {
                ObraBex.Common.DownloadFile(filter.SourcePath, sTempFile);

                if (File.Exists(sTempFile))
                {
                    try
                    {
                        if (File.Exists(sTargetFile)) File.Delete(sTargetFile);
                        File.Move(sTempFile, sTargetFile);
                        ManagerService.UpdateStatus_logClientCheck(ClientIP, 0);
                    }
                    catch (Exception ex)
                    {
                        ManagerService.UpdateStatus_logClientCheck(ClientIP, -1);
                        Console.WriteLine(ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                ManagerService.UpdateStatus_logClientCheck(ClientIP, -1);
                throw ex;
            }
        }
        

        /// <summary>
        /// Multipart counterpart of UploadDATFile with the same folder, temp naming and status
        /// codes; the bytes come from the FILENAME part.
        /// </summary>
        public static async Task UploadDATFileAsync(HttpRequestMessage httpRequest)
        {
            JavaScriptSerializer JSserializer = new JavaScriptSerializer();
            JSserializer.MaxJsonLength = int.MaxValue;

            UploadANSFilter filter = null;

            MultipartMemoryStreamProvider provider = new MultipartMemoryStreamProvider();
            await httpRequest.Content.ReadAsMultipartAsync(provider);

            var FILTERContent = provider.Contents.Where(x => x.Headers.ContentDisposition.Name == "FILTER").FirstOrDefault();
            string filterText = await FILTERContent.ReadAsStringAsync();
            switch (filterText)
            {
                case null:
                case "":
                    throw new Exception("FILTER is empty.");
                default:
                    filter = JSserializer.Deserialize<UploadANSFilter>(filterText);
                    break;
            }

            var Path = ObraBex.Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\");
            if (!Path.EndsWith(@"\")) Path += @"\";

            var sTargetDir = Path + @"TestResult\" + @filter.ExamNo + @"\";
            CheckPathInFolder(Path, sTargetDir);

            //디렉토리 없으면 만들어
            if (!Directory.Exists(sTargetDir)) Directory.CreateDirectory(sTargetDir);

            string sTargetFile = sTargetDir + @filter.FileName;
            string sTempFile = sTargetDir + @filter.ID + "DAT_" + DateTime.Now.ToString("HHmmss") + ".tmp";
            CheckPathInFolder(sTargetDir, sTargetFile);
            CheckPathInFolder(sTargetDir, sTempFile);
            
            if (File.Exists(sTempFile)) File.Delete(sTempFile);

            var newIP = filter.SourcePath.Replace("http://", "");
            if (newIP != "") newIP = newIP.Substring(0, newIP.Length - 1);
            if (newIP != "" && newIP.LastIndexOf(":") > 0) newIP = newIP.Substring(0, newIP.LastIndexOf(":"));
            try
            {
                HttpContent httpContent = provider.Contents.Where(x => x.Headers.ContentDisposition.Name == "FILENAME").FirstOrDefault();

                string fileName = httpContent.Headers.ContentDisposition.FileName.Trim(new Char[] { '"' });
                byte[] contentBuffer = await httpContent.ReadAsByteArrayAsync();

                using (Stream fileStream = new FileStream(sTempFile, FileMode.Create, FileAccess.Write))
                {
                    await fileStream.WriteAsync(contentBuffer, 0, contentBuffer.Length);
                }

                if (File.Exists(sTempFile))
                {
                    try
                    {
                        if (File.Exists(sTargetFile)) File.Delete(sTargetFile);
                        File.Move(sTempFile, sTargetFile);
                        ManagerService.UpdateStatus_logClientCheck(newIP, 0);
                    }
                    catch (Exception ex)
                    {
                        ManagerService.UpdateStatus_logClientCheck(newIP, -1);
                        Console.WriteLine(ex.Message);
                    }
                }
            }  
            catch (Exception ex)
            {
                ManagerService.UpdateStatus_logClientCheck(newIP, -1);
                throw ex;
            }
        }
        #endregion 파일로 업로드

        #region DIGITAL SCR UploadScoreReport 파일로 업로드

        /// <summary>
        /// 파일로 업로드
        /// </summary>
        /// <param name="oInputFilter"></param>
        public static void UploadScoreReport(Object oInputFilter)
        {
            // Stores a score report as SCRCenterFolder\ScorePaper\{ExamNo}\{FileName}. The temp
            // name {ID}_{HHmmss} has no extension; otherwise the flow follows UploadDATFile.
            JavaScriptSerializer JSserializer = new JavaScriptSerializer();
            JSserializer.MaxJsonLength = int.MaxValue;
            var filter = JSserializer.Deserialize<UploadANSFilter>(oInputFilter.ToString());

            var Path = ObraBex.Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\");
            if (!Path.EndsWith(@"\")) Path += @"\";

            var sTargetDir = Path + @"ScorePaper\" + @filter.ExamNo + @"\";
            CheckPathInFolder(Path, sTargetDir);

            //디렉토리 없으면 만들어
            if (!Directory.Exists(sTargetDir)) Directory.CreateDirectory(sTargetDir);

            string sTargetFile = sTargetDir + @filter.FileName;
            string sTempFile = sTargetDir + @filter.ID + "_" + DateTime.Now.ToString("HHmmss");
            CheckPathInFolder(sTargetDir, sTargetFile);
            CheckPathInFolder(sTargetDir, sTempFile);

            if (File.Exists(sTempFile)) File.Delete(sTempFile);

            String ClientIP = filter.SourcePath.Replace("http://", "");
            if (ClientIP != "") ClientIP = ClientIP.Substring(0, ClientIP.Length - 1);
            if (ClientIP != "" && ClientIP.LastIndexOf(":") > 0) ClientIP = ClientIP.Substring(0, ClientIP.LastIndexOf(":"));
            try
            {
                ObraBex.Common.DownloadFile(filter.SourcePath, sTempFile);

                if (File.Exists(sTempFile))
                {
                    try
                    {
                        if (File.Exists(sTargetFile)) File.Delete(sTargetFile);
                        File.Move(sTempFile, sTargetFile);
                        ManagerService.UpdateStatus_logClientCheck(ClientIP, 0);
                    }
                    catch (Exception ex)
                    {
                        ManagerService.UpdateStatus_logClientCheck(ClientIP, -1);
                        Console.WriteLine(ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                ManagerService.UpdateStatus_logClientCheck(ClientIP, -1);
                throw ex;
            }
        }

        /// <summary>
        /// Multipart counterpart of UploadScoreReport. FILTER supplies ExamNo, ID, FileName and
        /// SourcePath, and FILENAME supplies the bytes staged under ScorePaper\{ExamNo}.
        /// </summary>
        public static async Task UploadScoreReportAsync(HttpRequestMessage httpRequest)
        {
            JavaScriptSerializer JSserializer = new JavaScriptSerializer();
            JSserializer.MaxJsonLength = int.MaxValue;

            UploadANSFilter filter = null;

            MultipartMemoryStreamProvider provider = new MultipartMemoryStreamProvider();
            await httpRequest.Content.ReadAsMultipartAsync(provider);

            var FILTERContent = provider.Contents.Where(x => x.Headers.ContentDisposition.Name == "FILTER").FirstOrDefault();
            string filterText = await FILTERContent.ReadAsStringAsync();
            switch (filterText)
            {
                case null:
                case "":
                    throw new Exception("FILTER is empty.");
                default:
                    filter = JSserializer.Deserialize<UploadANSFilter>(filterText);
                    break;
            }

            var Path = ObraBex.Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\");
            if (!Path.EndsWith(@"\")) Path += @"\";

            var sTargetDir = Path + @"ScorePaper\" + @filter.ExamNo + @"\";
            CheckPathInFolder(Path, sTargetDir);

            //디렉토리 없으면 만들어
            if (!Directory.Exists(sTargetDir)) Directory.CreateDirectory(sTargetDir);

            string sTargetFile = sTargetDir + @filter.FileName;
            string sTempFile = sTargetDir + @filter.ID + "_" + DateTime.Now.ToString("HHmmss");
            CheckPathInFolder(sTargetDir, sTargetFile);
            CheckPathInFolder(sTargetDir, sTempFile);

            if (File.Exists(sTempFile)) File.Delete(sTempFile);

            var newIP = filter.SourcePath.Replace("http://", "");
            if (newIP != "") newIP = newIP.Substring(0, newIP.Length - 1);
            if (newIP != "" && newIP.LastIndexOf(":") > 0) newIP = newIP.Substring(0, newIP.LastIndexOf(":"));

            // Path.Combine returns filter.FileName itself when it is rooted, and otherwise the
            // same string the earlier concatenation produced. The check on the next line then
            // rejects a rooted name outside sTargetDir.
            sTargetFile = System.IO.Path.Combine(sTargetDir, @filter.FileName);
            CheckPathInFolder(sTargetDir, sTargetFile);
            try
            {
                HttpContent httpContent = provider.Contents.Where(x => x.Headers.ContentDisposition.Name == "FILENAME").FirstOrDefault();

                string fileName = httpContent.Headers.ContentDisposition.FileName.Trim(new Char[] { '"' });
                byte[] contentBuffer = await httpContent.ReadAsByteArrayAsync();

                using (Stream fileStream = new FileStream(sTempFile, FileMode.Create, FileAccess.Write))
                {
                    await fileStream.WriteAsync(contentBuffer, 0, contentBuffer.Length);
                }

                if (File.Exists(sTempFile))
                {
                    try
                    {
                        if (File.Exists(sTargetFile)) File.Delete(sTargetFile);
                        File.Move(sTempFile, sTargetFile);
                        ManagerService.UpdateStatus_logClientCheck(newIP, 0);
                    }
                    catch (Exception ex)
                    {
                        ManagerService.UpdateStatus_logClientCheck(newIP, -1);
                        Console.WriteLine(ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                ManagerService.UpdateStatus_logClientCheck(newIP, -1);
                throw ex;
            }
        }
        /// <summary>
        /// Writes the FILENAME part of an already-read multipart provider to sTempFile, moves it
        /// over sTargetFile, and reports 0 or -1 for ClientIP. These are the steps the Async upload
        /// methods perform inline. As an async void method it returns no task, so a caller cannot
        /// await its completion.
        /// </summary>
        private static async void ReceiveFileByHttpContent(MultipartMemoryStreamProvider provider, string sTargetFile, string sTempFile, string ClientIP)
        {
            HttpContent httpContent2 = provider.Contents.Where(x => x.Headers.ContentDisposition.Name == "FILENAME").FirstOrDefault();

            string fileName = httpContent2.Headers.ContentDisposition.FileName.Trim(new Char[] { '"' });
            byte[] contentBuffer = await httpContent2.ReadAsByteArrayAsync();

            using (Stream fileStream = new FileStream(sTempFile, FileMode.Create, FileAccess.Write))
            {
                await fileStream.WriteAsync(contentBuffer, 0, contentBuffer.Length);
            }

            if (File.Exists(sTempFile))
            {
                try
                {
                    if (File.Exists(sTargetFile)) File.Delete(sTargetFile);
                    File.Move(sTempFile, sTargetFile);
                    ManagerService.UpdateStatus_logClientCheck(ClientIP, 0);
                }
                catch (Exception ex)
                {
                    ManagerService.UpdateStatus_logClientCheck(ClientIP, -1);
                    Console.WriteLine(ex.Message);
                }
            }
        }
        #endregion 파일로 업로드


        #region DIGITAL SCR 키오스크 로그(History) 및 OA 연결상태 점검 로그

        /// <summary>
        /// 키오스크 이력을 파일로 업로드
        /// </summary>
        /// <param name="oInputFilter"></param>
        public static void UploadCheckLog(Object oInputFilter)
        {
            // Stores a kiosk history log fetched from SourcePath as
            // ConnecTest\{PCName}_{IPAddress}.log, replacing the previous log for that PC and
            // address. It writes ClientVersion to {PCName}_{IPAddress}_Version.txt when one is
            // given. The filter type here is ClientCheckFilter, and no status is sent to
            // ManagerService.
            JavaScriptSerializer JSserializer = new JavaScriptSerializer();
            JSserializer.MaxJsonLength = int.MaxValue;
            var filter = JSserializer.Deserialize<ClientCheckFilter>(oInputFilter.ToString());

            var Path = ObraBex.Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\");
            if (!Path.EndsWith(@"\")) Path += @"\";

            // The ConnecTest folder name is fixed, so only the file names built from the filter
            // are checked below.
            var sTargetDir = Path + "ConnecTest\\";

            //디렉토리 없으면 만들어
            if (!Directory.Exists(sTargetDir)) Directory.CreateDirectory(sTargetDir);

            string sTargetFile = sTargetDir + @filter.PCName + "_" + @filter.IPAddress + ".log"; //파일덮어쓰기
            string sTempFile = sTargetDir + @filter.IPAddress + "_" + DateTime.Now.ToString("HHmmss"); //파일덮어쓰기
            CheckPathInFolder(sTargetDir, sTargetFile);
            CheckPathInFolder(sTargetDir, sTempFile);

            if (File.Exists(sTempFile)) File.Delete(sTempFile);

            // This download is outside any try, so its exceptions go straight to the caller and
            // the version file is not written.
            ObraBex.Common.DownloadFile(filter.SourcePath, sTempFile);

            if (File.Exists(sTempFile))
            {
                try
                {
                    if (File.Exists(sTargetFile)) File.Delete(sTargetFile);
                    File.Move(sTempFile, sTargetFile);
                }
                catch (Exception ex)
                {
                    // A failure replacing the log is only written to the console; the version step
                    // still runs.
                    Console.WriteLine(ex.Message);
                }
            }


            try
            {
                // A null or empty ClientVersion leaves any existing version file untouched.
                // Otherwise the file is overwritten in the system ANSI encoding.
                if (filter.ClientVersion != null && filter.ClientVersion != "")
                {
                    CheckPathInFolder(sTargetDir, @sTargetDir + @filter.PCName + "_" + @filter.IPAddress + "_Version.txt");
                    File.WriteAllText(@sTargetDir + @filter.PCName + "_" + @filter.IPAddress + "_Version.txt", filter.ClientVersion, System.Text.Encoding.Default);
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
            }
        }
        /// <summary>
        /// Multipart version of UploadCheckLog. The stored log is named from the FILENAME part's
        /// Content-Disposition file name rather than from a filter. The CLIENTVERSION part's text
        /// goes into a file named by that part's own file name. There is no FILTER part and no
        /// status reporting.
        /// </summary>
        public static async Task UploadCheckLogByHttpContent(HttpRequestMessage httpRequest)
        {
            var Path = ObraBex.Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\");
            if (!Path.EndsWith(@"\")) Path += @"\";

            var sTargetDir = Path + "ConnecTest\\";

            //디렉토리 없으면 만들어
            if (!Directory.Exists(sTargetDir)) Directory.CreateDirectory(sTargetDir);

            string sTargetFile = "";
            string sTempFile = "";

            try
            {
                MultipartMemoryStreamProvider provider = new MultipartMemoryStreamProvider();
                await httpRequest.Content.ReadAsMultipartAsync(provider);


                HttpContent httpContent = provider.Contents.Where(x => x.Headers.ContentDisposition.Name == "FILENAME").FirstOrDefault();

                string fileName = httpContent.Headers.ContentDisposition.FileName.Trim(new Char[] { '"' });
                // The header name, with its quotes trimmed, is combined with ConnecTest and
                // checked before any bytes are written.
                sTargetFile = System.IO.Path.Combine(sTargetDir, fileName);
                CheckPathInFolder(sTargetDir, sTargetFile);
                byte[] contentBuffer = await httpContent.ReadAsByteArrayAsync();

                // The temp file is the target name plus "_HHmmss", e.g. KIOSK1.log_140309, so it
                // sits beside the target in ConnecTest.
                sTempFile = sTargetFile + "_" + DateTime.Now.ToString("HHmmss");
                using (Stream fileStream = new FileStream(sTempFile, FileMode.Create, FileAccess.Write))
                {
                    await fileStream.WriteAsync(contentBuffer, 0, contentBuffer.Length);
                }

                if (File.Exists(sTempFile))
                {
                    try
                    {
                        if (File.Exists(sTargetFile)) File.Delete(sTargetFile);
                        File.Move(sTempFile, sTargetFile);
                    }
                    catch (Exception ex)
                    {
                        Console.WriteLine(ex.Message);
                    }

                }

                // Version handling has its own try. A missing CLIENTVERSION part, a part without a
                // file name, or a write failure is written to the console and leaves the stored
                // log in place.
                try
                {
                    HttpContent httpContent_CLIENTVERSION = provider.Contents.Where(x => x.Headers.ContentDisposition.Name == "CLIENTVERSION").FirstOrDefault();

                    string versionfileName = httpContent_CLIENTVERSION.Headers.ContentDisposition.FileName.Trim(new Char[] { '"' });

                    string versionText = await httpContent_CLIENTVERSION.ReadAsStringAsync();
                    // Empty version text writes nothing and leaves any earlier version file as it
                    // was.
                    if (versionText != null && versionText != "")
                    {
                        CheckPathInFolder(sTargetDir, System.IO.Path.Combine(sTargetDir, versionfileName));
                        File.WriteAllText(System.IO.Path.Combine(sTargetDir, versionfileName), versionText, System.Text.Encoding.Default);
                    }
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.Message);
                }

                
            }
            catch (Exception ex)
            {
                // Any failure reading the request, checking the name or writing the log is
                // rethrown to the caller.
                throw ex;
            }
        }
        #endregion 키오스크 로그(History) 및 OA 연결상태 점검 로그

    }
}
