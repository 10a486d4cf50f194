/*
 * Grades a student's PowerPoint answer files against decoded answer files by driving PowerPoint
 * through COM. execScore starts PowerPoint, decodes and opens the answer files, then backs up and
 * opens each student file. It then walks the answer-key file, fetching one '|'-separated scoring
 * record per step through CSF_rsa.anw and dispatching on its compare code to a Compare method.
 * Results build up in _Score, _eScore, _outputStr and _ScoreHistory, and setting sPptxFile resets
 * the scores and history. Presentation indices depend on open order (answer files first, then
 * student files), which get_ppt_index maps.
 */
using System;
using System.Data;
using System.Linq;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.Office.Interop;
using Microsoft.Office.Core;

using System.IO;

namespace VelteFen
{
    public partial class CSFPPT2013
    {
        //***************************************************
        private Microsoft.Office.Interop.PowerPoint.Application _pt;
        /// <summary>
        /// Student answer file name(s), comma-separated when several files are graded, and the
        /// folder they are read from.
        /// </summary>
        private string _sPptxPath;
        private string _sPptxFile;

        /// <summary>
        /// Encoded answer file name(s), comma-separated, and their folder; a trailing backslash is
        /// added to the folder in DecodeOpenFile.
        /// </summary>
        private string _aPptxFile;
        private string _aPptxPath;

        /// <summary>
        /// Decoded answer names, derived from _aPptxFile by replacing encoded extensions, so they
        /// keep the same comma-separated order.
        /// </summary>
        private string _dPptxFile;
        private string _dPptxPath;
        
        private string _ansFile;  //解答檔，檔名在 ANS目錄下 
       
        /// <summary>
        /// Count of answer files from the comma split; above 1, each scoring record names the file
        /// it applies to.
        /// </summary>
        private int _fileCount;

        /// <summary>
        /// Holds the first student file when there is one file; otherwise it takes the last field
        /// of each scoring record.
        /// </summary>
        private string _currentFile;  //切換學生做答檔用
        //********************
        private string[] _ScoreHistory;	// Holds the answers from a previously checked file
        /// <summary>
        /// Fields of the current record: [0] error text id, [1] item number, [2] score, [3] compare
        /// code, [4] objIndex, [5] objType, [6] objData, [7] property name, [8] numeric argument
        /// for some compare codes.
        /// </summary>
        private string[] _StrScore;
        //********************
        // 擴增變數
        private string num, errMsg, thisScore, compare, objIndex, objType, objData, propertyName,_outputStr;
        /// <summary>
        /// _Score holds points earned; _eScore holds the total points of every evaluated record,
        /// passed or not.
        /// </summary>
        private int _Score, _eScore;
        private StreamWriter _Log;

        //End Scan **************************************
        private string[] sFile;
        /// <summary>
        /// Same names as sFile but with the extension swapped, used as backup copies of the student
        /// files.
        /// </summary>
        private string[] sFilecopy;
        //Begin Scan *************************************
        private String _tag_file = "";   //解碼後的 PPT 檔， 
        /// <summary>
        /// AnsFilePath receives the answer folder before a trailing backslash is added, and decoded
        /// answer files are written there.
        /// </summary>
        public String AnsPath = "";     //解答檔目錄
        public String AnsFilePath = "";  //解答檔置放目錄

        //***************************************************

        //public variable
        public String AppPath = "";
        /// <summary>
        /// Passed to every utility.set_data call to record progress rows.
        /// </summary>
        public DataTable msg_dt = null;

        /// <summary>
        /// When true, record fields 4 and 5 that start with "PP" and are at least 8 characters long
        /// are rewritten by fnRenScorePoint before grading.
        /// </summary>
        public bool ISReplaceANSContent = false;//是否動態取代答案檔中檔
        //提供外來傳入的進度控制器
        public System.Windows.Forms.ProgressBar progress;

        /// <summary>
        /// Written into the log header and passed to fnRenScorePoint.
        /// </summary>
        public string examin_number = "";       //數字題號

        

