/*
 * Scores one candidate Word document against a '|'-separated answer key, one record at a time.
 * ExecScore works on a temporary copy of the candidate file, opens it with the Open XML SDK, and
 * reads each decoded record from the key reader. It hands the record to the checker class chosen
 * by ScoreNum, and the classes in RalnoVex.word (WD101, wd102 and the others) each return pass or
 * fail plus a short error text. Each outcome is written to msg_dt and to a history array. The
 * history decides whether the record's points are added to Score, and the score log, OutputStr and
 * EScore are built up along the way.
 */
using System;
using System.Linq;
using System.Data;
using System.IO;

using Spire.Pdf;

using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;

using System.Windows.Forms;

using RalnoVex.word;

namespace RalnoVex
{
    /// <summary>
    /// One instance scores one question in one ExecScore call: it writes the debug log under
    /// AppPath, sets Score, EScore and OutputStr, and fills msg_dt. Score, EScore and OutputStr are
    /// never reset, so reusing an instance adds to the earlier totals.
    /// </summary>
    public class WordScore
    {
        /// <summary>
        /// Selects the checker class in ExecScore, forms the "第WP…題:" label, and names the extra
        /// document for 701, 703 and 704 (for example "701" opens WP701-1.docx).
        /// </summary>
        public string ScoreNum
        {
            get { return _ScoreNum; }
            set { _ScoreNum = value; }
        }
        /// <summary>
        /// Only used in the log header; ExecScore sets it to ScoreNum when it is still empty.
        /// </summary>
        public string GroupNum
        {
            get { return _GroupNum; }
            set { _GroupNum = value; }
        }
        /// <summary>
        /// Shares its field with the working copy, so after ExecScore this property returns the
        /// temporary copy's path, not the file that was set.
        /// </summary>
        public string SDocxFile
        {
            get { return _sDocxFile; }
            set { _sDocxFile = value; }
        }
        /// <summary>
        /// Folder searched for the WP701-1, WP703-1 and WP704-2 documents; it is also passed to the
        /// 804 checker as ansFolder.
        /// </summary>
        public string SDocxPath
        {
            get { return _sDocxPath; }
            set { _sDocxPath = value; }
        }
        /// <summary>
        /// Path of the key; ExecScore both hands it to the key reader and reads its raw lines to
        /// decide how long to keep going.
        /// </summary>
        public string AnsFile
        {
            get { return _ansFile; }
            set { _ansFile = value; }
        }
        public string OutputStr
        {
            get { return _outputStr; }
        }
        /// <summary>
        /// Sum of the points field of every record that was processed, passed or not; it is the
        /// maximum reachable score.
        /// </summary>
        public double EScore
        {
            get { return _eScore; }
        }
        /// <summary>
        /// Points of the records that passed, together with their zero-point prerequisites.
        /// </summary>
        public double Score
        {
            get { return _Score; }
        }
        public string AnsPath = "";
        public string AnsFilePath = "";
        /// <summary>
        /// Folder of the debug log; the file name comes from utility.log_DebugLog.
        /// </summary>
        public string AppPath = "";
        public string examin_number = "";
        private string _ScoreNum = "";
        private string _GroupNum = "";
        private string _sDocxFile = "";
        private string _sDocxPath = "";
        private string _ansFile = "";
        private string _currentFile = "";
        /// <summary>
        /// One "label,True|False,points" entry per processed record, in key order; the award step
        /// reads it backwards.
        /// </summary>
        private string[] _ScoreHistory;
        private string[] _StrScore;
        private string Num = "";
        private string ErrMsg = "";
        /// <summary>
        /// Points field of the current record; it keeps the previous record's value when a record
        /// has fewer than three fields.
        /// </summary>
        private string ThisScore = "";
        private int _fileCount = 0;
        private double _Score = 0;
        private double _eScore = 0;
        private int _eType;
        private StreamWriter _Log=null;
        private string _outputStr = "";
        private string[] sFile;
        /// <summary>
        /// Has a single slot, so only the first path of the comma-split file list can be opened;
        /// OpenStudentFile relies on that length being 1 to set Stu_doc.
        /// </summary>
        private WordprocessingDocument[] Student=new WordprocessingDocument[1];
        /// <summary>
        /// Must be set before ExecScore; utility.SetData adds a row for each record and then
        /// updates it.
        /// </summary>
        public DataTable msg_dt;
        public ProgressBar progress;
        /// <summary>
        /// Second document (the merge result) for questions 701, 703 and 704; it stays null when
        /// that file is missing.
        /// </summary>
        private WordprocessingDocument Mail_doc;//合併用
        private WordprocessingDocument Stu_doc;

