/*
 * Grades one student PowerPoint answer for a single question number. ExecScore normalizes the path
 * fields, opens an append-mode log, copies the student file to a temp .pptx and opens that copy.
 * It then walks the answer records one at a time, passing each record, the shared log and the
 * opened document to the scorer class chosen by ScoreNum. Each result updates the msg_dt status
 * table, is added to a score history, and becomes points and a feedback line; a passed weighted
 * record only scores if no failed zero-weight record comes after the last weighted one before it.
 * closeAll finally closes the log and document and deletes the temp copy.
 */
using System;
using System.Data;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Presentation;
using DocumentFormat.OpenXml.Packaging;
using System.IO;
using DocumentFormat.OpenXml.Wordprocessing;
using System.Windows.Forms;
using RalnoVex.PowerPoint;

namespace RalnoVex
{
    public class PPTScore
    {
        /// <summary>
        /// One "num,result,weight" entry per scored record, in record order; AddScoreHistory grows
        /// it and ExecScore scans it backwards to find failed zero-weight records before the
        /// current one.
        /// </summary>
        string[] _ScoreHistory;
        /// <summary>
        /// Fields of the current answer record split on '|'; index 2 holds the record's weight.
        /// </summary>
        string[] _StrScore;

        string _ScoreNum = "";
        string _GroupNum = "";
        string _sPptxFile = "";
        string _sPptxPath = "";
        string _aPptxFile = "";
        string _aPptxPath = "";
        string _dPptxFile = "";
        string _dPptxPath = "";
        string _ansFile = "";
        string _currentFile = "";
        string Num = "";
        string ErrMsg = "";
        string ThisScore = "";
        /// <summary>
        /// Feedback text built by ExecScore, one CRLF-terminated line for each record with a
        /// positive weight.
        /// </summary>
        string _outputStr = "";
        /// <summary>
        /// Number of comma-separated entries in APptxFile; Stu_doc is only set when this is exactly
        /// 1.
        /// </summary>
        int _fileCount;
        /// <summary>
        /// Points actually awarded, as opposed to _eScore, which sums every record's weight whether
        /// awarded or not.
        /// </summary>
        double _Score;
        double _eScore;
        int _eType;
        public string AnsPath = "";
        public string AnsFilePath = "";
        public string AppPath = "";
        public string examin_number = "";
        /// <summary>
        /// Log writer shared by ExecScore and every scorer it creates; opened at the start of
        /// ExecScore and closed by closeAll or the early-exit path.
        /// </summary>
        StreamWriter _Log;
        /// <summary>
        /// Holds the one opened copy; one slot is enough because OpenStudentFile only ever opens
        /// sFile[0], and CloseDoc closes every element.
        /// </summary>
        PresentationDocument[] Student = new PresentationDocument[1];
        string[] sFile;
        /// <summary>
        /// utility.SetData writes rows here and needs the columns id, 項目 and 結果; when null, no
        /// status is recorded.
        /// </summary>
        public DataTable msg_dt;  // 訊息來源
        /// <summary>
        /// Value is set to the running record line index, so Maximum must cover the answer-file
        /// line numbers or the ProgressBar throws ArgumentOutOfRangeException.
        /// </summary>
        public ProgressBar progress;   // 進度顯示

        /// <summary>
        /// The opened student presentation handed to every scorer constructor; stays null unless
        /// _fileCount is 1.
        /// </summary>
        PresentationDocument Stu_doc;

        // 評分號碼
        public string ScoreNum
        {
            get { return _ScoreNum; }
            set { _ScoreNum = value; }
        }

        // 評分歸屬號碼
        public string GroupNum
        {
            get { return _GroupNum; }
            set { _GroupNum = value; }
        }

        // ppt檔案
        public string SPptxFile
        {
            get { return _sPptxFile; }
            set { _sPptxFile = value; }
        }

        // ppt存放路徑
        public string SPptxPath
        {
            get { return _sPptxPath; }
            set { _sPptxPath = value; }
        }

        // 答案文件
        public string APptxFile
        {
            get { return _aPptxFile; }
            set { _aPptxFile = value; }
        }

