/*
 * Grades one fill-in candidate by passing each step to a private clsScore instance, fed with exam,
 * folder and candidate values held in properties. The folder setters validate sSTDDir and sANSDir
 * first. GetExtractFolder and GetANWFile then prepare the candidate files and the .ans files in
 * the temp folder, ExScore grades them, and WriteFile and WriteMDB record the outcome. The score
 * read from the exam paper is passed to GetFinalScore in both writers, so it must be set before
 * either is called. WriteMDB stores the final score in the OAANS table with status 'Y'.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using DORVELIXScore;

namespace DORVELIX
{
    /// <summary>
    /// LO DORVELIX 評分程式 專用物件(填充型態)
    /// </summary>
    public class clsTypeY : ILOScore
    {
        /// <summary>
        /// These fields back the properties below. sFileName and sKindName are auto-properties
        /// without backing fields.
        /// </summary>
        private string _sID, _sStuName, _sAPName, _sKindNo, _sFileNo, _sSTDDir, _sANSDir, _sExamPlaceNo, _sExamNo;
        /// <summary>
        /// This value is passed to GetFinalScore by both WriteFile and WriteMDB; it is 0 until
        /// assigned.
        /// </summary>
        private float _mScoreFromExam;
        /// <summary>
        /// A single clsScore instance is shared by all calls, so grading and writing must happen on
        /// the same object.
        /// </summary>
        private clsScore objScore = new clsScore();

        /// <summary>
        /// string 准考證號碼
        /// </summary>
        public string sID
        {
            get
            {
                return _sID;
            }
            set
            {
                _sID = value;
            }
        }
        /// <summary>
        /// string 姓名
        /// </summary>
        public string sStuName
        {
            get
            {
                return _sStuName;
            }
            set
            {
                _sStuName = value;
            }
        }

        /// <summary>
        /// string AP名稱（如：ACCESS2007）。
        /// </summary>
        public string sAPName
        {
            get
            {
                return _sAPName;
            }
            set
            {
                _sAPName = value;
            }
        }
        /// <summary>
        /// string 科目代號。
        /// </summary>
        public string sKindNo
        {
            get
            {
                return _sKindNo;
            }
            set
            {
                _sKindNo = value;
            }
        }
        /// <summary>
        /// string 檔案編號。
        /// </summary>
        public string sFileNo
        {
            get
            {
                return _sFileNo;
            }
            set
            {
                _sFileNo = value;
            }
        }
        /// <summary>
        /// string 檔案存放目錄（核分檔）
        /// </summary>
        public string sSTDDir
        {
            get
            {
                return _sSTDDir;
            }
            set
            {
                _sSTDDir = value;
                // Adds a trailing backslash, e.g. "D:\Std" becomes "D:\Std\". An empty string
                // stays empty and is then rejected by the existence check.
                if (_sSTDDir != "" && !_sSTDDir.EndsWith("\\"))
                {
                    _sSTDDir += "\\";
                }
                // The field is set before the check runs, so after a throw it still holds the
                // rejected path.
                if (!Directory.Exists(_sSTDDir))
                {
                    throw new Exception(_sSTDDir + " 資料夾不存在");
                }
            }
        }

        /// <summary>
        /// string 學生一定要考對的檔案存放目录ODF檔）
        /// </summary>
        public string sANSDir
        {
            get
            {
                return _sANSDir;
            }
            set
            {
                _sANSDir = value;
                if (_sANSDir != "" && !_sANSDir.EndsWith("\\"))
                {
                    _sANSDir += "\\";
                }
                if (!Directory.Exists(_sANSDir))
                {
                    throw new Exception(_sANSDir + " 資料夾不存在");
                }
            }
        }

        /// <summary>
        /// string 顯示訊息
        /// </summary>
        public string sFileName { get; set; }
        /// <summary>
        /// string 科目名稱，填充型沒意義，用擬答型態有用
        /// </summary>
        public string sKindName { get; set; }
        /// <summary>
        /// float 從試場試卷(卡)讀取到的分數。
        /// </summary>
        public float mScoreFromExam
        {
            get
            {
                return _mScoreFromExam;
            }
            set
            {
                _mScoreFromExam = value;
            }
        }
        /// <summary>
        /// string 試場編號
        /// </summary>
        public string sExamPlaceNo
        {
            get
            {
                return _sExamPlaceNo;
            }
            set
            {
                _sExamPlaceNo = value;
            }
        }
        /// <summary>
        /// string 考卷號碼
        /// </summary>
        public string sExamNo
        {
            get
            {
                return _sExamNo;
            }
            set
            {
                _sExamNo = value;
            }
        }

        public bool bLOG
        {
            // There is no local copy; the flag lives on the clsScore instance.
            get { return this.objScore.bLOG; }
            set { this.objScore.bLOG = value; }
        }

        private void WriteLog(string sMessage)
        {
        }
        /// <summary>
        /// 回傳「目前正在評 XXX 科目」的訊息，以方便監控評分程式狀態。
        /// </summary>
        public string GetInfo()
        {
            // Unlike a per-file message, this names only the application being graded.
            return "目前正在評 " + _sAPName;
        }


        /// <summary>
        /// 取得 ODF 檔名稱
        /// </summary>
        public List<string> GetExtractFolder()
        {
            List<string> listFolder = new List<string>();
            WriteLog("----- GetExtractFolder 準備取得 " + _sANSDir + "*.odt|*.ods|*.odp");
            // Checked again because the folder may have been removed after the setter validated
            // it.
            if (!Directory.Exists(_sANSDir))
            {
                throw new Exception(_sANSDir + "不存在!");
            }
            string[] sFiles = Directory.GetFiles(_sANSDir);
            WriteLog("----- GetExtractFolder 取得該資料夾共有 " + sFiles.Length.ToString() + " 個檔案");
            // Keeps .odt, .ods and .odp files, compared in lower case so ".ODS" matches, and skips
            // names that start with "~". The order follows Directory.GetFiles and is not sorted.
            var varQuery = from x in sFiles.Where(x => !Path.GetFileNameWithoutExtension(x).StartsWith("~") && (Path.GetExtension(x).ToLower() == ".odt" || Path.GetExtension(x).ToLower() == ".ods" || Path.GetExtension(x).ToLower() == ".odp")) select x;
            WriteLog("----- GetExtractFolder 取得該資料夾共有 " + varQuery.Count().ToString() + "(*.odt|*.ods|*.odp)個檔案");
            // A 1-based counter used only in progress messages; it advances only after a file
            // extracts successfully.
            int i = 1; 
            string s;
            foreach (string sItem in varQuery)
            {
                s = "";
                try
                {
                    FileInfo fi = new FileInfo(sItem);
                    WriteLog("----- GetExtractFolder (" + i.ToString() + ")準備解壓縮 " + sItem + " 到 " + Path.GetTempPath());
                    // Extracts into the system temp folder and collects the returned path in file
                    // order.
                    s = objScore.GetExtractFolder(sItem, Path.GetTempPath());
                    WriteLog("----- GetExtractFolder (" + i.ToString() + ")解壓縮完成");
                }
                catch (Exception e)
                {
                    WriteLog("----- GetExtractFolder (" + i.ToString() + ")解壓縮失敗: " + e.Message);
                    // Discards any paths already collected and rethrows with the file path as a
                    // prefix. The caller gets all paths or none, but not the original exception
                    // type.
                    listFolder.Clear();
                    throw new Exception(sItem + " : " + e.Message);
                }
                i++;
                listFolder.Add(s);
            }

            return listFolder;
        }
        /// <summary>
        /// 取得 ANW 檔名稱
        /// </summary>
        public List<string> GetANWFile()
        {
            List<string> listFolder = new List<string>();
            WriteLog("----- GetANWFile 準備取得 " + _sSTDDir + "*.ans");
            // This relies on the setter for the folder's existence; no further check is made here.
            string[] sFiles = Directory.GetFiles(_sSTDDir, "*.ans");
            string s = "";
            WriteLog("----- GetANWFile 取得 *.ans共" + sFiles.Length.ToString() + "筆");
            WriteLog("----- GetANWFile 準備重新排序ans檔案順序");
            // The default string sort orders by text, so "10.ans" is processed before "2.ans".
            Array.Sort(sFiles);
            WriteLog("----- GetANWFile 排序ans檔案順序完成");
            foreach (string sItem in sFiles)
            {
                WriteLog("----- GetANWFile 開始解編碼核分檔=" + sItem);
                // Exceptions from clsScore propagate unchanged, since there is no try block here.
                s = objScore.GetANWFile(sItem, Path.GetTempPath());
                WriteLog("----- GetANWFile 完成解編碼核分檔=" + sItem);
                listFolder.Add(s);
            }
            return listFolder;
        }
        /// <summary>
        /// 評分
        /// </summary>
        public void ExScore(string sANSDir, string sANWFile)
        {
            // The stored folders follow the per-call arguments, so clsScore sees both the
            // extracted paths and the configured folders.
            this.objScore.ExScore(sANSDir, sANWFile, this._sSTDDir, this._sANSDir);
        }
        /// <summary>
        /// 將最終結果寫入答案檔
        /// </summary>
        public void WriteFile()
        {
            // Both log targets are in the program's base directory, not in the answer folder.
            string[] s = { AppDomain.CurrentDomain.BaseDirectory + "\\T3OAScore.log", AppDomain.CurrentDomain.BaseDirectory + "\\wolog.log" };
            // Calculates the final score using the exam-paper score; the result is not read here.
            this.objScore.GetFinalScore(this._mScoreFromExam);
            // Passes sFileNo as given, with no parsing of a display name.
            this.objScore.WriteFile(s, this._sAPName, sFileNo);
        }

        public void WriteMDB()
        {
            // ExamID receives sFileNo, Score is recomputed through GetFinalScore with the
            // exam-paper score, and Status is the literal 'Y'. Text values are escaped by
            // SqlQuote, while the score is inserted as an unquoted number.
            string SQL = "Insert Into OAANS(ExamplaceNo,ExamNo,ID,ExamID,Score,Status) Values('" + SqlQuote(this._sExamPlaceNo) + "','" + SqlQuote(this._sExamNo) + "','" + SqlQuote(this._sID) + "','" + SqlQuote(this._sFileNo) + "'," + objScore.GetFinalScore(this._mScoreFromExam).ToString() + ",'Y')";
            // The database is in a Temp subfolder of the base directory, and clsScore.WriteMDB
            // runs the statement.
            objScore.WriteMDB(AppDomain.CurrentDomain.BaseDirectory + "\\Temp\\ans.mdb", "<MDB_PASSWORD>", SQL);
        }

        private static string SqlQuote(string sValue)
        {
            // Doubles apostrophes, e.g. "A'01" becomes "A''01". A null value stays null and
            // concatenates as empty, giving '' in the statement.
            return sValue == null ? null : sValue.Replace("'", "''");
        }

    }
}