        public CSFPPT2013()
        {

            _fileCount=0;
            _Score=0;
            _eScore=0;

        }

        public int Score
        {
            get
            {
                return _Score;
            }
        }

        public int eScore
        {
            get
            {
                return _eScore;
            }
        }

        public string outputStr
        {
            get
            {
                return _outputStr;
            }
        }
        //***************************************************
        public string ansFile
        {
            get
            {
                return _ansFile;
            }
            set
            {
                _ansFile = value;
            }
        }

        public string sPptxFile
        {
            get
            {
                return _sPptxFile;
            }
            // Assigning a new student file resets earned and total score and drops the history, so
            // the next execScore starts from zero.
            set
            {
                _Score = 0;
                _eScore = 0;

                if (_ScoreHistory != null)
                {
                    _ScoreHistory = null;
                }
                _sPptxFile = value;
            }
        }
        public string aPptxFile
        {
            get
            {
                return _aPptxFile;
            }
            set
            {
                _aPptxFile = value;
            }
        }

        public string sPptxPath
        {
            get
            {
                return _sPptxPath;
            }
            set
            {
                _sPptxPath = value;
            }
        }

        public string aPptxPath
        {
            get
            {
                return _aPptxPath;
            }
            set
            {
                _aPptxPath = value;
            }
        }

        /// <summary>
        /// Creates one visible PowerPoint instance and reuses it; later calls do nothing while _pt
        /// is set.
        /// </summary>
        public void StartPowerPoint12()
        {
            //Open power point when it's NOT openned 
            
            if (_pt == null)
            {  
                _pt = new Microsoft.Office.Interop.PowerPoint.Application();
                _pt.Visible = Microsoft.Office.Core.MsoTriState.msoTrue;
            }
        }

        /// <summary>
        /// Appends one history entry, growing the array by one only when its last slot is filled;
        /// e.g. length 2 with both slots used becomes length 3 and the new text goes into index 2.
        /// </summary>
        public void addScoreHistory(string num, string res)
        {
            if (_ScoreHistory == null)
            {
                _ScoreHistory = new string[1];
            }
            else if (Operators.CompareString(_ScoreHistory[Information.UBound(_ScoreHistory, 1)], "", false) != 0)
            {
                _ScoreHistory = ((string[])Utils.CopyArray(_ScoreHistory, new string[Information.UBound(_ScoreHistory, 1) + 1 + 1]));
            }
            // Uses the fields thisScore and errMsg, so they must already hold the current record's
            // values when this is called.
            _ScoreHistory[Information.UBound(_ScoreHistory, 1)] = num + "," + res + "," + thisScore + "," + errMsg;
        }

