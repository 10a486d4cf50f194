/*
 * Turns a CSV of per-image scan results into per-paper score tables. Each row's file name is split
 * into exam batch, paper number, ID number and file number. SumScoreByCSV groups rows on the first
 * three and looks up the point allocation whose ClassId matches the first five characters of the
 * paper number. It then sets one question score per expected file, using zero for files absent
 * from the CSV. Scores live in clsScore objects held by one clsExamPaper per paper number, and
 * ToDataSet flattens a paper into one row per examinee with per-question subtotals and a total.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Data;

namespace SumScore
{
    /// <summary>
    /// One CSV row. Setting Filename also fills ExamNo, ExamPaperNo, PID, FileNo and Key, so those
    /// hold values only after Filename has been assigned.
    /// </summary>
    class clsCSVData
    {
        private string _filename;
        private string _key;

        [LINQtoCSV.CsvColumn(FieldIndex = 1)]
        public string Name { get; set; }   //考生的姓名
        [LINQtoCSV.CsvColumn(FieldIndex = 2)]
        public string Email { get; set; }   //考生的Email資訊
        [LINQtoCSV.CsvColumn(FieldIndex = 3, CanBeNull = false)]
        public string Filename
        {
            set
            {
                // An empty name is rejected before parsing; the segment layout the rest of the
                // class relies on is described below.
                if (value == string.Empty)
                {
                    //考生應試的電子檔檔名，用四個段落在 csv 檔中標示
                    //完整格式是: # # # P # # _ # # # # # # # _ A N _ # # . j p g
                    //比如 B60154_10003_WCTCM5205350_03.jpg
                    //各段落意義為如下：
                    //1.試題編號（5bytes； B 6 0 1 5 4 ）１bytes 字母 + ５bytes 數字
                    //2.試卷編號（5bytes； 1 0 0 0 3 ）５bytes 數字
                    //3.身分證號（10bytes； P 1 0 0 0 0 0 0 0 0 0）１bytes 字母或數字，數字不可 0 起頭 + ９bytes 數字
                    //4.檔案編號（02bytes； 0 3 ）２bytes 數字，範圍 01~03 表示第一張應試電子檔~第三張應試電子檔
                    throw new Exception("CSV檔案格式錯誤(Filename空白)");
                }

                _filename = value;

                //全部改為大寫，因為程式有判斷英文
                _filename = _filename.ToUpper();
                
                try
                {
                    // Segments past the fourth are ignored, and fewer than four make the indexing
                    // throw, which the catch rewraps with the uppercased name. Example:
                    // B60154_10003_WCTCM5205350_03.jpg gives FileNo 03 once the extension is
                    // removed.
                    string[] s = _filename.Split('_');

                    ExamNo = s[0];
                    ExamPaperNo = s[1];
                    PID = s[2];
                    FileNo = s[3];

                    //移除副檔名
                    FileNo = Path.GetFileNameWithoutExtension(FileNo);

                    // Key leaves out FileNo, so every image of one examinee on one paper shares a
                    // key, e.g. B60154_10003_WCTCM5205350_; SumScoreByCSV groups rows on it.
                    _key = ExamNo + "_" + ExamPaperNo + "_" + PID + "_";

                }
                catch (Exception ex)
                {
                    throw new Exception("CSV檔案格式錯誤(" + _filename + "):" + ex.Message);
                }
            }
            get
            {
                return _filename;
            }
        } //考生檔名
        /// <summary>
        /// Name lets the header titled Total Percentage fill this property; SumScoreByCSV passes it
        /// to SetScore as the raw score, measured against the paper's full score.
        /// </summary>
        [LINQtoCSV.CsvColumn(Name = "Total Percentage", FieldIndex = 4, CanBeNull = false)]
        public double TotalPercentage { get; set; }          //AI給的多選題分數 (>= 0%)        
        //拆解 Filename 而來
        public string ExamNo { get; set; }      //測驗梯次
        public string ExamPaperNo { get; set; } //試卷編號
        public string PID { get; set; }         //身分證號
        public string FileNo { get; set; }      //試題檔號
        public string Key
        {
            get { return _key; }
        }

        public override string ToString()
        {
            return "Filename="+(string.IsNullOrEmpty(Filename) ? "<null>" : Filename)
                + " | TotalPercentage="+TotalPercentage.ToString()
                + " | ExamPaperNo=" + ExamPaperNo.ToString()
                + " | FileNo=" + FileNo.ToString()
                ;
        }
    }
    /// <summary>
    /// Point allocation for one class of paper, matched by ClassId against the first five
    /// characters of a paper number; SkillDis has one entry per question, in question order.
    /// </summary>
    public class clsSkillDis
    {
        public string ClassId { get; set; }
        public int mFullScore { get; set; }                     //滿分
        public List<int> SkillDis { get; set; }                 //每一題分配幾分
        public clsSkillDis()
        {
            ClassId = "";
            mFullScore = 0;
            SkillDis = new List<int>();
        }
    }
    /// <summary>
    /// Collects scores for one paper number; mFullScore and SkillDis are taken from the matching
    /// allocation when SumScoreByCSV creates the paper.
    /// </summary>
    public class clsExamPaper
    {
        public string ExamNo;
        //試卷編號
        public string ExampaperNo;
        public int mFullScore;                     //滿分
        public List<int> SkillDis;                 //每一題分配幾分
        public List<clsScore> StudentScores;

        /// <summary>
        /// Returns the record for sID, creating and storing one with an item per SkillDis entry if
        /// none exists, so repeated calls for one ID reach the same object.
        /// </summary>
        public clsScore GetStudentSocre(string sID)
        {
            if (StudentScores == null) { StudentScores = new List<clsScore>(); }
            clsScore v = StudentScores.Where(x => x.sPID == sID).FirstOrDefault();
            if (v == null)
            {
                //not find
                v = new clsScore(sID, SkillDis);
                
                StudentScores.Add(v);
            }
            return v;
        }

        //轉成合併後試卷資料
        public DataSet ToDataSet()
        {
            DataTable dt = new DataTable(ExampaperNo);

            try
            {
                //產生欄位值
                dt.Columns.Add("測驗梯次");
                dt.Columns.Add("試卷編號");
                dt.Columns.Add("身分證字號");

                // One subtotal column per allocated question; each row fills them from ScoreItem,
                // which has the same length because every clsScore here is built from this paper's
                // SkillDis.
                for (int ii = 1; ii <= SkillDis.Count; ii++)
                {
                    dt.Columns.Add("題號(" + ii.ToString() + ")小計");
                }
                dt.Columns.Add("總計");

                //正式轉換
                foreach (clsScore item in StudentScores)
                {
                    string[] row = new string[dt.Columns.Count];

                    //初始欄位值
                    row[0] = ExamNo;
                    row[1] = ExampaperNo;
                    row[2] = item.sPID;
                    // ic marks the last filled column; the ID sits in column 2, so the first
                    // subtotal lands in column 3.
                    int ic = 2;

                    //輸出各題目小計
                    foreach (clsItem score in item.ScoreItem)
                    {
                        ic++;
                        row[ic] = score.mDistributedScore.ToString();
                    }

                    //總計
                    ic++;
                    // The total takes the final column, right after the last subtotal.
                    row[ic] = item.TotalScore.ToString();                    

                    dt.Rows.Add(row);
                }

                DataSet ds = new DataSet(ExampaperNo) { Tables = { dt } };

                return ds;

            }
            catch (Exception ex)
            {
                throw new Exception("(x ToDataSet)" + ex.Message);
            }
            finally
            {
                dt.Dispose();
                dt = null;
            }


        }
    }
    public class clsScore
    {
        public string sPID;
        public double TotalScore;
        public List<clsItem> ScoreItem;
        /// <summary>
        /// Builds one item per allocation entry, numbered "1", "2", "3" and so on as strings, each
        /// keeping that question's points in mdProportion; scores start at 0.
        /// </summary>
        public clsScore(string sID, List<int> SkillDis)
        {
            sPID = sID;
            ScoreItem = new List<clsItem>();
            int g = 0;
            foreach (var item in SkillDis)
            {
                g++;
                clsItem v = new clsItem();
                v.sNo = g.ToString();
                v.mdProportion = item;
                ScoreItem.Add(v);
            }
            
        }
        /// <summary>
        /// Looks up the item by its number string and scales the raw score to the question's
        /// points, rounding halves up. Example: raw 75, points 10, full score 100 gives 7.5,
        /// rounded to 8.
        /// </summary>
        public void SetScore(string sNo, double mScore, int mFullScore)
        {
            clsItem v = ScoreItem.Where(x => x.sNo == sNo).FirstOrDefault();
            if (v == null)
            {
                throw new Exception("x SetScore : " + sNo + "題號錯誤");
            }

            v.mOriginalScore = mScore;

            //題目分數 = 原始分數 * 題目分數設定 / 滿分
            //0.xx => 0.5Up=1
            v.mDistributedScore = Math.Round((v.mOriginalScore * v.mdProportion) / mFullScore, 0, MidpointRounding.AwayFromZero);
            // A raw score above the full score would exceed the question's points, so it is
            // capped: raw 120 with points 10 and full score 100 gives 12, kept at 10.
            if (v.mDistributedScore > v.mdProportion)
            {
                v.mDistributedScore = v.mdProportion;
            }
            // The total is re-summed over every item on each call, so setting one question twice
            // replaces its score rather than adding to it.
            TotalScore = ScoreItem.Sum(x => x.mDistributedScore);

        }
    }
    public class clsItem
    {
        public string sNo;
        public int mdProportion;
        public double mOriginalScore;
        public double mDistributedScore;
    }
    public class clsSumScore
    {
        /// <summary>
        /// Builds one score record per distinct key and fills one question per expected file. It
        /// throws when a paper number's class has no allocation.
        /// </summary>
        public List<clsExamPaper> SumScoreByCSV(string CSVFile, List<clsSkillDis> ListSkillDis)
        {
            IEnumerable<clsCSVData> rc = ReadCSVByLINQtoCSV(CSVFile);
            List<clsExamPaper> ListExamPaper = new List<clsExamPaper>();
            #region 從一包試卷依學生(PID) 挖出原始多選題
            List<string> allkey = rc.Select(g => g.Key).Distinct().ToList();
            foreach (string sKey in allkey)
            {
                // Ordering by FileNo makes First() the lowest-numbered file of this examinee.
                var x1 = rc.Where(x => x.Key == sKey).OrderBy(x => x.FileNo);
                string sExamPaperNo = x1.First().ExamPaperNo;
                string sFileNo = x1.First().FileNo;

                // The class is the first five characters of the paper number, e.g. 10003 from
                // 10003; a shorter paper number makes Substring throw.
                string thisClassId = sExamPaperNo.Substring(0, 5);

                clsSkillDis skd = ListSkillDis.Where(x => x.ClassId == thisClassId).FirstOrDefault();
                if (skd == null) { throw new Exception("x SumScoreByCSV : 找不到符合級別的配分設定(" + thisClassId + ")"); }

                // One file is expected per allocated question, numbered 01 up to the allocation
                // count; rows under this key with higher numbers are never scored.
                for (int i = 1; i <= skd.SkillDis.Count; i++)
                {
                    // Swaps the last two characters for the question number: with FileNo 03 and
                    // three questions, it checks 01, 02 and 03. Those two digits, parsed as an
                    // integer (03 gives 3), later select the item whose sNo is "3".
                    string CheckFileNo = sFileNo.Substring(0, sFileNo.Length - 2) + i.ToString("00");
                    clsCSVData CheckFile = x1.Where(x => x.FileNo == CheckFileNo).FirstOrDefault();
                    if (CheckFile == null)
                    {
                        //因掃描情形文字辨識不到學生有答題，所以直接將分數輸出0
                        clsCSVData v1 = x1.First();
                        CheckFile = new clsCSVData();                        
                        // Assigning Filename runs the parsing setter, so the made-up row gets the
                        // same parsed fields as a real one.
                        CheckFile.Filename = v1.ExamNo + "_" + v1.ExamPaperNo + "_" + v1.PID + "_" + CheckFileNo;
                        CheckFile.Email = v1.Email;
                        CheckFile.Name = v1.Name;

                        //填入為0分，因為目前 system 沒有傳前端圖片辨識狀態進
                        CheckFile.TotalPercentage = 0;

                    }

                    //全新試卷(要ADD到list裡面)
                    clsExamPaper thisExamPaper = null;

                    // Papers are found by paper number alone, so all examinees with the same paper
                    // number share one clsExamPaper and one output table.
                    thisExamPaper = ListExamPaper.Where(x => x.ExampaperNo == CheckFile.ExamPaperNo).FirstOrDefault();

                    bool isNewPaper = false;
                    if (thisExamPaper == null)
                    {
                        // The new paper joins the list at the end of this iteration, after its
                        // first examinee has been scored.
                        isNewPaper = true;
                        thisExamPaper = new clsExamPaper();
                        thisExamPaper.ExamNo = CheckFile.ExamNo;
                        thisExamPaper.ExampaperNo = CheckFile.ExamPaperNo;
                        thisExamPaper.mFullScore = skd.mFullScore;
                        thisExamPaper.SkillDis = skd.SkillDis;
                    }

                    //打開背後每一個考生(如果有就打開，沒有就init塞進去)
                    clsScore thisStudent = thisExamPaper.GetStudentSocre(CheckFile.PID);
                    //以下兩行程式碼其實不會錯誤，有問題資料會被clsCSVData 設定就拋出
                    int q = Convert.ToInt32(CheckFile.FileNo.Substring(CheckFile.FileNo.Length - 2, 2));
                    
                    //這段會重算玩所有的分數(因為舊的四捨六入算法會導致40~60分)
                    thisStudent.SetScore(q.ToString(), CheckFile.TotalPercentage, thisExamPaper.mFullScore); //不合理的0, 大於1 , 掃到同一個考生多次(第一次先掃，學生就跟考卷連結)

                    //這邊才add是因為先把GetStudentSocre做完整了
                    if (isNewPaper) { ListExamPaper.Add(thisExamPaper); }

                }
            }
            #endregion 

            // Papers appear in the order their paper numbers were first met.
            return ListExamPaper;

        }

        private IEnumerable<clsCSVData> ReadCSVByLINQtoCSV(string CSVFile)
        {
            LINQtoCSV.CsvContext cc = new LINQtoCSV.CsvContext();
            IEnumerable<clsCSVData> csv = null;
            // With a header line, columns are matched to properties by name, and
            // IgnoreUnknownColumns lets extra CSV columns pass without error.
            LINQtoCSV.CsvFileDescription inputFileDescription = new LINQtoCSV.CsvFileDescription
            {
                SeparatorChar = ',', //以逗號當作分割
                FirstLineHasColumnNames = true, //第一行是欄位名稱
                EnforceCsvColumnAttribute = false, //不強制欄位類別必須被定義
                IgnoreUnknownColumns = true //忽略未知欄位                    
            };
            //此段回傳值需打開檔案才能取得，所以不使用using，但記得使用後需釋放
            csv = cc.Read<clsCSVData>(CSVFile, inputFileDescription);
            return csv;
        }        
    }
}