        // 解答檔案路徑
        public string APptxPath
        {
            get { return _aPptxPath; }
            set { _aPptxPath = value; }
        }

        // 評分檔案
        public string DPptxFile
        {
            get { return _dPptxFile; }
            set { _dPptxFile = value; }
        }

        // 評分檔案路徑
        public string DPptxPath
        {
            get { return _dPptxPath; }
            set { _dPptxPath = value; }
        }

        // 解答資料檔
        public string AnsFile
        {
            get { return _ansFile; }
            set { _ansFile = value; }
        }

        // 給予的指引
        public string OutputStr
        {
            get { return _outputStr; }
        }

        // 本次評分的分數 
        public double EScore
        {
            // Sum of every record's weight, including records that were not awarded.
            get { return _eScore; }
        }

        // 總得分
        public double Score
        {
            // Only weights of passed records not blocked by a failed zero-weight predecessor are
            // added here.
            get { return _Score; }
        }

        /// <summary>
        /// Runs the whole grading pass; AppPath, AnsFile, ScoreNum and the file and path properties
        /// must be set first. _Score, _eScore, _outputStr and the history are never reset here, so
        /// they keep adding to whatever the instance already held.
        /// </summary>
        public void ExecScore()
        {
            // Must run before copyfile replaces _sPptxFile, because it counts the answer-file
            // entries and takes _currentFile from the original student list.
            DecodeOpenFile();
            string line = "";
            int thisLine = 0;

            // Opened in append mode so successive runs add to the same log under AppPath.
            _Log = new StreamWriter(AppPath + "\\" + utility.log_DebugLog, true);
            if (_GroupNum == "")
            {
                // 評分號碼與歸屬號碼一致
                _GroupNum = _ScoreNum;
            }
            _Log.WriteLine("本次評分題號:PowerPoint 2019第 " + _GroupNum + " 題");
            _Log.WriteLine("評分日期:" + DateTime.Today.ToString("yyyy/MM/dd"));

            // From here on _sPptxFile holds a single temp path, or "" when the source is missing,
            // so the split yields one entry and closeAll deletes exactly this copy.
            _sPptxFile = copyfile(_sPptxFile);  // 複製檔案, 可避免零時檔被鎖定的情況發生
            // 檢視考生所做的題數
            sFile = _sPptxFile.Split(',');
            int res = -1;
            // On failure the log is closed directly instead of through closeAll, because no
            // document was opened for CloseDoc to close.
            if (!OpenStudentFile()) //開啟考生檔案
            {
                _Log.Flush();
                _Log.Close();
                return;
            }
            global::belvifen_rsa.AnswerReader ppta = new global::belvifen_rsa.AnswerReader();
            ppta.SrcFile = _ansFile;
            // This reader only paces the loop and ends it at end of file or at the first empty
            // line; the record itself comes from ppta.GetAnsData by line index.
            StreamReader ansFile = new StreamReader(new FileStream(_ansFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite));
            // 逐筆讀取解答資料
            while ((line = ansFile.ReadLine()) != null)
            {
                if (line == "" || line == null)
                    break;
                string thisData = "";
                // thisLine is the 1-based index of the record's first line. Example: if the first
                // record reports ppta.lines = 2, thisLine goes 1 then 3, so the next record is
                // requested at index 4.
                thisLine += 1;
                if (progress != null)
                    progress.Value = thisLine;
                thisData = ppta.GetAnsData(thisLine);
                // An empty record ends grading early; closeAll still releases the log, the
                // document and the temp copy, and totals gathered so far remain.
                if (thisData == "")
                {
                    _Log.Flush();
                    closeAll();
                    return;
                }
                thisLine += ppta.lines;
                _StrScore = thisData.Split('|');
                if (_StrScore.Length > 2)
                    ThisScore = _StrScore[2].Trim();

                Num = "第PP" + _ScoreNum + "題:";
                // Adds an in-progress row and keeps its id in res, so the result below overwrites
                // that same row; with msg_dt null, res is 0 and nothing is recorded.
                res = utility.SetData("評分" + Num, "評分中", 0, true, msg_dt);  // 用來顯示訊息
                bool run = false; // 評分結果
                /* 依題號 執行不同評分函數 */
                switch (_ScoreNum)
                {
                    // Every case follows one pattern: build the scorer for ScoreNum on Stu_doc,
                    // give it the raw record and the shared log, take its bool result, and copy a
                    // non-empty err into ErrMsg. ErrMsg is not cleared between records, so a
                    // failing record with no err of its own reports the earlier message. A
                    // ScoreNum with no case leaves run false.
                    case "101":
                        Ppt101Scorer ppt101 = new Ppt101Scorer(Stu_doc);
                        ppt101.encodeStr = thisData;
                        ppt101.log = _Log;
                        run = ppt101.Score();
                        if (ppt101.err != "")
                            ErrMsg = ppt101.err;
                        break;
                    case "201":
                        MasterTextScorer201 ppt201 = new MasterTextScorer201(Stu_doc);
                        ppt201.encodeStr = thisData;
                        ppt201.log = _Log;
                        run = ppt201.Score();
                        if (ppt201.err != "")
                            ErrMsg = ppt201.err;
                        break;
                    case "301":
                        PictureScorer ppt301 = new PictureScorer(Stu_doc);
                        ppt301.encodeStr = thisData;
                        ppt301.log = _Log;
                        run = ppt301.Score();
                        if (ppt301.err != "")
                            ErrMsg = ppt301.err;
                        break;
                    case "401":
                        TransitionChecker ppt401 = new TransitionChecker(Stu_doc);
                        ppt401.encodeStr = thisData;
                        ppt401.log = _Log;
                        run = ppt401.Score();
                        if (ppt401.err != "")
                            ErrMsg = ppt401.err;
                        break;
                    case "501":
                        EffectTimingChecker ppt501 = new EffectTimingChecker(Stu_doc);
                        ppt501.encodeStr = thisData;
                        ppt501.log = _Log;
                        run = ppt501.Score();
                        if (ppt501.err != "")
                            ErrMsg = ppt501.err;
                        break;
                    case "601":
                        SlideShowChecker ppt601 = new SlideShowChecker(Stu_doc);
                        ppt601.encodeStr = thisData;
                        ppt601.log = _Log;
                        run = ppt601.Score();
                        if (ppt601.err != "")
                            ErrMsg = ppt601.err;
                        break;
                    case "102":   // 第二組
                        Ppt102Scorer ppt102 = new Ppt102Scorer(Stu_doc);
                        ppt102.encodeStr = thisData;
                        ppt102.log = _Log;
                        run = ppt102.Score();
                        if (ppt102.err != "")
                            ErrMsg = ppt102.err;
                        break;
                    case "202":
                        TitleStyleScorer202 ppt202 = new TitleStyleScorer202(Stu_doc);
                        ppt202.encodeStr = thisData;
                        ppt202.log = _Log;
                        run = ppt202.Score();
                        if (ppt202.err != "")
                            ErrMsg = ppt202.err;
                        break;
                    case "203":
                        MasterStyleScorer ppt203 = new MasterStyleScorer(Stu_doc);
                        ppt203.encodeStr = thisData;
                        ppt203.log = _Log;
                        run = ppt203.Score();
                        if (ppt203.err != "")
                            ErrMsg = ppt203.err;
                        break;
                    case "302":
                        ShapeAttributeChecker ppt302 = new ShapeAttributeChecker(Stu_doc);
                        ppt302.encodeStr = thisData;
                        ppt302.log = _Log;
                        run = ppt302.Score();
                        if (ppt302.err != "")
                            ErrMsg = ppt302.err;
                        break;
                    case "402":
                        AlternateTransitionChecker ppt402 = new AlternateTransitionChecker(Stu_doc);
                        ppt402.encodeStr = thisData;
                        ppt402.log = _Log;
                        run = ppt402.Score();
                        if (ppt402.err != "")
                            ErrMsg = ppt402.err;
                        break;
                    case "502":
                        ParallelTimingChecker ppt502 = new ParallelTimingChecker(Stu_doc);
                        ppt502.encodeStr = thisData;
                        ppt502.log = _Log;
                        run = ppt502.Score();
                        if (ppt502.err != "")
                            ErrMsg = ppt502.err;
                        break;
                    case "602":
                        CustomShowChecker ppt602 = new CustomShowChecker(Stu_doc);
                        ppt602.encodeStr = thisData;
                        ppt602.log = _Log;
                        run = ppt602.Score();
                        if (ppt602.err != "")
                            ErrMsg = ppt602.err;
                        break;
                    case "103":   // 第三組
                        SlideTextScorer103 ppt103 = new SlideTextScorer103(Stu_doc);
                        ppt103.encodeStr = thisData;
                        ppt103.log = _Log;
                        run = ppt103.Score();
                        if (ppt103.err != "")
                            ErrMsg = ppt103.err;
                        break;
                    case "303":
                        HyperlinkChecker ppt303 = new HyperlinkChecker(Stu_doc);
                        ppt303.encodeStr = thisData;
                        ppt303.log = _Log;
                        run = ppt303.Score();
                        if (ppt303.err != "")
                            ErrMsg = ppt303.err;
                        break;
                    case "403":
                        SlideTransitionChecker ppt403 = new SlideTransitionChecker(Stu_doc);
                        ppt403.encodeStr = thisData;
                        ppt403.log = _Log;
                        run = ppt403.Score();
                        if (ppt403.err != "")
                            ErrMsg = ppt403.err;
                        break;
                    case "503":
                        Question503Scorer ppt503 = new Question503Scorer(Stu_doc);
                        ppt503.encodeStr = thisData;
                        ppt503.log = _Log;
                        run = ppt503.Score();
                        if (ppt503.err != "")
                            ErrMsg = ppt503.err;
                        break;
                    case "603":
                        CustomShowListChecker ppt603 = new CustomShowListChecker(Stu_doc);
                        ppt603.encodeStr = thisData;
                        ppt603.log = _Log;
                        run = ppt603.Score();
                        if (ppt603.err != "")
                            ErrMsg = ppt603.err;
                        break;
                    case "104":    // 第四組
                        BackgroundScorer104 ppt104 = new BackgroundScorer104(Stu_doc);
                        ppt104.encodeStr = thisData;
                        ppt104.log = _Log;
                        run = ppt104.Score();
                        if (ppt104.err != "")
                            ErrMsg = ppt104.err;
                        break;
                    case "204":
                        SlideBulletScorer ppt204 = new SlideBulletScorer(Stu_doc);
                        ppt204.encodeStr = thisData;
                        ppt204.log = _Log;
                        run = ppt204.Score();
                        if (ppt204.err != "")
                            ErrMsg = ppt204.err;
                        break;
                    case "304":
                        PictureChecker ppt304 = new PictureChecker(Stu_doc);
                        ppt304.encodeStr = thisData;
                        ppt304.log = _Log;
                        run = ppt304.Score();
                        if (ppt304.err != "")
                            ErrMsg = ppt304.err;
                        break;
                    case "404":
                        MediaTransitionChecker ppt404 = new MediaTransitionChecker(Stu_doc);
                        ppt404.encodeStr = thisData;
                        ppt404.log = _Log;
                        run = ppt404.Score();
                        if (ppt404.err != "")
                            ErrMsg = ppt404.err;
                        break;
                    case "504":
                        Question504Scorer ppt504 = new Question504Scorer(Stu_doc);
                        ppt504.encodeStr = thisData;
                        ppt504.log = _Log;
                        run = ppt504.Score();
                        if (ppt504.err != "")
                            ErrMsg = ppt504.err;
                        break;
                    case "604":
                        ShowSettingScorer604 ppt604 = new ShowSettingScorer604(Stu_doc);
                        ppt604.encodeStr = thisData;
                        ppt604.log = _Log;
                        run = ppt604.Score();
                        if (ppt604.err != "")
                            ErrMsg = ppt604.err;
                        break;
                    case "105":    // 第五組
                        LayoutShapeScorer105 ppt105 = new LayoutShapeScorer105(Stu_doc);
                        ppt105.encodeStr = thisData;
                        ppt105.log = _Log;
                        run = ppt105.Score();
                        if (ppt105.err != "")
                            ErrMsg = ppt105.err;
                        break;
                    case "205":
                        ShapeBulletScorer ppt205 = new ShapeBulletScorer(Stu_doc);
                        ppt205.encodeStr = thisData;
                        ppt205.log = _Log;
                        run = ppt205.Score();
                        if (ppt205.err != "")
                            ErrMsg = ppt205.err;
                        break;
                    case "305":
                        LayoutChecker ppt305 = new LayoutChecker(Stu_doc);
                        ppt305.encodeStr = thisData;
                        ppt305.log = _Log;
                        run = ppt305.Score();
                        if (ppt305.err != "")
                            ErrMsg = ppt305.err;
                        break;
                    case "405":
                        AdvanceOnClickChecker ppt405 = new AdvanceOnClickChecker(Stu_doc);
                        ppt405.encodeStr = thisData;
                        ppt405.log = _Log;
                        run = ppt405.Score();
                        if (ppt405.err != "")
                            ErrMsg = ppt405.err;
                        break;
                    case "505":
                        AnimationChecker ppt505 = new AnimationChecker(Stu_doc);
                        ppt505.encodeStr = thisData;
                        ppt505.log = _Log;
                        run = ppt505.Score();
                        if (ppt505.err != "")
                            ErrMsg = ppt505.err;
                        break;
                    case "605":
                        ShowSettingScorer605 ppt605 = new ShowSettingScorer605(Stu_doc);
                        ppt605.encodeStr = thisData;
                        ppt605.log = _Log;
                        run = ppt605.Score();
                        if (ppt605.err != "")
                            ErrMsg = ppt605.err;
                        break;
                }
                // Called with append false, so it only changes the 結果 column of the row added
                // above.
                if (!run)
                    utility.SetData("評分第" + Num + "題", "評分錯誤", res, false, msg_dt);
                else
                    utility.SetData("評分第" + Num + "題", "評分完成", res, false, msg_dt);
                // 紀錄評分歷史
                AddScoreHistory(Num, run.ToString());
                // Every record's weight counts toward EScore, whether or not it passes.
                _eScore += Convert.ToDouble(ThisScore);
                bool tmpRun = false;
                // A passed weighted record is denied if, scanning back from the previous entry, a
                // failed zero-weight entry appears before any entry with a nonzero weight.
                // Example: True,0 / False,0 / True,5 reaches False,0 first, so the 5 is withheld;
                // False,0 / True,3 / True,2 stops at the weight-3 entry, so the 2 is awarded.
                if (run == true && Convert.ToDouble(ThisScore) > 0)
                {
                    tmpRun = true;
                    if (_ScoreHistory.Length > 1)
                    {
                        for (int i = _ScoreHistory.Length - 2; i >= 0; i--)
                        {
                            string[] chksocre = _ScoreHistory[i].Split(',');
                            // The weight is compared as the text "0", so "0.0" counts as nonzero
                            // and ends the scan.
                            if (chksocre[2] != "0")
                                // 如果之前的權重值不為0.終止判斷
                                break;
                            if (chksocre[1].ToLower() == "false")
                            {
                                // 如果分數為0，找尋前面是否有對應為0分評分
                                tmpRun = false;
                                break;
                            }
                        }
                    }
                }
                // Zero-weight records add neither points nor a feedback line.
                if (tmpRun && Convert.ToDouble(ThisScore) > 0)
                {
                    _Score += Convert.ToDouble(ThisScore);
                    // The line shows the running total, not this record's weight: weights 2 and
                    // then 3 both passing produce "得2分" and then "得5分".
                    _outputStr = _outputStr + Num + "設定正確，得" + _Score.ToString() + "分\r\n";
                }
                else if (!tmpRun && Convert.ToDouble(ThisScore) > 0)
                {
                    // Weighted records that fail or are blocked get ErrMsg as their feedback.
                    _outputStr = _outputStr + Num + ErrMsg + "\r\n";
                }
            }
            // Normal end of the record loop: releases the log, the document and the temp copy.
            closeAll();
        }
        /// <summary>
        /// Copies srcFn into the temp folder under a name made of local time to the second plus a
        /// random number from 0 to 999999999, and returns the new path, or "" when srcFn does not
        /// exist.
        /// </summary>
        private string copyfile(string srcFn)
        {
            string fn = "";
            // 產生複製檔暫存檔名
            string path = Path.GetTempPath();

            Random rnd = new Random();
            int ir = rnd.Next(0, 1000000000);
            fn = path + DateTime.Now.ToString("yyyyMMddHHmmss") + ir.ToString() + ".pptx";

            string justFn = new FileInfo(srcFn).Name;
            string justPath = new FileInfo(srcFn).Directory.FullName + "\\";
            //命名為本機時間加亂數進行複製
            if (File.Exists(justPath + justFn))
            {
                // Overwrite is allowed, so an existing temp file with the same name is replaced.
                File.Copy(justPath + justFn, fn, true);
                return fn;
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// DPptxPath takes AnsPath and AnsFilePath takes APptxPath as given; only afterwards does
        /// APptxPath get a trailing backslash, so AnsFilePath may lack it. _currentFile is set to
        /// the first student entry only when APptxFile lists exactly one entry.
        /// </summary>
        private void DecodeOpenFile()
        {
            _dPptxPath = AnsPath;
            AnsFilePath = _aPptxPath;
            if (!_aPptxPath.EndsWith("\\"))
                _aPptxPath += "\\";
            string[] pptaa = _aPptxFile.Split(',');
            string[] pptaa1 = _sPptxFile.Split(',');
            _fileCount = pptaa.Length;
            if (_fileCount == 1)
            {
                _currentFile = pptaa1[0];
            }
        }

        /// <summary>
        /// Stores "num,res,weight" using the current ThisScore, so it must run after ThisScore is
        /// set for the record. Array.Resize on a null array creates a one-element array; after that
        /// every call grows the array by one, because each stored entry is non-empty.
        /// </summary>
        private void AddScoreHistory(string num, string res)
        {
            if (_ScoreHistory == null)
            {
                Array.Resize(ref _ScoreHistory, 1);
            }
            else if (_ScoreHistory[_ScoreHistory.Length - 1] != "")
                Array.Resize(ref _ScoreHistory, _ScoreHistory.Length + 1);
            _ScoreHistory[_ScoreHistory.Length - 1] = num + "," + res + "," + ThisScore;
        }

        /// <summary>
        /// Opens the student file for editing and returns true, or records a failure status and
        /// returns false. Both branches return on the first entry, so only sFile[0] is checked,
        /// which matches the one-slot Student array.
        /// </summary>
        private bool OpenStudentFile()
        {
            Int32 res = -1;
            for (int i = 0; i <= sFile.Length - 1; i++)
            {
                if (File.Exists(sFile[i].ToString()))
                {
                    res = utility.SetData("開啟學生做答檔", "開啟中", 0, true, msg_dt);
                    Student[i] = PresentationDocument.Open(sFile[i], true);
                    if (_fileCount == 1)
                        Stu_doc = Student[0];

                    return true;
                }
                else
                {
                    utility.SetData("開啟學生做答檔", "開啟失敗", res, false, msg_dt);
                    return false;
                }
            }
            return false;
        }

        /// <summary>
        /// Must only run after OpenStudentFile succeeded, since CloseDoc calls Close on every
        /// Student slot. Errors while deleting the temp copy are swallowed.
        /// </summary>
        private void closeAll()
        {
            // 關閉記錄檔
            _Log.Close();
            // Closing the document comes before the delete, because an open handle on the temp
            // copy would make File.Delete fail.
            CloseDoc();
            // 清除暫存
            try
            {
                File.Delete(_sPptxFile);
            }
            catch
            {
            }
        }

        private void CloseDoc()
        {
            foreach (PresentationDocument presentationDocument in Student)
            {
                presentationDocument.Close();
                presentationDocument.Dispose();
            }
        }
    }
}
