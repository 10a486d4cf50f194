/*
 * Grades one student's Excel 2019 answer workbook against an encoded answer key, using the
 * exercise selected by ScoreNum. ExecScore copies the student file to a temp path and opens it
 * through OpenStudentFile. It then reads the key item by item and hands each item's encoded string
 * to the scorer class picked by ScoreNum. Each result is folded into a running score, a score
 * history and message text. Set AppPath, ScoreNum, SpreadsheetFile, AnsFile and msg_dt before
 * calling ExecScore, and read Score, EScore and OutputStr after it returns.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.IO;
using DocumentFormat.OpenXml.Packaging;

namespace RalnoVex
{
    /// <summary>
    /// Holds the state of one grading run; ExecScore never resets the totals, history or output
    /// text, so a second call on the same instance adds to the first.
    /// </summary>
    public class ExcelScore
    {
        /// <summary>
        /// Exercise number such as "101"; it selects the scorer in ExecScore's switch and is
        /// embedded in every item label.
        /// </summary>
        private string _ScoreNum = "";
        /// <summary>
        /// Shown only in the log header; when left empty, ExecScore copies ScoreNum into it.
        /// </summary>
        private string _GroupNum = "";
        /// <summary>
        /// Starts as the student's workbook path; ExecScore overwrites it with the temp copy path
        /// returned by copyfile, or with "" when the source file is missing.
        /// </summary>
        private string _sXlsxFile = "";
        private string _sXlsxPath = "";
        /// <summary>
        /// Path of the encoded answer key; ExecScore reads it line by line and AnswerReader reads
        /// it through SrcFile.
        /// </summary>
        private string _ansFile = "";
        private string _currentFile = "";
        /// <summary>
        /// Item label ("第EX" + ScoreNum + "題:"), rebuilt for each item and used as the history key
        /// and the output prefix.
        /// </summary>
        private string Num = "";
        /// <summary>
        /// Keeps the most recent non-empty err from any scorer; ExecScore never clears it between
        /// items.
        /// </summary>
        private string ErrMsg = "";
        private string ThisScore = "";

        /// <summary>
        /// Number of comma-separated entries in sFile; a value above 1 makes ExecScore read field 9
        /// of each item.
        /// </summary>
        private int _fileCount;
        /// <summary>
        /// One "label,True|False,points" entry per graded item, in grading order; the pass check in
        /// ExecScore walks it backwards.
        /// </summary>
        private string[] _ScoreHistory;
        private string[] _StrScore;
        /// <summary>
        /// Points earned: the sum of ThisScore over the items that passed.
        /// </summary>
        private double _Score;
        /// <summary>
        /// Points available: the sum of ThisScore over every item graded, whether it passed or not.
        /// </summary>
        private double _eScore;
        private int _eType;
        private string _outputStr = "";
        /// <summary>
        /// Debug log, opened in append mode by ExecScore and passed to every scorer; it is closed
        /// at the end of ExecScore or in closeAll.
        /// </summary>
        private StreamWriter _Log;
        public string AnsPath = "";
        public string AnsFilePath = "";
        public string AppPath = "";
        public string examin_number = "";

        /// <summary>
        /// Temp workbook paths, produced by splitting the copied path on commas.
        /// </summary>
        string[] sFile;
        /// <summary>
        /// Status table handed to utility.SetData for progress rows.
        /// </summary>
        public DataTable msg_dt;
        public string ScoreNum
        {
            get { return _ScoreNum; }
            set {_ScoreNum = value;}
        }

        public string GroupNum
        {
            get { return _GroupNum; }
            set { _GroupNum = value; }
        }

        public string SpreadsheetFile
        {
            get { return _sXlsxFile; }
            set { _sXlsxFile = value; }
        }

        public string SpreadsheetPath
        {
            get { return _sXlsxPath; }
            set { _sXlsxPath = value; }
        }

        public string AnsFile
        {
            get { return _ansFile; }
            set { _ansFile = value; }
        }
        public ProgressBar progress;
        /// <summary>
        /// Document handed to each scorer; OpenStudentFile sets it only when exactly one file is
        /// listed.
        /// </summary>
        SpreadsheetDocument Stu_doc;
        /// <summary>
        /// One slot, so OpenStudentFile fills only index 0 and CloseDoc closes that one document.
        /// </summary>
        SpreadsheetDocument[] Student = new SpreadsheetDocument[1];
        /// <summary>
        /// Text gathered for each positive-point item: either a success line or the current ErrMsg,
        /// each ending in CRLF.
        /// </summary>
        public string OutputStr { get { return _outputStr; } }
        public double EScore { get { return _eScore; } }
        public double Score { get { return _Score; } }
        /// <summary>
        /// Runs the whole grading pass. The order matters: the log must be open before anything
        /// writes to it, and the temp copy must exist before OpenStudentFile opens it.
        /// </summary>
        public void ExecScore()
        {
            string readTxt = "";
            int itemCount = 0;
            // Opens in append mode, so successive runs build up in the same debug log file.
            _Log = new StreamWriter(AppPath + @"\"+ utility.log_DebugLog, true);
            if (_GroupNum == "") { _GroupNum = _ScoreNum; }
            _Log.WriteLine("本次評分題號:EXCEL 2019第 " + _GroupNum + " 題");
            _Log.WriteLine("評分日期:" + DateTime.Today.ToString("yyyy/MM/dd"));
            // Replaces the path with the temp copy, so the workbook that is opened editable is the
            // copy.
            _sXlsxFile = copyfile(_sXlsxFile);
            sFile = _sXlsxFile.Split(',');
            int Msg_row = -1;
            // On an open failure the log is closed and nothing is scored; Score, EScore and
            // OutputStr keep their previous values.
            if (!OpenStudentFile())
            {
                _Log.Flush();
                _Log.Close();
                return;
            }

            itemCount = 0;
            belvifen_rsa.AnswerReader ans = new belvifen_rsa.AnswerReader();
            ans.SrcFile = _ansFile;
            // This reader only paces the loop and detects the end; each item's content comes from
            // AnswerReader, keyed by its starting line number.
            StreamReader sr = new StreamReader(new FileStream(_ansFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite));
            while ((readTxt = sr.ReadLine()) != null)
            {
                // Stops at end of file or at the first empty line, so items after a blank line are
                // never graded.
                if (readTxt == "" || readTxt == null) { break; }
                string encodeStr = "";
                itemCount++;
                encodeStr = ans.GetAnsData(itemCount);
                // An empty decode ends the run early: the log and documents are closed and the
                // temp copy is deleted, while items already graded keep their totals.
                if (encodeStr == "") { _Log.Flush(); closeAll(); return; }
                itemCount += ans.lines;
                _StrScore = encodeStr.Split('|');
                // With fewer than three fields, ThisScore keeps the previous item's value.
                if (_StrScore.Length > 2) ThisScore = _StrScore[2].Trim();
                Num = "第EX" + _ScoreNum + "題:";
                // Adds a progress row and keeps its index, so the same row can be rewritten with
                // the outcome after scoring.
                Msg_row = utility.SetData("評分" + Num, "評分中", 0, true, msg_dt);
                // With more than one file, field 9 of the item is stored as the file name for that
                // item.
                if (_fileCount > 1)
                {
                    _currentFile = _StrScore[9].Trim();
                }
                    // Stays false when ScoreNum matches no case, so such items are recorded as
                    // failed.
                    bool r = false;
                    // Each case builds the scorer for one exercise on Stu_doc, gives it the
                    // encoded item and the log, and takes its bool result; the cases differ only
                    // in the class they use.
                    switch (_ScoreNum)
                    {
                        case "101":
                            RalnoVex.excel.ColumnFormatScorer ex101 = new excel.ColumnFormatScorer(Stu_doc);
                            ex101.encodeStr = encodeStr;
                            ex101.log = _Log;
                            r = ex101.Score();
                            if (ex101.err != "") { ErrMsg = ex101.err; }
                            break;
                        case "201":
                            RalnoVex.excel.HiddenAndTextChecker ex201 = new excel.HiddenAndTextChecker(Stu_doc);
                            ex201.encodeStr = encodeStr;
                            ex201.log = _Log;
                            r = ex201.Score();
                            if (ex201.err != "") { ErrMsg = ex201.err; }
                            break;
                        case "301":
                            RalnoVex.excel.Exercise301Scorer ex301 = new excel.Exercise301Scorer(Stu_doc);
                            ex301.encodeStr = encodeStr;
                            ex301.log = _Log;
                            r = ex301.Score();
                            if (ex301.err != "") { ErrMsg = ex301.err; }
                            break;

                        case "401":
                            RalnoVex.excel.CellScorer ex401 = new excel.CellScorer(Stu_doc);
                            ex401.encodeStr = encodeStr;
                            ex401.log = _Log;
                            r = ex401.Score();
                            if (ex401.err != "") { ErrMsg = ex401.err; }
                            break;

                        case "501":
                            RalnoVex.excel.PivotCellScorer ex501 = new excel.PivotCellScorer(Stu_doc);
                            ex501.encodeStr = encodeStr;
                            ex501.log = _Log;
                            r = ex501.Score();
                            if (ex501.err != "") { ErrMsg = ex501.err; }
                            break;

                        case "601":
                            RalnoVex.excel.DefinedNameScorer ex601 = new excel.DefinedNameScorer(Stu_doc);
                            ex601.encodeStr = encodeStr;
                            ex601.log = _Log;
                            r = ex601.Score();
                            if (ex601.err != "") { ErrMsg = ex601.err; }
                            break;

                        case "102":
                            RalnoVex.excel.MergeConditionScorer ex102 = new excel.MergeConditionScorer(Stu_doc);
                            ex102.encodeStr = encodeStr;
                            ex102.log = _Log;
                            r = ex102.Score();
                            if (ex102.err != "") { ErrMsg = ex102.err; }
                            break;

                        case "202":
                            RalnoVex.excel.SheetStateChecker ex202 = new excel.SheetStateChecker(Stu_doc);
                            ex202.encodeStr = encodeStr;
                            ex202.log = _Log;
                            r = ex202.Score();
                            if (ex202.err != "") { ErrMsg = ex202.err; }
                            break;

                        case "302":
                            RalnoVex.excel.Excel302Scorer ex302 = new excel.Excel302Scorer(Stu_doc);
                            ex302.encodeStr = encodeStr;
                            ex302.log = _Log;
                            r = ex302.Score();
                            if (ex302.err != "") { ErrMsg = ex302.err; }
                            break;

                        case "402":
                            RalnoVex.excel.Exercise402Scorer ex402 = new excel.Exercise402Scorer(Stu_doc);
                            ex402.encodeStr = encodeStr;
                            ex402.log = _Log;
                            r = ex402.Score();
                            if (ex402.err != "") { ErrMsg = ex402.err; }
                            break;

                        case "502":
                            RalnoVex.excel.ValidationNameScorer ex502 = new excel.ValidationNameScorer(Stu_doc);
                            ex502.encodeStr = encodeStr;
                            ex502.log = _Log;
                            r = ex502.Score();
                            if (ex502.err != "") { ErrMsg = ex502.err; }
                            break;

                        case "602":
                            RalnoVex.excel.PrintSetupScorer ex602 = new excel.PrintSetupScorer(Stu_doc);
                            ex602.encodeStr = encodeStr;
                            ex602.log = _Log;
                            r = ex602.Score();
                            if (ex602.err != "") { ErrMsg = ex602.err; }
                            break;

                        case "103":
                            RalnoVex.excel.SheetFormatChecker ex103 = new excel.SheetFormatChecker(Stu_doc);
                            ex103.encodeStr = encodeStr;
                            ex103.log = _Log;
                            r = ex103.Score();
                            if (ex103.err != "") { ErrMsg = ex103.err; }
                            break;

                        case "203":
                            RalnoVex.excel.Exercise203Scorer ex203 = new excel.Exercise203Scorer(Stu_doc);
                            ex203.encodeStr = encodeStr;
                            ex203.log = _Log;
                            r = ex203.Score();
                            if (ex203.err != "") { ErrMsg = ex203.err; }
                            break;

                        case "303":
                            RalnoVex.excel.Excel303Scorer ex303 = new excel.Excel303Scorer(Stu_doc);
                            ex303.encodeStr = encodeStr;
                            ex303.log = _Log;
                            r = ex303.Score();
                            if (ex303.err != "") { ErrMsg = ex303.err; }
                            break;

                        case "403":
                            RalnoVex.excel.Exercise403Scorer ex403 = new excel.Exercise403Scorer(Stu_doc);
                            ex403.encodeStr = encodeStr;
                            ex403.log = _Log;
                            r = ex403.Score();
                            if (ex403.err != "") { ErrMsg = ex403.err; }
                            break;

                        case "503":
                            RalnoVex.excel.PivotCellAlignmentScorer ex503 = new excel.PivotCellAlignmentScorer(Stu_doc);
                            ex503.encodeStr = encodeStr;
                            ex503.log = _Log;
                            r = ex503.Score();
                            if (ex503.err != "") { ErrMsg = ex503.err; }
                            break;

                        case "603":
                            RalnoVex.excel.PrintSetupChecker ex603 = new excel.PrintSetupChecker(Stu_doc);
                            ex603.encodeStr = encodeStr;
                            ex603.log = _Log;
                            r = ex603.Score();
                            if (ex603.err != "") { ErrMsg = ex603.err; }
                            break;

                        case "104":
                            RalnoVex.excel.SheetLinkBorderChecker ex104 = new excel.SheetLinkBorderChecker(Stu_doc);
                            ex104.encodeStr = encodeStr;
                            ex104.log = _Log;
                            r = ex104.Score();
                            if (ex104.err != "") { ErrMsg = ex104.err; }
                            break;
                        case "204":
                            RalnoVex.excel.Exercise204Scorer ex204 = new excel.Exercise204Scorer(Stu_doc);
                            ex204.encodeStr = encodeStr;
                            ex204.log = _Log;
                            r = ex204.Score();
                            if (ex204.err != "") { ErrMsg = ex204.err; }
                            break;
                        case "304":
                            RalnoVex.excel.ChartAndCommentScorer ex304 = new excel.ChartAndCommentScorer(Stu_doc);
                            ex304.encodeStr = encodeStr;
                            ex304.log = _Log;
                            r = ex304.Score();
                            if (ex304.err != "") { ErrMsg = ex304.err; }
                            break;
                        case "404":
                            RalnoVex.excel.Exercise404Scorer ex404 = new excel.Exercise404Scorer(Stu_doc);
                            ex404.encodeStr = encodeStr;
                            ex404.log = _Log;
                            r = ex404.Score();
                            if (ex404.err != "") { ErrMsg = ex404.err; }
                            break;
                        case "504":
                            RalnoVex.excel.CellSortFormulaScorer ex504 = new excel.CellSortFormulaScorer(Stu_doc);
                            ex504.encodeStr = encodeStr;
                            ex504.log = _Log;
                            r = ex504.Score();
                            if (ex504.err != "") { ErrMsg = ex504.err; }
                            break;
                        case "604":
                            RalnoVex.excel.HeaderFooterChecker ex604 = new excel.HeaderFooterChecker(Stu_doc);
                            ex604.encodeStr = encodeStr;
                            ex604.log = _Log;
                            r = ex604.Score();
                            if (ex604.err != "") { ErrMsg = ex604.err; }
                            break;
                        case "105":
                            RalnoVex.excel.MergeAndFormatChecker ex105 = new excel.MergeAndFormatChecker(Stu_doc);
                            ex105.encodeStr = encodeStr;
                            ex105.log = _Log;
                            r = ex105.Score();
                            if (ex105.err != "") { ErrMsg = ex105.err; }
                            break;
                        case "205":
                            RalnoVex.excel.Exercise205Scorer ex205 = new excel.Exercise205Scorer(Stu_doc);
                            ex205.encodeStr = encodeStr;
                            ex205.log = _Log;
                            r = ex205.Score();
                            if (ex205.err != "") { ErrMsg = ex205.err; }
                            break;
                        case "305":
                            RalnoVex.excel.ChartScorer ex305 = new excel.ChartScorer(Stu_doc);
                            ex305.encodeStr = encodeStr;
                            ex305.log = _Log;
                            r = ex305.Score();
                            if (ex305.err != "") { ErrMsg = ex305.err; }
                            break;
                        case "405":
                            RalnoVex.excel.Exercise405Scorer ex405 = new excel.Exercise405Scorer(Stu_doc);
                            ex405.encodeStr = encodeStr;
                            ex405.log = _Log;
                            r = ex405.Score();
                            if (ex405.err != "") { ErrMsg = ex405.err; }
                            break;
                        case "505":
                            RalnoVex.excel.PivotTableScorer ex505 = new excel.PivotTableScorer(Stu_doc);
                            ex505.encodeStr = encodeStr;
                            ex505.log = _Log;
                            r = ex505.Score();
                            if (ex505.err != "") { ErrMsg = ex505.err; }
                            break;
                        case "605":
                            RalnoVex.excel.HeaderTextChecker ex605 = new excel.HeaderTextChecker(Stu_doc);
                            ex605.encodeStr = encodeStr;
                            ex605.log = _Log;
                            r = ex605.Score();
                            if (ex605.err != "") { ErrMsg = ex605.err; }
                            break;
                }
                // Rewrites the row added before scoring with the outcome.
                if (!r)
                {
                    utility.SetData("評分第" + Num + "題", "評分錯誤", Msg_row, false, msg_dt);
                }
                else
                {
                    utility.SetData("評分第" + Num + "題", "評分完成", Msg_row, false, msg_dt);
                }
                // Recorded before the pass check, which therefore starts at Length - 2 to skip
                // this entry.
                AddScoreHistory(Num, r.ToString());
                // Counted whether or not the item passed, so EScore ends as the total available.
                _eScore += Convert.ToDouble(ThisScore);
                bool pass = false;
                // Zero-point items act as prerequisites. A positive-point item passes only if it
                // succeeded and every zero-point item directly before it, back to the previous
                // positive-point item, also succeeded.
                if (r==true)
                {
                    if (Convert.ToDouble(ThisScore) > 0)
                    {
                        pass = true;
                        if (_ScoreHistory.Length > 1)
                        {
                            // Example: with history [A,True,3] [B,True,0] [C,False,0] [D,True,5],
                            // grading D looks at i=2 first; C has "0" and False, so D fails. If C
                            // were True, the walk goes on to i=1, where B passes, then to i=0,
                            // where A has "3" and the walk stops, so D passes.
                            for (int i = _ScoreHistory.Length - 2; i >= 0; i--)
                            {
                                string[] s = _ScoreHistory[i].Split(',');
                                // The walk stops at the first earlier entry whose points text is
                                // not exactly "0".
                                if (s[2] != "0") break;
                                if (s[1].ToLower().Equals("false"))
                                {
                                    pass = false;
                                    break;
                                }
                            }
                        }
                    }
                }

                // Zero-point items never change Score or OutputStr.
                if (pass == true && Convert.ToDouble(ThisScore)>0)
                {
                    _Score += Convert.ToDouble(ThisScore);
                    // The message shows the running total after this item, not the item's own
                    // points. Example: two passing items worth 2 and 3 produce lines ending in 2
                    // and 5.
                    _outputStr += Num + "設定正確，得" + _Score.ToString() + "分\r\n";
                }
                else if (pass == false && Convert.ToDouble(ThisScore) > 0)
                {
                    // Uses whatever ErrMsg holds at this point, which may have been set by an
                    // earlier item.
                    _outputStr += Num + ErrMsg + "\r\n";
                }
            }
            // Normal end of the run: the reader, the log and the student documents are closed.
            sr.Close();
            _Log.Close();
            CloseDoc();
        }

        /// <summary>
        /// Copies the workbook into the system temp folder and returns the new path, or "" when the
        /// source does not exist. The new name is a yyyyMMddHHmmss timestamp, then a random number
        /// from 0 to 999999999, then ".xlsx".
        /// </summary>
        private string copyfile(string srcFn)
        {
            string dstFile = "";
            string tmpPath = Path.GetTempPath();
            int n = 0;
            Random r = new Random();
            n = r.Next(0, 1000000000);
            dstFile = tmpPath + DateTime.Now.ToString("yyyyMMddHHmmss") + n.ToString() + ".xlsx";

            // The file name and directory from FileInfo are recombined, so a relative srcFn
            // resolves against the current directory.
            string sFileName = new FileInfo(srcFn).Name;
            string path_name = new FileInfo(srcFn).Directory.FullName + "\\";

            if (File.Exists(path_name + sFileName))
            {
                // Overwrites any file that already has the generated name.
                File.Copy(path_name + sFileName, dstFile, true);
                return dstFile;
            }
            else
            {
                return "";
            }
        }




        /// <summary>
        /// Only the first entry of sFile is ever checked. If it exists, it is opened editable and
        /// true is returned; otherwise a failure row is written and false is returned. Either way
        /// the loop ends on its first pass.
        /// </summary>
        private bool OpenStudentFile()
        {
            int Msg_row = -1;
            _fileCount = sFile.Length;
            for (int i = 0; i <= sFile.Length - 1; i++)
            {
                string scorepath = sFile[i].ToString();
                if (File.Exists(scorepath))
                {
                    Msg_row = utility.SetData("開啟學生做答檔", "開啟中", 0, true, msg_dt);
                    Student[i] = SpreadsheetDocument.Open(sFile[i], true);
                    // Stu_doc is set only when a single file is listed; with more entries it stays
                    // unassigned.
                    if (_fileCount == 1)
                    {
                        Stu_doc = Student[0];
                    }
                    return true;
                }
                else
                {
                    // Msg_row is still -1 on this path, because a progress row is added only when
                    // the file exists.
                    utility.SetData("開啟學生做答檔", "開啟失敗", Msg_row, false, msg_dt);
                    return false;
                }
            }
            return false;
        }

        /// <summary>
        /// Appends one "num,res,points" entry to the score history, growing the array as needed.
        /// </summary>
        private void AddScoreHistory(string num, string res)
        {
            // Array.Resize on a null reference creates a new one-element array.
            if (_ScoreHistory == null)
            {
                Array.Resize(ref _ScoreHistory, 1);
            }
            else
            {
                // A last slot holding "" is reused instead of adding another.
                if (_ScoreHistory[_ScoreHistory.Length - 1] != "")
                {
                    Array.Resize(ref _ScoreHistory, _ScoreHistory.Length + 1);
                }
            }
            // ThisScore is read from the field at call time, so this must run after ThisScore is
            // set for the current item.
            _ScoreHistory[_ScoreHistory.Length - 1] = num + "," + res + "," + ThisScore;
        }

        /// <summary>
        /// Cleanup for the early exit taken when an item fails to decode. It closes the log and the
        /// documents, then deletes the temp copy, ignoring any delete error.
        /// </summary>
        private void closeAll()
        {
            _Log.Close();
            CloseDoc();
            try
            {
                File.Delete(_sXlsxFile);
            }
            catch { return; }
        }

        /// <summary>
        /// Closes each document in Student; closeAll calls it before File.Delete so the temp copy
        /// is no longer held open.
        /// </summary>
        private void CloseDoc()
        {
            foreach (SpreadsheetDocument ss in Student)
            {
                ss.Close();
            }
        }


    }
}
