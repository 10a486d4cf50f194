/*
 * Grades one candidate's work by passing each step to a private clsScore instance and supplying it
 * with folders, names and scores held in properties. A caller sets sSTDDir and sANSDir, which must
 * name existing folders. It then calls GetExtractFolder for the candidate's OpenDocument files and
 * GetANWFile for the .ans files, passes the returned paths to ExScore, and records the result with
 * WriteFile and WriteMDB. Both writers pass 0 to GetFinalScore, so mScoreFromExam, sExamPlaceNo
 * and sExamNo are stored here but never read.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using DORVELIXScore;

namespace DORVELIX
{
   public class clsTypeN:ILOScore {
        private string _sID, _sStuName, _sAPName, _sKindNo, _sFileNo, _sSTDDir, _sANSDir, _sFileName, _sKindName;
        /// <summary>
        /// One clsScore instance serves every call, so ExScore, WriteFile and WriteMDB must run on
        /// the same object to see the same grading state.
        /// </summary>
        private clsScore objScore = new clsScore();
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
        public string sSTDDir
        {
            get
            {
                return _sSTDDir;
            }
            set
            {
                _sSTDDir = value;
                // Adds a trailing backslash so that file names can be concatenated directly, e.g.
                // "C:\Exam" becomes "C:\Exam\". An empty string is left unchanged and then fails
                // the existence check below.
                if (_sSTDDir != "" && !_sSTDDir.EndsWith("\\"))
                {
                    _sSTDDir += "\\";
                }
                // The field is assigned before this check, so a missing folder throws but the
                // field still holds the rejected path.
                if (!Directory.Exists(_sSTDDir))
                {
                    throw new Exception(_sSTDDir + " 資料夾不存在");
                }
            }
        }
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
        public string sFileName
        {
            get
            {
                return _sFileName;
            }
            set
            {
                _sFileName = value;
            }
        }
        public string sKindName
        {
            get
            {
                return _sKindName;
            }
            set
            {
                _sKindName = value;
            }
        }
        public float mScoreFromExam
        {
            get;
            set;
        }
        public string sExamPlaceNo
        {
            get;
            set;
        }
        public string sExamNo
        {
            get;
            set;
        }
        /// <summary>
        /// The flag is not stored here; it reads and writes bLOG on the clsScore instance.
        /// </summary>
        public bool bLOG
        {
            get { return this.objScore.bLOG; }
            set { this.objScore.bLOG = value; }
        }
        public string GetInfo()
        {
            return "目前正在評 " + _sAPName + " - " + _sFileName;
        }
        public List<string> GetExtractFolder()
        {
            List<string> listFolder = new List<string>();
            // Checked again because the folder may have been removed since the setter validated
            // it.
            if (!Directory.Exists(_sANSDir))
            {
                throw new Exception(_sANSDir + "不存在!");
            }
            string[] sFiles = Directory.GetFiles(_sANSDir);
            // Keeps only .odt, .ods and .odp files and drops names that begin with "~". The
            // extension is lower-cased first, so "A.ODT" matches. The order is whatever
            // Directory.GetFiles returns, which is not sorted.
            var varQuery = from x in sFiles.Where(x=>!Path.GetFileNameWithoutExtension(x).StartsWith("~")&&(Path.GetExtension(x).ToLower() == ".odt" || Path.GetExtension(x).ToLower() == ".ods" || Path.GetExtension(x).ToLower() == ".odp")) select x;

            string s;

            foreach (string sItem in varQuery)
            {
                s = "";
                try
                {
                    // Each file is extracted under the system temp folder. The path that clsScore
                    // returns is collected in the same order as the files.
                    s = objScore.GetExtractFolder(sItem, Path.GetTempPath());
                }
                catch (Exception e)
                {
                    // On the first failure, any paths already collected are discarded and the
                    // error is rethrown with the file path as a prefix. Callers therefore get
                    // either every path or an exception, and the original exception type is lost.
                    listFolder.Clear();
                    throw new Exception(sItem+" : "+e.Message);
                }
                listFolder.Add(s);
            }

            return listFolder;
        }
        public List<string> GetANWFile()
        {
            List<string> listFolder = new List<string>();
            // There is no existence check here; this relies on the sSTDDir setter having validated
            // the folder.
            string[] sFiles = Directory.GetFiles(_sSTDDir, "*.ans");
            string s = "";

            // Sorting processes the .ans files in name order using string comparison, so "10.ans"
            // comes before "2.ans".
            Array.Sort(sFiles);

            foreach (string sItem in sFiles)
            {
                // Unlike GetExtractFolder, errors from clsScore are not caught here and leave the
                // method with their original type.
                s = objScore.GetANWFile(sItem, Path.GetTempPath());
                listFolder.Add(s);
            }
            return listFolder;
        }
        public void ExScore(string sANSDir, string sANWFile)
        {
            // The configured folders are passed after the per-call paths, so clsScore receives
            // both.
            this.objScore.ExScore(sANSDir, sANWFile, this._sSTDDir, this._sANSDir);
        }
        public void WriteFile()
        {
            // There are two output targets: Score.txt in the answer folder and wolog.log in the
            // program's base directory.
            string[] s = { _sANSDir+"Score.txt", AppDomain.CurrentDomain.BaseDirectory + "\\wolog.log" };
            // Runs the final-score calculation with 0 before writing; the return value is not used
            // here.
            this.objScore.GetFinalScore(0);
            string sFileNumber = "";
            if (this.sFileName != "")
            {
                // The file number is the text before the first space, e.g. "103 Budget.ods" gives
                // "103". A name with no space is used whole, and an empty name gives "".
                string[] arrFileName = this.sFileName.Split(new char[1] { ' ' });
                sFileNumber = arrFileName[0];
            }

            this.objScore.WriteFile(s, this._sAPName, sFileNumber);
        }

        public void WriteMDB()
        {
            // FileNum takes the first three characters of sFileName, so the name needs at least
            // three characters or Substring throws. Text values go through SqlQuote, while the two
            // scores are inserted unquoted. Now() is evaluated by the database.
            string SQL = "Insert Into STD_Score(AP,FileNum,ID,StuName,SourceScore,FinalScore,Topic,TestDay) Values('" + SqlQuote(this._sAPName) + "','" + SqlQuote(this._sFileName.Substring(0, 3)) + "','" + SqlQuote(this._sID) + "','" + SqlQuote(this._sStuName) + "'," + objScore.GetDefinedScore().ToString() + "," + objScore.GetFinalScore(0).ToString() + ",'" + SqlQuote(this._sKindName) + "',Now())";
            // The database file lives in the program's base directory, and running the statement
            // is left to clsScore.WriteMDB.
            objScore.WriteMDB(AppDomain.CurrentDomain.BaseDirectory + "\\DRADELIXScore.mdb", "<MDB_PASSWORD>", SQL);
        }

        private static string SqlQuote(string sValue)
        {
            // Doubles each apostrophe, e.g. "O'Neil" becomes "O''Neil". A null value stays null
            // and concatenates as an empty string, which yields '' in the statement.
            return sValue == null ? null : sValue.Replace("'", "''");
        }
    }
}