        /// <summary>
        /// Runs the whole scoring pass: open the log, copy and open the document, then one
        /// iteration for each key record until a blank raw line, end of file, or an empty decoded
        /// record.
        /// </summary>
        public void ExecScore()
        {
            string Str = "";
            int i_Count = 0;

            // Opened in append mode, so each run adds to the same log. It must be closed on every
            // exit path, which is why both early returns go through Close or closeAll.
            _Log = new StreamWriter(AppPath + "\\" + utility.log_DebugLog, true);

            if (_GroupNum == "") { _GroupNum = _ScoreNum; }
            _Log.WriteLine("本次評分題號:WORD 2019第 " + _GroupNum + " 題");
            _Log.WriteLine("評分日期:" + DateTime.Today.ToString("yyyy/MM/dd"));

            // Checkers open the document as editable, so they work on a temporary copy and the
            // candidate's own file is left unchanged; an empty result means the source was not
            // found.
            _sDocxFile = copyfile(SDocxFile);

            // A missing source gives the single entry "", and OpenStudentFile then fails on
            // File.Exists.
            sFile = _sDocxFile.Split(',');
            int idx=-1;

            // Without a readable document nothing is scored: Score stays 0, EScore stays 0, and no
            // msg_dt rows are added.
            if (!OpenStudentFile())
            {
                _Log.Close();
                return;
            }

            i_Count = 0;
            // The reader decodes records by their 1-based index, while streamReader only reads the
            // raw key lines to decide when the loop stops.
            global::belvifen_rsa.AnswerReader Anw=new global::belvifen_rsa.AnswerReader();
            Anw.SrcFile = _ansFile;
            StreamReader streamReader = new StreamReader(new FileStream(_ansFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite));
            
            // One raw line is read on each pass, but the record index i_Count can move ahead
            // faster (by Anw.lines and in the 60x cases). The loop can therefore end on an empty
            // decoded record before the raw lines run out.
            while ((Str = streamReader.ReadLine()) != null)
            {
                //遇到空白行就跳開
                if (Str == "" || Str == null) { break; }
                string encodeStr = "";
                
                i_Count++;

                // An empty string means there is no record at this index (AnswerReader maps null
                // to ""). The run ends here and the points already added are kept.
                encodeStr = Anw.GetAnsData(i_Count);
                if (encodeStr == "") 
                {
                    _Log.Flush();
                    closeAll();
                    return;
                }
                // Moves the index past the extra lines the reader reports for this record, so the
                // next lookup starts at the following record.
                i_Count += Anw.lines;

                // Field layout used by the checkers: [0] line number, [2] points, [3] compare
                // mode, [4] object index, [5] object type, [6] expected value, [7] property name,
                // and an optional [8] tolerance.
                _StrScore = encodeStr.Split('|');
                if (_StrScore.Length > 2)
                {
                    ThisScore = _StrScore[2].Trim();
                }

                Num = "第WP" + _ScoreNum + "題:";

                // Adds a "評分中" row and keeps its index, so the same row can be given its final
                // status once the checker returns.
                idx = utility.SetData("評分" + Num, "評分中", 0, true, msg_dt);

                bool result = false;//評分結果

                // Any ScoreNum not listed leaves result false, so every record of that question
                // fails and no points are added.
                switch (_ScoreNum)
                {
                    case "101":
                        WD101 wd101 = new WD101(Stu_doc);
                        wd101.encodeStr = encodeStr;
                        wd101.log = _Log;
                        result = wd101.Score();
                        if (wd101.err != "") { ErrMsg = wd101.err; }
                        break;
                    case "201":
                        ParagraphTextScorer pg201 = new ParagraphTextScorer(Stu_doc);
                        pg201.encodeStr = encodeStr;
                        pg201.log = _Log;
                        result = pg201.Score();
                        if (pg201.err != "") { ErrMsg = pg201.err; }
                        break;
                    case "301":
                        ParagraphSpacingChecker pg301 = new ParagraphSpacingChecker(Stu_doc);
                        pg301.encodeStr = encodeStr;
                        pg301.log = _Log;
                        result = pg301.Score();
                        if (pg301.err != "") { ErrMsg = pg301.err; }
                        break;
                    case "401":
                        StyleChecker pg401 = new StyleChecker(Stu_doc);
                        pg401.encodeStr = encodeStr;
                        pg401.log = _Log;
                        result = pg401.Score();
                        if (pg401.err != "") { ErrMsg = pg401.err; }
                        break;
                    case "501":
                        TableChecker pg501 = new TableChecker(Stu_doc);
                        pg501.encodeStr = encodeStr;
                        pg501.log = _Log;
                        result = pg501.Score();
                        if (pg501.err != "") { ErrMsg = pg501.err; }
                        break;
                    case "601":
                        AnchorScorer pg601 = new AnchorScorer(Stu_doc);
                        // For anchored-object questions the first record only names the object.
                        // When it is the current record, the index moves on to record 2 and that
                        // record is scored instead, and the loop then continues after it.
                        if (i_Count == 1)
                        {
                            i_Count++;
                            pg601.encodeStr = Anw.GetAnsData(i_Count);
                        }
                        else
                        {
                            pg601.encodeStr = encodeStr;
                        }
                        pg601.log = _Log;
                        pg601.getObjecFirst = true;
                        // Field 5 of record 1 is the object type of the object these checkers
                        // locate first (getObjecFirst); a record 1 with fewer than six fields
                        // throws here.
                        string[] s1 = Anw.GetAnsData(1).Split('|');
                        pg601.objectString = s1[5].ToString();
                        result = pg601.Score();
                        if (pg601.err != "")
                        {
                            ErrMsg = pg601.err;
                        }
                        break;
                    case "701":
                        // Merge questions compare the candidate document with the merge result;
                        // Mail_doc is null when OpenStudentFile could not find that file.
                        MergeParagraphChecker pg701 = new MergeParagraphChecker(Stu_doc, Mail_doc);
                        pg701.encodeStr = encodeStr;
                        pg701.log = _Log;
                        result = pg701.Score();
                        if (pg701.err != "") { ErrMsg = pg701.err; }
                        break;
                    case "801":
                        ParagraphTextChecker pg801 = new ParagraphTextChecker(Stu_doc);
                        pg801.encodeStr = encodeStr;
                        pg801.log = _Log;
                        result = pg801.Score();
                        if (pg801.err != "") { ErrMsg = pg801.err; }
                        break;

                    #region 排版第二頁
                    case "102":
                        wd102 pg102 = new wd102(Stu_doc);
                        pg102.encodeStr = encodeStr;
                        pg102.log = _Log;
                        result = pg102.Score();
                        if (pg102.err != "") { ErrMsg = pg102.err; }
                        break;
                    case "202":
                        ParagraphFontScorer pg202 = new ParagraphFontScorer(Stu_doc);
                        pg202.encodeStr = encodeStr;
                        pg202.log = _Log;
                        result = pg202.Score();
                        if (pg202.err != "") { ErrMsg = pg202.err; }
                        break;
                    case "302":
                        ParagraphTabChecker pg302 = new ParagraphTabChecker(Stu_doc);
                        pg302.encodeStr = encodeStr;
                        pg302.log = _Log;
                        result = pg302.Score();
                        if (pg302.err != "") { ErrMsg = pg302.err; }
                        break;
                    case "402":
                        StyleRuleChecker pg402 = new StyleRuleChecker(Stu_doc);
                        pg402.encodeStr = encodeStr;
                        pg402.log = _Log;
                        result = pg402.Score();
                        if (pg402.err != "") { ErrMsg = pg402.err; }
                        break;
                    case "502":
                        TableStructureScorer pg502 = new TableStructureScorer(Stu_doc);
                        pg502.encodeStr = encodeStr;
                        pg502.log = _Log;
                        result = pg502.Score();
                        if (pg502.err != "") { ErrMsg = pg502.err; }
                        break;
                    case "602":
                        ChartScorer pg602 = new ChartScorer(Stu_doc);
                        pg602.encodeStr = encodeStr;
                        pg602.log = _Log;
                        result = pg602.Score();
                        if (pg602.err != "") { ErrMsg = pg602.err; }
                        break;

                    #region 合併功能
                    case "702":
                        MergeTableChecker pg702 = new MergeTableChecker(Stu_doc);
                        pg702.encodeStr = encodeStr;
                        pg702.log = _Log;
                        result = pg702.Score();
                        if (pg702.err != "") { ErrMsg = pg702.err; }
                        break;

                    #endregion

                    case "802":
                        LineNumberChecker pg802 = new LineNumberChecker(Stu_doc);
                        pg802.encodeStr = encodeStr;
                        pg802.log = _Log;
                        result = pg802.Score();
                        if (pg802.err != "") { ErrMsg = pg802.err; }
                        break;
                    #endregion
                    #region 排版第三頁
                    case "103":
                        PageBorderScorer pg103 = new PageBorderScorer(Stu_doc);
                        pg103.encodeStr = encodeStr;
                        pg103.log = _Log;
                        result = pg103.Score();
                        if (pg103.err != "") { ErrMsg = pg103.err; }
                        break;
                    case "203":
                        EastAsianLayoutChecker pg203 = new EastAsianLayoutChecker(Stu_doc);
                        pg203.encodeStr = encodeStr;
                        pg203.log = _Log;
                        result = pg203.Score();
                        if (pg203.err != "") { ErrMsg = pg203.err; }
                        break;
                    case "303":
                        ParagraphChecker pg303 = new ParagraphChecker(Stu_doc);
                        pg303.encodeStr = encodeStr;
                        pg303.log = _Log;
                        result = pg303.Score();
                        if (pg303.err != "") { ErrMsg = pg303.err; }
                        break;
                    case "403":
                        ParagraphStyleChecker pg403 = new ParagraphStyleChecker(Stu_doc);
                        pg403.encodeStr = encodeStr;
                        pg403.log = _Log;
                        result = pg403.Score();
                        if (pg403.err != "") { ErrMsg = pg403.err; }
                        break;
                    case "503":
                        TableAlignmentScorer pg503 = new TableAlignmentScorer(Stu_doc);
                        pg503.encodeStr = encodeStr;
                        pg503.log = _Log;
                        result = pg503.Score();
                        if (pg503.err != "") { ErrMsg = pg503.err; }
                        break;
                    case "603":
                        PictureAnchorScorer pg603 = new PictureAnchorScorer(Stu_doc);
                        if (i_Count == 1)
                        {
                            i_Count++;
                            pg603.encodeStr = Anw.GetAnsData(i_Count);
                        }
                        else
                        {
                            pg603.encodeStr = encodeStr;
                        }
                        pg603.log = _Log;
                        pg603.getObjecFirst = true;
                        string[] s2 = Anw.GetAnsData(1).Split('|');
                        pg603.objectString = s2[5].ToString();
                        result = pg603.Score();
                        if (pg603.err != "")
                        {
                            ErrMsg = pg603.err;
                        }
                        break;
                     case "703":
                        MergeParagraphContainsChecker pg703 = new MergeParagraphContainsChecker(Stu_doc, Mail_doc);
                        pg703.encodeStr = encodeStr;
                        pg703.log = _Log;
                        result = pg703.Score();
                        if (pg703.err != "") { ErrMsg = pg703.err; }
                        break;
                       case "803":
                        Wp803Scorer pg803 = new Wp803Scorer(Stu_doc);
                        pg803.encodeStr = encodeStr;
                        pg803.log = _Log;
                        result = pg803.Score();
                        if (pg803.err != "") { ErrMsg = pg803.err; }
                        break;
                     #endregion
                    #region 排版第四頁
                    case "104":
                        ColumnScorer pg104 = new ColumnScorer(Stu_doc);
                        pg104.encodeStr = encodeStr;
                        pg104.log = _Log;
                        result = pg104.Score();
                        if (pg104.err != "") { ErrMsg = pg104.err; }
                        break;
                    case "204":
                        HyperlinkAndSymbolChecker pg204 = new HyperlinkAndSymbolChecker(Stu_doc);
                        pg204.encodeStr = encodeStr;
                        pg204.log = _Log;
                        result = pg204.Score();
                        if (pg204.err != "") { ErrMsg = pg204.err; }
                        break;
                    case "304":
                        TabNumberingChecker pg304 = new TabNumberingChecker(Stu_doc);
                        pg304.encodeStr = encodeStr;
                        pg304.log = _Log;
                        result = pg304.Score();
                        if (pg304.err != "") { ErrMsg = pg304.err; }
                        break;
                    case "404":
                        NumberingChecker pg404 = new NumberingChecker(Stu_doc);
                        pg404.encodeStr = encodeStr;
                        pg404.log = _Log;
                        result = pg404.Score();
                        if (pg404.err != "") { ErrMsg = pg404.err; }
                        break;
                    case "504":
                        TableRowOrderScorer pg504 = new TableRowOrderScorer(Stu_doc);
                        pg504.encodeStr = encodeStr;
                        pg504.log = _Log;
                        result = pg504.Score();
                        if (pg504.err != "") { ErrMsg = pg504.err; }
                        break;
                    case "604":
                        SmartArtScorer pg604 = new SmartArtScorer(Stu_doc);
                        pg604.encodeStr = encodeStr;
                        pg604.log = _Log;
                        result = pg604.Score();
                        if (pg604.err != "") { ErrMsg = pg604.err; }
                        break;
                    case "704":
                        PageSetupChecker pg704 = new PageSetupChecker(Stu_doc, Mail_doc);
                        pg704.encodeStr = encodeStr;
                        pg704.log = _Log;
                        result = pg704.Score();
                        if (pg704.err != "") { ErrMsg = pg704.err; }
                        break;
                    case "804":
                        Wp804Scorer pg804 = new Wp804Scorer(Stu_doc);
                        pg804.encodeStr = encodeStr;
                        pg804.log = _Log;
                        // Only 804 is given the candidate's folder, so that its checker can look
                        // for files next to the document.
                        pg804.ansFolder = SDocxPath;
                        result = pg804.Score();
                        if (pg804.err != "") { ErrMsg = pg804.err; }
                        break;

                    #endregion
                    #region 排版第五頁
                    case "105":
                        PageBackgroundScorer pg105 = new PageBackgroundScorer(Stu_doc);
                        pg105.encodeStr = encodeStr;
                        pg105.log = _Log;
                        result = pg105.Score();
                        if (pg105.err != "") { ErrMsg = pg105.err; }
                        break;
                    case "205":
                        RunShadingChecker pg205 = new RunShadingChecker(Stu_doc);
                        pg205.encodeStr = encodeStr;
                        pg205.log = _Log;
                        result = pg205.Score();
                        if (pg205.err != "") { ErrMsg = pg205.err; }
                        break;
                    case "305":
                        BulletChecker pg305 = new BulletChecker(Stu_doc);
                        pg305.encodeStr = encodeStr;
                        pg305.log = _Log;
                        result = pg305.Score();
                        if (pg305.err != "") { ErrMsg = pg305.err; }
                        break;
                    case "405":
                        StyleIdChecker pg405 = new StyleIdChecker(Stu_doc);
                        pg405.encodeStr = encodeStr;
                        pg405.log = _Log;
                        result = pg405.Score();
                        if (pg405.err != "") { ErrMsg = pg405.err; }
                        break;
                    case "505":
                        TableCellFormatScorer pg505 = new TableCellFormatScorer(Stu_doc);
                        pg505.encodeStr = encodeStr;
                        pg505.log = _Log;
                        result = pg505.Score();
                        if (pg505.err != "") { ErrMsg = pg505.err; }
                        break;
                    case "605":
                        AnchorDrawingChecker pg605 = new AnchorDrawingChecker(Stu_doc);
                        if (i_Count == 1)
                        {
                            i_Count++;
                            pg605.encodeStr = Anw.GetAnsData(i_Count);
                        }
                        else
                        {
                            pg605.encodeStr = encodeStr;
                        }
                        pg605.log = _Log;
                        pg605.getObjecFirst = true;
                        string[] s3 = Anw.GetAnsData(1).Split('|');
                        pg605.objectString = s3[5].ToString();
                        result = pg605.Score();
                        if (pg605.err != "")
                        {
                            ErrMsg = pg605.err;
                        }
                        break;
                    case "705":
                        ParagraphContainsChecker pg705 = new ParagraphContainsChecker(Stu_doc);
                        pg705.encodeStr = encodeStr;
                        pg705.log = _Log;
                        result = pg705.Score();
                        if (pg705.err != "") { ErrMsg = pg705.err; }
                        break;
                    case "805":
                        Wp805Scorer pg805 = new Wp805Scorer(Stu_doc);
                        pg805.encodeStr = encodeStr;
                        pg805.log = _Log;
                        result = pg805.Score();
                        if (pg805.err != "") {ErrMsg = pg805.err;}
                        break;
                    #endregion
                }

                // Passes back the index from the first SetData call, so the "評分中" row is updated
                // to its final status.
                if (result)
                {
                    utility.SetData("評分第" + Num + "題", "評分完成", idx, false, msg_dt);
                }
                else
                {
                    utility.SetData("評分第" + Num + "題", "評分錯誤", idx, false, msg_dt);
                }

                //儲存評分結果
                AddScoreHistory(Num, result.ToString());

                _eScore += Convert.ToDouble(ThisScore);


                // A scoring record only earns its points if the zero-point records just before it
                // also passed. The loop walks the history backwards from the previous entry and
                // stops at the first entry whose points field is not "0". Example: entries (A,
                // True, 0), (B, False, 0), (C, True, 2) leave C with no points because B failed.
                // With (A, False, 1), (B, True, 0), (C, True, 2), the walk stops at A, so C earns
                // 2.
                bool bTmpRes = false;
                //過去此題有過評分記錄?
                if (result && Convert.ToDouble(ThisScore) > 0)
                {
                    bTmpRes = true;
                    if (_ScoreHistory.Length > 1)
                    {
                        for (int i = _ScoreHistory.Length - 2; i >= 0; i--)
                        {
                            string[] sTmp = _ScoreHistory[i].Split(',');
                            // This is a string comparison, so only a points field of exactly "0"
                            // marks a prerequisite; "0.0" ends the walk.
                            if (sTmp[2] != "0") { break; }//沒有可比對的過程
                            if (sTmp[1].ToLower() == "false")
                            {
                                bTmpRes = false;
                                break;
                            }
                        }
                    }
                }
                // Zero-point records never add points and never write an output line; they only
                // act as prerequisites for the next scoring record.
                if (bTmpRes && Convert.ToDouble(ThisScore) > 0)
                {
                    _Score += Convert.ToDouble(ThisScore);
                    // The figure printed is the running total, not this record's points. Two
                    // passing records worth 2 and 3 print 得2分 and then 得5分.
                    _outputStr += Num + "設定正確，得" + _Score.ToString() + "分\r\n";
                }
                else if (!bTmpRes && Convert.ToDouble(ThisScore) > 0)
                {
                    // ErrMsg is only changed when a checker reports a non-empty err, so it holds
                    // the most recent message any checker reported.
                    _outputStr += Num + ErrMsg + "\r\n";
                }
            }

            // The normal exit; it closes the raw reader, then flushes and closes the log, closes
            // the documents and deletes the working copy.
            streamReader.Close();
            _Log.Flush();
            closeAll();
        }
        /// <summary>
        /// Closes the log before the documents, so the log can no longer be written once CloseDoc
        /// runs.
        /// </summary>
        private void closeAll()
        {
            _Log.Close();
            CloseDoc();
        }
        /// <summary>
        /// Path.GetTempFileName creates an empty file; it is deleted and ".docx" is added to get a
        /// fresh path with the extension the Open XML SDK expects. The source is copied there with
        /// overwrite on.
        /// </summary>
        private string copyfile(string srcFn)
        {
            string tmp = Path.GetTempFileName();
            File.Delete(tmp);
            tmp = tmp + ".docx";
            string srcFile = new FileInfo(srcFn).Name;
            string srcPath = new FileInfo(srcFn).Directory.FullName + "\\";

            // A missing source returns "" rather than throwing; callers treat that as "file not
            // found".
            if (File.Exists(srcPath + srcFile))
            {
                File.Copy(srcPath + srcFile, tmp, true);
                return tmp;
            }

            return "";
        }
        /// <summary>
        /// Returns after the first list entry either way: true when that file exists and has been
        /// opened, false otherwise. A false result skips the whole run.
        /// </summary>
        private bool OpenStudentFile()
        {
            int i = 0;

            for (i = 0; i <= sFile.Length - 1; i++)
            {
                if (File.Exists(sFile[i].ToString()))
                {
                    // Opened as editable, so changes a checker makes go to the temporary copy.
                    Student[i] = WordprocessingDocument.Open(sFile[i], true);

                    // Student always has one slot, so this sets Stu_doc, which every checker is
                    // given.
                    if (Student.Length == 1)
                    {
                        Stu_doc = Student[0];
                    }

                    // The merge result is looked up in the candidate's folder and opened from its
                    // own temporary copy. If it is missing, only a log line is written and scoring
                    // goes on with Mail_doc null.
                    if (_ScoreNum == "701" || _ScoreNum == "703")
                    {
                        string filename = "WP" + _ScoreNum + "-1.docx";
                        if(!File.Exists(SDocxPath + "//" + filename))
                        {
                            _Log.WriteLine("第" + _ScoreNum + "題錯誤,因為找不到合併後文件");
                        }
                        else
                        {
                            string mergeSrc= copyfile(SDocxPath + "//WP" + _ScoreNum +"-1.docx");
                            Mail_doc = WordprocessingDocument.Open(mergeSrc, true);
                        }
                    }
                    else if (_ScoreNum == "704")
                    {
                        string filename = "WP" + _ScoreNum + "-2.docx";
                        if (!File.Exists(SDocxPath + "//" + filename))
                        {
                            _Log.WriteLine("第" + _ScoreNum + "題錯誤,因為找不到合併後文件");
                        }
                        else
                        {
                            string mergeSrc = copyfile(SDocxPath + "//WP" + _ScoreNum + "-2.docx");
                            Mail_doc = WordprocessingDocument.Open(mergeSrc, true);
                        }
                    }
                    
                    // Returns true even when the merge document could not be opened; only the main
                    // document decides success.
                    return true;
                }
                else
                {
                    return false;
                }
            }
            return false;
        }
        /// <summary>
        /// 記錄此次評分的結果與配分
        /// </summary>
        private void AddScoreHistory(string num, string res)
        {
            // Array.Resize on null creates a one-slot array whose element is null, and the line
            // below fills that slot.
            if (_ScoreHistory == null)
            {
                Array.Resize(ref _ScoreHistory, 1);
            }
            else if (_ScoreHistory[_ScoreHistory.Length - 1] != "")
            {
                Array.Resize(ref _ScoreHistory, _ScoreHistory.Length + 1);
            }
            // Every stored entry is non-empty, so each later call grows the array by one and the
            // history keeps every record in order.
            _ScoreHistory[_ScoreHistory.Length - 1] = num + "," + res + "," + ThisScore;
        }
        /// <summary>
        /// Disposes every opened document, then removes the working copy; a failed delete is
        /// ignored so closing never throws.
        /// </summary>
        private void CloseDoc()
        {
            foreach (WordprocessingDocument doc in Student)
            {
                doc.Close();
                doc.Dispose();
            }
            if (Mail_doc != null)
            {
                Mail_doc.Close();
                Mail_doc.Dispose();
            }
            try
            {
                File.Delete(_sDocxFile);
            }
            catch { }
        }
    }
}
namespace RalnoVex.word