        public void closePresentations()
        {
            int i = 0;
            try
            {
                // Closes from the highest index down because the collection is 1-based and closing
                // shifts later items down; any COM error is swallowed.
                for (i = _pt.Presentations.Count; i >= 1; i--)
                {
                    _pt.Presentations[i].Close();
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
        }


        //解開做答檔
        // PPT 2013
        public void DecodeOpenFile()
        {
            //備份解碼後的做答檔名
            _dPptxFile = _aPptxFile.Replace(".ppt_", ".xxxx");
            // Maps encoded extensions to real ones, e.g. "a.thm_" becomes "a.thmx", so PowerPoint
            // can open the decoded file.
            _dPptxFile = _dPptxFile.Replace(".thm_", ".thmx");
            _dPptxFile = _dPptxFile.Replace(".pot_", ".potx");

            // Captured before the backslash is appended, so decoded files land in the unmodified
            // answer folder.
            AnsFilePath = _aPptxPath;

            if (!_aPptxPath.EndsWith("\\"))
            {
                _aPptxPath = _aPptxPath + "\\";
            }
            //***********************多個檔案開啟***********************
            string[] FinalFileName;
            string[] DFinalFileName;
            string[] FinalStuFileName;
            int I;

            // All three lists are split on commas and matched by index; the decoded list always
            // matches the answer list in length since it derives from the same string.
            FinalFileName = _aPptxFile.Split(new char[] { ',' });  //解答檔名　，做答檔名
            DFinalFileName = _dPptxFile.Split(new char[] { ',' }); //做答檔名 D , pptx , potx , thmx 檔名
            FinalStuFileName = _sPptxFile.Split(new char[] { ',' }); //做答檔名原始檔名

            _fileCount = FinalFileName.Length;
            // With a single file the current student file is fixed here; with several, execScore
            // sets it per record.
            if (_fileCount == 1) {
                _currentFile = FinalStuFileName[0]; 
            }

            //*****************************解答***********************************

            for (I = 0; I <= FinalFileName.Length - 1; I++)
            {
                // Each answer file is decoded into AnsFilePath and the returned path is opened
                // with a window, so answer presentations are open before any student file.
                _tag_file = utility.DecodeAnswer(_aPptxPath + "\\" + FinalFileName[I], AnsFilePath + "\\" + DFinalFileName[I]);
                _pt.Presentations.Open(_tag_file, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue);
            }
        }

        public void execScore()
        {
            bool returnvalue = false;

            int i = 0;

            //*****************************************************
            //begin scan
 
            //做解碼與開啟動作
            StartPowerPoint12();

           DecodeOpenFile();
           //***********************************************
            StreamReader ansInfo = new StreamReader(_ansFile);
            try
            {

            string Line;
            //習題

            _Log = new StreamWriter(AppPath + "\\" + (utility.log_DebugLog), true);
            _Log.WriteLine("本次評分題號：POWERPOINT 2013 第 "+ examin_number +"  題");

            _Log.WriteLine("評分日期:" + System.DateTime.Today.ToString("yyyy/MM/dd"));

            // Split twice so sFile keeps the real names while sFilecopy gets the swapped
            // extensions.
            sFile = _sPptxFile.Split(',');
            sFilecopy = _sPptxFile.Split(',');
            //----作答檔部分----
            int temp_windowsorder = -1; //暫存檢查檔應在別的Window的編碼
            for (i = 0; i <= sFile.Length - 1; i++)
            {
                if (System.IO.File.Exists(_sPptxPath + "\\" + sFile[i]))
                {
                    // E.g. "q1.pptx" becomes "q1.abcd"; the copy is written before the original is
                    // opened in PowerPoint.
                    sFilecopy[i] = sFilecopy[i].Replace(".pptx", ".abcd");        //*為因應PPT格式變更換
                    sFilecopy[i] = sFilecopy[i].Replace(".pptm", ".abcd");
                    sFilecopy[i] = sFilecopy[i].Replace(".potx", ".abce");        //*為因應PPT格式變更換
                    sFilecopy[i] = sFilecopy[i].Replace(".thmx", ".abcf");

                    // set_data returns a row order that is passed back below to update the same
                    // row's status.
                    temp_windowsorder = utility.set_data("開啟學生做答檔", "開啟中",0,true,msg_dt);
                    File.Copy(_sPptxPath + "\\" + sFile[i], _sPptxPath + "\\" + sFilecopy[i], true);
                    _pt.Presentations.Open(_sPptxPath + "\\" + sFile[i], Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue);
                    utility.set_data("開啟學生做答檔", "開啟成功", temp_windowsorder,false,msg_dt);
                }
                else
                {
                    //如果檢查檔不存在，應該關閉開啟之另兩個檔案及做答Copy檔
                    string activePPT = _pt.ActivePresentation.FullName;   //取出目前作答檔檔名

                    // A missing student file closes every presentation, deletes the backups made
                    // for earlier files (indices below i), reports the name and ends grading with
                    // no score.
                    utility.set_data("開啟學生做答檔", "開啟失敗", temp_windowsorder, false, msg_dt);

                    closePresentations();
                    //檢查檔不存在，個別刪除copy之檔
                    for (int j = 0; j < i; j++)
                        if (System.IO.File.Exists(_sPptxPath + "\\" + sFilecopy[j]))
                            System.IO.File.Delete(_sPptxPath + "\\" + sFilecopy[j]);

                    _outputStr = sFile[i] + " is not found";
                    return;
                }

            }

            // i now counts answer-key lines and is the index passed to get_ans_data.
            i = 0;

            CSF_rsa.anw ppt2013 = new CSF_rsa.anw();             //==取出解答檔中的解答
            ppt2013.SrcFile = _ansFile;

            if (progress != null)
            {
                // Progress runs from 0 to the answer file's line count, advanced by the line
                // counter below.
                progress.Maximum = utility.GetTotalLines(_ansFile);
                progress.Value = 0;
            }

            do
            {
                Line = ansInfo.ReadLine();
                // i grows by one per read line and then by ppt2013.lines, so each record's extra
                // lines are skipped in the index.
                i++;

                if (progress != null)
                {
                    progress.Value = i;
                }

                // Grading stops at the first empty line or at end of file.
                if ((Operators.CompareString(Line, "", false) == 0) | (Line == null))
                {
                    break;
                }

                string option = ppt2013.get_ans_data(i);
                // A missing or empty record also ends grading.
                if ((option == null) | Operators.CompareString(option, "", false) == 0) { break; }
                _StrScore = option.Split(new char[] { '|' });
                i = i + ppt2013.lines;

                //找到“|”觸發條件  
                if (option.IndexOf("|") != -1)
                {
                    //開始評分時，先將視窗縮小至最小化於工具列
                    _pt.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMinimized; //讓瀏覽器最小化於工作列

                    // Builds the error text from the template chosen by field 0, putting field 5
                    // in place of <1>.
                    errMsg = utility.get_err_txt(Conversions.ToInteger(_StrScore[0]));    //將_StrScore的[0]放入error txt的函式
                    errMsg = errMsg.Replace("<1>", _StrScore[5]);                         //將錯誤訊息丟到replace那
                    try
                    {
                        // Records with fewer than eight fields raise an index error here, which is
                        // swallowed, leaving <2> unreplaced.
                        errMsg = errMsg.Replace("<2>", _StrScore[7]);
                    }
                    catch (Exception ex){
                        ProjectData.SetProjectError(ex);
                        ProjectData.ClearProjectError();
                    }


                    //******* 新增 動態題 ********

                    if (ISReplaceANSContent)
                    {
                        //如果為PowerPoint類題目  
                        if (Strings.Len(_StrScore[4]) >= 8 && Operators.CompareString(_StrScore[4].Substring(0, 2).ToUpper(), "PP", false) == 0)
                        {
                            // E.g. a field starting "pp" with at least 8 characters is passed with
                            // examin_number to fnRenScorePoint and replaced by its result.
                            _StrScore[4] = Conversions.ToString(fnRenScorePoint(_StrScore[4], examin_number));
                        }
                        if (Strings.Len(_StrScore[5]) >= 8 && Operators.CompareString(_StrScore[5].Substring(0, 2).ToUpper(), "PP", false) == 0)
                        {
                            _StrScore[5] = Conversions.ToString(fnRenScorePoint(_StrScore[5], examin_number));
                        }
                    }


                    temp_windowsorder = utility.set_data("評分" + num, "評分中", 0, true, msg_dt);
                    //取出相關設定值
                    num = "第" + _StrScore[1].Trim() + "題:";
                    thisScore = _StrScore[2].Trim();
                    compare = _StrScore[3].Trim();
                    objIndex = _StrScore[4].Trim();
                    objType = _StrScore[5].Trim();
                    objData = _StrScore[6].Trim();

                    //取出要比對的屬性名稱
                    propertyName = getPropertyName(_StrScore[7].Trim());


                    if (_fileCount > 1)
                    {
                        // With several files, the last field names the student file this record
                        // checks.
                        _currentFile = _StrScore[_StrScore.Length - 1];
                    }

                    // Error text beginning with an apostrophe makes the record skip grading
                    // entirely: no history, no total, no output.
                    if (Operators.CompareString(errMsg.Substring(0, 1), "'", false) != 0)
                    {     //只相容之前CP版0或是RSA版1
                        returnvalue = false;
                        // Unmatched compare codes leave returnvalue false; most codes compare an
                        // answer object with a student object fetched by presentation index.
                        switch (compare)
                        {
                            case "3":   //***** 檔案不同判斷 ********
                                object ComammItem3 = getObject(2);
                                returnvalue = Compare3(ComammItem3);
                                break;
                            case "1":   //************* PowerPoint *************
                                
                                // Code 1 compares objects from mapped indices 1 and 2, while code
                                // 12 below uses mapped indices 3 and 4.
                                object ComammItem1 = getObject(get_ppt_index(1));
                                object ComammItem2 = getObject(get_ppt_index(2));  //解答或是學生做答
                                returnvalue = Compare1(ComammItem1, ComammItem2);
                                break;

                            case "12":      //*新增PowerPoint比較整體物件外觀結構*[字型、大小、文字、顏色]*可於Excel、Word等使用
                                object ComammItem1_12 = getObject(get_ppt_index(3));
                                object ComammItem2_12 = getObject(get_ppt_index(4));  //解答或是學生做答
                                returnvalue = Compare1(ComammItem1_12, ComammItem2_12);
                                break;

                            case "2":
                                object ComammItem4 = getObject(get_ppt_index(1));
                                object ComammItem5 = getObject(get_ppt_index(2));
                                double value2double2;
                                // Field 8 is converted to a double and passed to Compare2; a
                                // non-numeric field throws out of execScore.
                                value2double2=Convert.ToDouble(_StrScore[8].Trim());
                                returnvalue = Compare2(ComammItem4, ComammItem5, value2double2);
                                break;
                            case "4":       //儲存簡報，並另存為新檔名及指定之檔案格式
                                // Code 4 only grades when exactly two presentations are open;
                                // otherwise it stays false.
                                if (_pt.Presentations.Count != 2)
                                {
                                    break;
                                }
                                returnvalue = Compare4(objIndex, objType);
                                break;
                            case "5":
                                returnvalue = Compare5(objType);
                                break;
                            case "6":       //將作答簡報轉存為添加簡報     objIndex:解答號碼；objType作答號碼
                                object ComammItem6_Item = getObject(1);
                                object ComammItem6_Item1 = getObject(2);
                                returnvalue = Compare6(ComammItem6_Item, ComammItem6_Item1);

                                break;
                            case "7":    //判斷指定位置有指定檔名之檔案存在? objType:檔名
                                // Codes 7 and 9 build the same file name under the answer and the
                                // student folders.
                                string FirstFilter7 = _aPptxPath + "\\" + objType;
                                string SecondFilter7 = _sPptxPath + "\\" + objType;
                                returnvalue = Compare7(FirstFilter7, SecondFilter7);
                                break;
                            case "8":
                                double value2double8;

                                object ComammItem8_Item = getObject(get_ppt_index(1));
                                object ComammItem8_Item1 = getObject(get_ppt_index(2));
                                value2double8 = Convert.ToDouble(_StrScore[8].Trim());
                                returnvalue = Compare2(ComammItem8_Item, ComammItem8_Item1, value2double8);
                                break;
                            case "9":    //判斷指定位置無指定檔名之檔案存在? objType:檔名
                                string FirstFilter9 = _aPptxPath + "\\" + objType;
                                string SecondFilter9 = _sPptxPath + "\\" + objType;
                                returnvalue = Compare9(FirstFilter9, SecondFilter9);
                                break;
                            case "10":  //判斷簡報中是否找到某一工作表；objType:工作表名稱
                                object ComammItem10SourcePath = getObject(2);
                                // Code 10 passes only when getObject(2) finds nothing; if found,
                                // the object's Name is read by late binding and logged as the
                                // error.
                                if (ComammItem10SourcePath != null)
                                {
                                    returnvalue = false;
                                    _Log.WriteLine(num + objType + "error,because " + Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(ComammItem10SourcePath,null, "Name", new object[0], null, null, null).ToString() + " is found.");
                                }
                                else
                                {
                                    returnvalue = true;
                                    _Log.WriteLine(num + objType + ".is correct.");
                                }
                                break;
                            case "11":  //判斷簡報中工作表數目是否等於某個數值 
                                //比較作答與指定解答數目          objData:數目 ; 1(解答),2(考生作答)
                                    string ComammItem11Answer = Conversions.ToString(2);
                                    string strAnswer11 = _StrScore[8].Trim();
                                    returnvalue = Compare11(ComammItem11Answer, strAnswer11);

                                break;
                            case "13":    // 多點動畫設計
                                returnvalue = Compare13();
                                break;
                            case "14":      // 超連結設計
                                returnvalue = Compare14();
                                break;

                        }
                        utility.set_data("評分第" + num + "題", "評分完成", temp_windowsorder,false,msg_dt);

                        // History is recorded before scoring so the chaining loop below sees this
                        // entry as the last one.
                        addScoreHistory(num, returnvalue.ToString());

                        // Every evaluated record adds its score to the total, including zero-score
                        // ones.
                        _eScore = _eScore + Conversions.ToInteger(thisScore);
                        bool flag;
                        flag = false;
                        // A positive-score item passes only if the zero-score records just before
                        // it all passed; the walk starts at the second-to-last entry and stops at
                        // the first entry whose score is not "0".
                        if (returnvalue & (Conversions.ToInteger(thisScore) > 0))
                        {
                            flag = true;
                            if (_ScoreHistory.Length > 1)
                            {
                                var loopTo13 = (_ScoreHistory.Length - 1) - 1;
                                for (int h = loopTo13; h >= 0; h += -1)
                                {
                                    string[] tmp;
                                    tmp = _ScoreHistory[h].Split(',');
                                    // E.g. history "3,True,5", "4,False,0", "5,True,5": from the
                                    // item-4 entry the score is "0" and the result false, so item
                                    // 5 earns nothing.
                                    if (Operators.CompareString(tmp[2], "0", false) != 0)
                                    {
                                        break;
                                    }

                                    if (Operators.CompareString(tmp[1].ToLower(), "false", false) == 0)
                                    {
                                        flag = false;
                                        break;
                                    }

                                }
                            }
                        }

                        // Zero-score records produce no output line; scored ones add either the
                        // success text or the error text.
                        if (flag & (Conversions.ToInteger(thisScore) > 0))
                        {
                            _Score = _Score + Conversions.ToInteger(thisScore);
                            _outputStr = _outputStr + (num) + (utility.get_txt(6, thisScore)) + "\r\n";
                        }
                        else if (!flag & (Conversions.ToInteger(thisScore) > 0))
                        {
                            _outputStr = _outputStr + (num) + errMsg + "\r\n";
                        }
                    }
                }

                
            }
            while (!(Line == null));
            //-------

            }
            finally
            {
                // Closes the log and answer file whether grading finished, returned early or
                // threw.
                if (_Log != null) _Log.Close();
                ansInfo.Close();
            }
        }
        

        public int get_ppt_index(int ptype)
        {
            int c = 0;

            // With exactly two presentations open the type is returned unchanged; otherwise 1→1,
            // 2→3, 3→2, 4→4 and any other value gives 0, e.g. ptype 2 with four open selects
            // presentation 3.
            if (_pt.Presentations.Count == 2)
            {
                c = ptype;
            }
            else if (ptype == 1)
            {
                c = 1;
            }
            else if (ptype == 2)
            {
                c = 3;
            }
            else if (ptype == 3)
            {
                c = 2;
            }
            else if (ptype == 4)
            {
                c = 4;
            }

            return c;
            
        }
    }
}