{
    /// <summary>
    /// Checks page size, orientation, margins and page background for question 101. Score is called
    /// once per key record, and the checker reports a failure through err (a short text for the
    /// output) and log (details).
    /// </summary>
    public class WD101
    {
        public StreamWriter log;
        private WordprocessingDocument Stu_doc;
        private string Num = "";
        private string ErrMsg = "";
        private string ThisScore = "";

        private string Compare = "";
        private string ObjGet = "";
        private string ObjType = "";
        private string ObjData = "";
        private string PropertyName = "";
        private string buffer = "";  //設定值
        private string objIndex = "";  //第幾個物件
        private string lineNum = "";
        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        /// <summary>
        /// Short messages chosen for err: [0] page size, [1] margins, [2] background, [3] property
        /// not found (any exception while reading).
        /// </summary>
        private string[] errs ={"紙張大小設定錯誤",
                "邊界設定錯誤",
                "頁面背景設定錯誤",
                "找不到物件屬性"};
        private string topic = "第WP101題:";

        public WD101(WordprocessingDocument s)
        {
            this.Stu_doc = s;
        }

        /// <summary>
        /// Parses the record, then sends it to the margin check, the page-size check or the
        /// background check. Any other object type returns false with an empty err.
        /// </summary>
        public bool Score()
        {
            // A record with fewer than eight fields throws here, before any try block, and the
            // exception goes up to ExecScore.
            string[] s = encodeStr.Split('|');
            lineNum = s[0].Trim() + ".";
            Compare = s[3].Trim();
            objIndex = s[4].Trim();
            ObjType = s[5].Trim();
            ObjData = s[6].Trim();
            PropertyName = s[7].Trim();
            if (s.Length > 8)
            {
                buffer = s[8].Trim();
            }
            // Reset for each record, so a message from an earlier call cannot carry over.
            this.err = "";
            bool rtn = false;
            if (ObjType == "pagesetup")
            {
                // Any property whose name contains "margin" (for example "TopMargin") goes to the
                // margin check; everything else is treated as a page-size property.
                if (PropertyName.ToLower().Trim().IndexOf("margin") > -1)
                {
                    rtn = chkpagesetup_margin();
                }
                else
                {
                    rtn = chkpagesetup();
                }
            }
            else if (ObjType == "background")
            {
                rtn = chkbackground();
            }

            return rtn;
        }
        /// <summary>
        /// Compares the document background colour with the expected value. A missing background
        /// element or colour throws, and that is reported as "property not found" instead of as a
        /// wrong value.
        /// </summary>
        private bool chkbackground()
        {
            string strvalue = "";
            try
            {
                DocumentBackground documentBackground = Stu_doc.MainDocumentPart.Document.DocumentBackground;
                strvalue = documentBackground.Color.Value.ToString();
                bool result = compare(strvalue, ObjData);
                if (!result)
                {
                    err = errs[2];
                }
                return result;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[3];
                log.WriteLine(errMsg);
                return false ;
            }
        }
        /// <summary>
        /// Reads one page-size attribute, chosen by property name, from the body-level section
        /// properties; a property name it does not know fails with the page-size message.
        /// </summary>
        private bool chkpagesetup()
        {
            bool rtnv = false;
            string strvalue = "";
            try
            {
                
                // The sectPr that is a direct child of the body belongs to the document's last
                // section, so only that section's page size is checked.
                PageSize pageSize = Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<SectionProperties>().GetFirstChild<PageSize>();

                switch (PropertyName.Trim().ToLower())
                {
                    case "pagewidth":
                        //取得紙張寬度
                        strvalue = pageSize.Width.Value.ToString();
                        rtnv = compare(strvalue, ObjData);
                        break;
                    case "pageheight":
                        //取得紙張高度
                        strvalue = pageSize.Height.Value.ToString();
                        rtnv = compare(strvalue, ObjData);
                        break;
                    case "papersize":
                        //取得紙張大小   ushort
                        strvalue = pageSize.Code.Value.ToString();
                        rtnv = compare(strvalue, ObjData);
                        break;
                    case "orientation":
                        //取得紙張方向
                        strvalue = pageSize.Orient == null ? PageOrientationValues.Portrait.ToString() : pageSize.Orient.Value.ToString();
                        // A missing orient attribute counts as portrait, and the value is
                        // lowercased, so the expected value in the key must be lowercase.
                        rtnv = compare(strvalue.ToLower(), ObjData);
                        break;
                    default:
                        break;
                }
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[3];
                log.WriteLine(errMsg);
                return false;
            }

            // A false result from compare, including an unknown compare mode, is reported as a
            // page-size error; exceptions have already returned errs[3].
            if (!rtnv)
            {
                err = errs[0];
            }
            return rtnv;
        }
        /// <summary>
        /// Same approach as chkpagesetup, but for the last section's margin values; a mismatch sets
        /// the margin message.
        /// </summary>
        private bool chkpagesetup_margin()  //檢查邊界設定
        {
            try
            {
                bool rtnv = false;
                string strvalue = "";
                
                // A missing pgMar element or margin attribute throws, and the catch below reports
                // it as "property not found".
                PageMargin pageMargin = Stu_doc.MainDocumentPart.Document.Body.GetFirstChild<SectionProperties>().GetFirstChild<PageMargin>();

                switch (PropertyName.Trim().ToLower())
                {
                    case "topmargin":
                        //取得邊界上
                        strvalue = pageMargin.Top.Value.ToString();
                        rtnv = compare(strvalue, ObjData);
                        break;
                    case "bottommargin":
                        //取得邊界下
                        strvalue = pageMargin.Bottom.Value.ToString();
                        rtnv = compare(strvalue, ObjData);
                        break;

                    case "leftmargin":
                        //取得邊界左
                        strvalue = pageMargin.Left.Value.ToString();
                        rtnv = compare(strvalue, ObjData);
                        break;
                    case "rightmargin":
                        //取得邊界右
                        strvalue = pageMargin.Right.Value.ToString();
                        rtnv = compare(strvalue, ObjData);
                        break;
                    default:
                        break;
                }

                if (!rtnv)
                {
                    err = errs[1];
                }
                return rtnv;
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[3];
                log.WriteLine(errMsg);
                return false;
            }
        }
        /// <summary>
        /// s is the value read from the document and a is the expected value from the key. Mode "1"
        /// is an exact, case-sensitive string match, mode "2" a numeric range check, and any other
        /// mode fails without a log line.
        /// </summary>
        private bool compare(string s, string a)
        {
            bool rtnv = false;

            if (Compare == "1")
            {
                if (s.Equals(a))
                {
                    rtnv = true;
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            else if (Compare == "2")//比上下緩衝
            {
                // Passes when the expected value lies within the document value plus or minus the
                // tolerance. Example: s=1440 and buffer=20 give the range 1420–1460, so a=1450
                // passes and a=1470 fails. A non-numeric value or an empty tolerance throws, and
                // the caller's catch reports it as "property not found".
                double s1=Convert.ToDouble(s);
                double a1=Convert.ToDouble(a);
                if (a1 > s1+Convert.ToDouble(buffer) || a1 < s1-Convert.ToDouble(buffer))
                {
                    rtnv = false;
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" +
                        s1.ToString() + "加減緩衝值" + buffer + "小於或大於" + a1.ToString();
                    log.WriteLine(errMsg);
                }
                else
                {
                    rtnv = true;
                }
            }

            return rtnv;
        }
    }
    /// <summary>
    /// Checks the column settings (count, spacing, separator line) for question 102. It only
    /// accepts the body-level section when that section's revision id matches a specific paragraph
    /// of the body.
    /// </summary>
    class wd102
    {
        public StreamWriter log;
        private WordprocessingDocument Stu_doc;
        private string Compare = "";
        private string ObjType = "";
        private string ObjData = "";
        private string PropertyName = "";
        private string objIndex = "";  //第幾個物件
        private string lineNum = "";
        public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
        private string[] errs ={"分欄設定錯誤",
                "欄間距設定錯誤",
                "欄分隔線設定錯誤",
                "找不到物件屬性"};
        private string topic = "第WP102題:";

        public wd102(WordprocessingDocument s)
        {
            this.Stu_doc = s;
        }
        public bool Score()
        {
            string[] s = encodeStr.Split('|');
            lineNum = s[0].Trim() + ".";
            Compare = s[3].Trim();
            objIndex = s[4].Trim();
            ObjType = s[5].Trim();
            ObjData = s[6].Trim();
            PropertyName = s[7].Trim();
            bool rtn = false;
            
            // err is cleared after getSectionProp, so a message set by that method's catch is
            // replaced by "版面設定錯誤" whenever no section is returned.
            SectionProperties sp= getSectionProp();
            this.err = "";
            if (sp == null)
            {
                err = "版面設定錯誤";
                return false;
            }

            rtn=chksection(sp);

            return rtn;
        }
        /// <summary>
        /// Returns the body-level section properties only when their RsidR matches the
        /// RsidParagraphAddition of the body's seventh child. Otherwise it returns null, and also
        /// returns null when that child is missing, is not a paragraph, or has no revision id.
        /// </summary>
        private SectionProperties getSectionProp()  //取得最後一個節
        {
            string s1 = "";

            try
            {
                SectionProperties sp=null;
                Body b = Stu_doc.MainDocumentPart.Document.Body;
                // ElementAt(6) is the seventh child of the body, counting zero-based.
                s1 = ((Paragraph)b.ElementAt(6)).RsidParagraphAddition.Value.ToString();
                sp = b.GetFirstChild<SectionProperties>();

                if (sp.RsidR.Value.ToString() == s1)
                {
                    return sp;
                }
                else
                {
                    return null;
                }
            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[1];
                log.WriteLine(errMsg);
                return null;
            }
        }
        /// <summary>
        /// Reads one attribute of the section's columns element and compares it with the expected
        /// value. On success err is cleared; on failure it keeps the message for the property being
        /// checked.
        /// </summary>
        private bool chksection(SectionProperties sp)  //分欄
        {
            bool rtnv = false;
            try
            {
                Columns columns = sp.GetFirstChild<Columns>();
                string s1 = "";
                switch (PropertyName.Trim().ToLower())
                {
                    // err is set before the value is read, so if the attribute is missing and
                    // reading throws, the catch keeps this specific message.
                    case "space":
                        err = errs[1];
                        s1 = columns.Space.Value.ToString();
                        rtnv = compare(s1.Trim(), ObjData.Trim());
                        break;
                    case "separator":
                        err = errs[2];
                        // The separator is an on/off attribute whose value turns into the text
                        // "True" or "False", and the key must match that case exactly. If the
                        // attribute is missing, reading it throws and errs[2] is reported.
                        s1 = columns.Separator.Value.ToString();
                        rtnv = compare(s1.Trim(), ObjData.Trim());
                        break;
                    case "columncount":
                        err = errs[0];
                        s1 = columns.ColumnCount.Value.ToString();
                        rtnv = compare(s1.Trim(), ObjData.Trim());
                        break;
                    default:
                        break;
                }
                // An unknown property name reaches this point with rtnv false and err still empty,
                // so the failure has no short message.
                if (rtnv)
                {
                    err = "";
                }
                return rtnv;

            }
            catch
            {
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                // Only falls back to "property not found" when no property-specific message was
                // set, for example when the columns element itself is missing.
                if (err == "")
                {
                    err = errs[errs.Length - 1];
                }
                log.WriteLine(errMsg);
                return false;
            }
        }
        /// <summary>
        /// Only mode "1" (exact, case-sensitive equality) can pass here; any other compare mode
        /// returns false without logging.
        /// </summary>
        private bool compare(string s, string a)
        {
            bool rtnv = false;

            if (Compare == "1")
            {
                if (s.Equals(a))
                {
                    rtnv = true;
                }
                else
                {
                    errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                    log.WriteLine(errMsg);
                }
            }
            return rtnv;
        }
    }
}
