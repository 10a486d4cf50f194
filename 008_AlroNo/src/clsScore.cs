/*
 * Grades student answer files against encrypted answer keys. GetANWFromFile or GetANWFile decrypt
 * .ans key files into .anw text in the temp folder. InitScoreSections parses that text into score
 * sections, check sets, score items, UI score items and rules. ExScore or ExScoreByScoreSection
 * then locate each check set's answer file and test it as XML with CheckXML or as JSON with
 * CheckJSON. Results are written onto the model objects as bPass, sCheckResult and sSpecifiedValue
 * rather than returned, and each section's rules run only after all its check sets, because
 * CheckOR reads those flags.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Linq;
using System.Text;
using System.Linq;
using System.Security.Cryptography;
using Newtonsoft.Json.Linq;
using DORVELIXScore;

namespace AlroNo
{
    /// <summary>
    /// Keeps only the optional logger and sTNO as instance state; grading results are stored on the
    /// Model objects it parses or is given.
    /// </summary>
    public class clsScore
    {
        /// <summary>
        /// Optional logger, left null by the parameterless constructor; WriteLog then discards
        /// every message.
        /// </summary>
        private VelneTro.LOG _Log;
        /// <summary>
        /// Question number inserted into the match messages that IsThisElement builds for each
        /// satisfied attribute check.
        /// </summary>
        public string sTNO { get; set; }
        /// <summary>
        /// Creates an instance without a logger, so all progress and error messages are dropped.
        /// </summary>
        public clsScore()
        {

        }
        public clsScore(VelneTro.LOG inputLOG)
        {
            _Log = inputLOG;
        }
        /// <summary>
        /// Lets every grading method log unconditionally, whether or not a logger was supplied.
        /// </summary>
        private void WriteLog(string sMessage)
        {
            if (_Log != null)
            {
                _Log.WriteLog(sMessage);
            }
        }
        /// <summary>
        /// Decrypts a whole Base64 text file and writes the plain result as UTF-8 to sTargetFile,
        /// replacing any existing file. Any failure, such as bad Base64 or wrong key material, is
        /// rethrown as a plain Exception whose message starts with the source path in brackets, so
        /// callers can tell which key file failed.
        /// </summary>
        private void DoCrypt(string sSourceFile, string sTargetFile)
        {
            string sTemp = "";
            try
            {
                using (var sr = new StreamReader(@sSourceFile))
                {
                    string FileContent = sr.ReadToEnd();
                    sTemp = Decrypt_UTF8(FileContent);
                    System.IO.File.WriteAllText(sTargetFile, sTemp, Encoding.UTF8);
                    WriteLog("v (DoCrypt) wrote to filename = " + sTargetFile);
                }
            }
            catch (Exception ex)
            {
                throw new Exception("[" + sSourceFile + "] : " + ex.Message);
            }
        }
        /// <summary>
        /// Base64-decodes strInput, decrypts the bytes with DES using the provider's default CBC
        /// mode and PKCS7 padding, and reads the plaintext as UTF-8.
        /// </summary>
        private string Decrypt_UTF8(string strInput)
        {
            // 轉型回 Byte
            string strResult = "";

            // Decoding runs outside the try, so invalid Base64 escapes as the FormatException
            // itself without the Decrypt_UTF8 prefix; DoCrypt still wraps it with the file path.
            byte[] bitVal = Convert.FromBase64String(strInput);
            MemoryStream msDecrypt = new MemoryStream();
            DESCryptoServiceProvider tripldes = new DESCryptoServiceProvider();

            try
            {
                // Key and IV are the UTF-8 bytes of fixed strings. DES accepts only 8-byte values
                // for both, so each string must encode to exactly 8 bytes or CreateDecryptor
                // throws.
                CryptoStream DeStream = new CryptoStream(msDecrypt, tripldes.CreateDecryptor(
                    Encoding.UTF8.GetBytes("<DESKEY>"), Encoding.UTF8.GetBytes("<DES_IV>")), CryptoStreamMode.Write);
                DeStream.Write(bitVal, 0, bitVal.Length);
                // FlushFinalBlock decrypts the last block and removes its padding; reading
                // msDecrypt before this would miss the final bytes, and wrong key material or
                // truncated input fails here.
                DeStream.FlushFinalBlock();
                strResult = Encoding.UTF8.GetString(msDecrypt.ToArray());
                DeStream.Dispose();

            }
            catch (Exception ex)
            {
                // The message includes the entire encrypted input, and DoCrypt then prefixes it
                // with the file path.
                throw new Exception("Decrypt_UTF8(" + strInput + ") : " + ex.Message);
            }
            finally
            {

                tripldes.Dispose();
                msDecrypt.Close();
                msDecrypt.Dispose();
            }
            return strResult;
        }
        /// <summary>
        /// Parses a decrypted .anw file line by line with a small state machine: the current
        /// section, check set, score item, UI score item, block and rule are held in locals and
        /// filled by the lines that follow their header. Any exception, whether from reading the
        /// file or from one malformed line, is logged and empties the result. Callers therefore get
        /// either a complete parse or an empty list, never a partial one.
        /// </summary>
        public List<Model.clsScoreSection> InitScoreSections(string sANWFile)
        {
            List<Model.clsScoreSection> ListScoreSection = new List<Model.clsScoreSection>();

            try
            {
                string[] aDecodeData = File.ReadAllLines(sANWFile, Encoding.UTF8);
                Model.clsScoreSection thisClsScoreSection = null;
                Model.clsCheckSet thisClsCheckSet = null;
                Model.clsScoreItem thisScoreItem = null;
                Model.clsBlock thisClsCheckNode = null;
                Model.clsRule thisRule = null;


                Model.clsUIScoreItem thisUIScoreItem = null;
                Model.clsUIComponent thisUIComponent = null;
                // Chooses where bracketed [path]=value lines go: 0 sends them to the check set's
                // score keys, 1 to the current score item's blocks, and 2 turns every non-header
                // line into a UI component. Only [ScoreKey], [Rule], [ScoreItem…] and
                // [UIScoreItem…] change it; section and check-set headers leave it unchanged.
                int iScoreItemType = -1; // -1:未定義，0:scorekey，1;ScoreItem，2：UIScoreItem
                foreach (string _line in aDecodeData)
                {
                    // Lines are trimmed first, so indentation is allowed; blank lines and lines
                    // starting with ''' are comments and are skipped.
                    string sLine = _line.Trim();
                    if (!(sLine.Equals("") || sLine.StartsWith("'''")))
                    {
                        try
                        {
                            // The switch compares the lowercased key, so headers and keys are
                            // case-insensitive while values keep their case.
                            string[] sLineValue = GetValueString(sLine);
                            // Exact-match cases come first, so "[ScoreSectionEnd]" and
                            // "[CheckSetEnd]" close their objects instead of reaching the default
                            // branch, where their "[scoresection" and "[checkset" prefixes would
                            // open new ones.
                            switch (sLineValue[0].ToLower())
                            {
                                // 核分區段
                                case "[scoresectionend]":
                                    // Closing a section appends it to the result; its check sets
                                    // and rules must already have been attached by their own end
                                    // markers.
                                    ListScoreSection.Add(thisClsScoreSection);
                                    thisClsScoreSection = null;
                                    break;
                                case "score":
                                    thisClsScoreSection.mDefinedScore = Convert.ToDouble(sLineValue[1]);
                                    break;

                                // 核分集合
                                case "filename":
                                    // Later used as a search pattern under the answer folder to
                                    // find this check set's file.
                                    thisClsCheckSet.sScoreFile = sLineValue[1];
                                    break;
                                case "[checksetend]":
                                    // A check set is attached to its section only by this end
                                    // marker; a set without [CheckSetEnd] is never graded.
                                    thisClsScoreSection.listCheckSet.Add(thisClsCheckSet);
                                    thisClsCheckSet = null;
                                    break;

                                // 核分鍵
                                case "[scorekey]":
                                    // Following [path]=value lines become score-key blocks of the
                                    // current check set.
                                    iScoreItemType = 0;
                                    break;

                                //  項目
                                case "[scoreroot]":
                                    // Written as [ScoreRoot]=name. The value is either "scorekey",
                                    // for the check set's key element, or the ScoreItemName of
                                    // another item whose matched element becomes this item's
                                    // starting point.
                                    thisScoreItem.ScoreRoot = sLineValue[1];
                                    break;

                                // 其他核分規則
                                case "[rule]":
                                    // Mode 0 is set here as well, so any bracketed line after a
                                    // rule is attached to the current check set's score keys.
                                    iScoreItemType = 0;
                                    thisRule = new Model.clsRule();
                                    break;
                                case "[ruleend]":
                                    // Rules are stored per section and evaluated by ExScore after
                                    // all of that section's check sets, in the order they are
                                    // added here.
                                    thisClsScoreSection.listRule.Add(thisRule);
                                    break;
                                default:
                                    if (sLineValue[0].ToLower().StartsWith("[scoresection"))
                                    {
                                        thisClsScoreSection = new Model.clsScoreSection();
                                        // The name is the text between the first character and the
                                        // last ']', prefix included: "[ScoreSection1]" gives
                                        // "ScoreSection1".
                                        thisClsScoreSection.SectionName = sLineValue[0].Substring(1, sLineValue[0].LastIndexOf("]") - 1);
                                    }
                                    else if (sLineValue[0].ToLower().StartsWith("[checkset"))
                                    {
                                        thisClsCheckSet = new Model.clsCheckSet();
                                        // This name is what [checkor] rules list when they refer
                                        // to the set.
                                        thisClsCheckSet.checksetName = sLineValue[0].Substring(1, sLineValue[0].LastIndexOf("]") - 1);
                                    }
                                    else if (sLineValue[0].ToLower().StartsWith("[scoreitem"))
                                    {
                                        iScoreItemType = 1;
                                        // The item is attached to the check set immediately,
                                        // before its blocks are read, so the block lines that
                                        // follow fill the object already in the list; a check set
                                        // header must come first or this line throws.
                                        thisScoreItem = new Model.clsScoreItem();
                                        // "[ScoreItemA]" gives "ScoreItemA", the exact name that
                                        // ScoreRoot values and [ScoreItemA].value references must
                                        // use.
                                        thisScoreItem.ScoreItemName = sLineValue[0].Substring(1, sLineValue[0].LastIndexOf("]") - 1);
                                        // 將ScoreItem加到這個CheckSet中
                                        thisClsCheckSet.listscoreitem.Add(thisScoreItem);
                                    }
                                    else if (sLineValue[0].ToLower().StartsWith("[uiscoreitem"))
                                    {
                                        iScoreItemType = 2;
                                        // UI items are attached at once like score items; the
                                        // key/value lines that follow become their components.
                                        thisUIScoreItem = new Model.clsUIScoreItem();
                                        thisUIScoreItem.UIScoreItemName = sLineValue[0].Substring(1, sLineValue[0].LastIndexOf("]") - 1);
                                        // 將ScoreItem加到這個CheckSet中
                                        thisClsCheckSet.listUIScoreItem.Add(thisUIScoreItem);

                                    }
                                    else if (iScoreItemType == 2) // UIScoreItem
                                    {
                                        // In UI mode every other line becomes a key/value
                                        // component, bracketed or not; the key is a JSON path that
                                        // CheckJSON later passes to SelectToken.
                                        thisUIComponent = new Model.clsUIComponent();
                                        thisUIComponent.sKey = sLineValue[0];
                                        thisUIComponent.sValue = sLineValue[1];
                                        // 將UIComponent加到這個ScoreItem中
                                        thisUIScoreItem.listUIComponent.Add(thisUIComponent);
                                    }
                                    else if (sLineValue[0].StartsWith("["))
                                    {
                                        // Mode 1 puts the path under the current score item; modes
                                        // 0 and -1 put it under the check set's score keys. In
                                        // both cases the bracket text is an element path such as
                                        // app/form/field, and the value after '=' is the expected
                                        // element text, where empty means the text is not checked.
                                        if (iScoreItemType == 1) // ScoreItem的方塊，也可能是ScoreItem的Root
                                        {
                                            thisClsCheckNode = new Model.clsBlock();
                                            thisClsCheckNode.XPath = sLineValue[0].Substring(1, sLineValue[0].LastIndexOf("]") - 1);
                                            thisClsCheckNode.XPathNodeValue = sLineValue[1];
                                            // 將ScoreItem的節點加到這個ScoreItem中
                                            thisScoreItem.listBlock.Add(thisClsCheckNode);
                                        }
                                        else // ScoreKey的方塊
                                        {
                                            thisClsCheckNode = new Model.clsBlock();
                                            thisClsCheckNode.XPath = sLineValue[0].Substring(1, sLineValue[0].LastIndexOf("]") - 1);
                                            thisClsCheckNode.XPathNodeValue = sLineValue[1];
                                            // 將ScoreKey的節點加到這個CheckSet中
                                            thisClsCheckSet.listscorekey.Add(thisClsCheckNode);
                                        }
                                    }
                                    else if (sLineValue[0].ToLower().Equals("rule"))
                                    {
                                        // rule=... is recognised only outside UI mode and outside
                                        // brackets; ExScore later looks for a "[checkor]" prefix
                                        // in this text.
                                        thisRule.sRule = sLineValue[1];
                                    }
                                    else
                                    {
                                        // Any other key=value line is an attribute check on the
                                        // most recent block, read by IsThisElement. The key is an
                                        // attribute name and the value a literal or a
                                        // [checknotexist], [checkcontains], [checkor],
                                        // [scorekey].value or [ScoreItem…].value directive. The
                                        // key "value" instead names the attribute whose content is
                                        // captured into sSpecifiedValue.
                                        thisClsCheckNode.CheckAttributes.Add(sLineValue[0], sLineValue[1]);
                                    }
                                    break;
                            }
                        }
                        catch (Exception ex)
                        {
                            // The offending line is added to the message so the outer handler's
                            // log shows which line broke the parse.
                            throw new Exception(sLine + " " + ex.Message);
                        }

                    }
                }
                WriteLog("v (InitScoreResult)載入核分檔 : " + sANWFile);
            }
            catch (Exception ex)
            {
                WriteLog("x (InitScoreResult)讀取" + sANWFile + "發生意外錯誤 : " + ex.Message);
                // Any failure yields an empty list rather than a partly filled one, so ExScore
                // then grades nothing.
                ListScoreSection.Clear();
            }
            return ListScoreSection;
        }
        /// <summary>
        /// Splits at the first '=' only, so values may contain '=': "[a/b]=x=y" gives "[a/b]" and
        /// "x=y". A line without '=' gives the whole line and "". Both parts are trimmed.
        /// </summary>
        private string[] GetValueString(string sLine)
        {
            string[] checksValues = new string[2];
            if (sLine.Contains("="))
            {
                checksValues[0] = sLine.Substring(0, sLine.IndexOf("=")).Trim();
                checksValues[1] = sLine.Substring(sLine.IndexOf("=") + 1).Trim();
            }
            else
            {
                checksValues[0] = sLine;
                checksValues[1] = "";
            }
            return checksValues;
        }
        /// <summary>
        /// Checks that the file exists, then passes it to clsModel.ExtractFile together with its
        /// own folder and s7zDllPath, and returns the folder path that call reports. Extraction
        /// errors are logged and rethrown with the file path prefixed.
        /// </summary>
        public string GetExtractFolderFromFile(string sStudentFile, string s7zDllPath)  // 解壓縮修改為判斷檔案類型，以支援 .aia, .zip
        {
            string sStudentFolder = ""; //指定檔案解壓縮資料夾
            if ((sStudentFile == "") || (!File.Exists(sStudentFile)))
            {
                throw new Exception(sStudentFile + " does not exist.");
            }

            // Removes the file name text from the full path to get its folder: "C:\work\q1.aia"
            // gives "C:\work\".
            string sTargetDirectory = sStudentFile.Replace(System.IO.Path.GetFileName(sStudentFile), "");
            try
            {
                WriteLog("----- GetExtractFolderFromFile ()準備解壓縮 " + sStudentFile + " 到 " + sTargetDirectory);
                FileInfo fi = new FileInfo(sStudentFile); //指定檔案的路徑
                sStudentFolder = clsModel.ExtractFile(sStudentFile, sTargetDirectory, s7zDllPath);
                WriteLog("----- GetExtractFolderFromFile ()解壓縮完成");
            }
            catch (Exception ex)
            {
                WriteLog("----- GetExtractFolder ()解壓縮失敗: " + ex.Message);
                throw new Exception(sStudentFile + " : " + ex.Message);
            }

            return sStudentFolder;
        }
        /// <summary>
        /// Decrypts one .ans key file into the temp folder under the same base name with an .anw
        /// extension, overwriting earlier output, and returns that path for InitScoreSections or
        /// ExScore. For example, q1.ans becomes &lt;temp&gt;\q1.anw.
        /// </summary>
        public string GetANWFromFile(string sANSFile) // 解壓縮修改為判斷檔案類型，以支援 .aia, .zip
        {
            // GetTempPath ends with a directory separator, so plain concatenation gives a valid
            // path.
            string sANSFileOutput = System.IO.Path.GetTempPath() + System.IO.Path.GetFileNameWithoutExtension(sANSFile) + ".anw";
            WriteLog("----- GetANWFromFile 開始解編碼核分檔=" + sANSFile);
            DoCrypt(sANSFile, sANSFileOutput);
            WriteLog("----- GetANWFromFile 完成解編碼核分檔=" + sANSFileOutput);
            return sANSFileOutput;
        }
        /// <summary>
        /// Passes every *.aia file at the top level of sDir, without searching subfolders, to
        /// clsModel.ExtractFile with the temp folder as the target. Returns the folders it reports
        /// in Directory.GetFiles order, which is not sorted.
        /// </summary>
        public List<string> GetExtractFolder(string sDir)  // 解壓縮修改為判斷檔案類型，以支援 .aia, .zip
        {
            List<string> listStudentFolder = new List<string>();

            WriteLog("----- GetExtractFolder 準備取得 " + sDir + "*.aia");
            if (!Directory.Exists(sDir))
            {
                throw new Exception(sDir + " does not exist.");
            }
            string[] files = Directory.GetFiles(@sDir, "*.aia");
            WriteLog("----- GetExtractFolder 取得該資料夾共有 " + files.Length + "(*.aia)個檔案");
            // 1-based counter used only in log messages.
            int i = 1;
            string sTargetDirectory = Path.GetTempPath(); //指定解壓縮存放的路徑
            foreach (string sStudentFile in files)
            {
                string sStudentFolder = "";
                try
                {
                    FileInfo fi = new FileInfo(sStudentFile); //指定檔案的路徑
                    WriteLog("----- GetExtractFolder (" + i + ")準備解壓縮 " + sStudentFile + " 到 " + sTargetDirectory);

                    sStudentFolder = clsModel.ExtractFile(sStudentFile, sTargetDirectory);
                    WriteLog("----- GetExtractFolder (" + i + ")解壓縮完成");
                }
                catch (Exception ex)
                {
                    WriteLog("----- GetExtractFolder (" + i + ")解壓縮失敗: " + ex.Message);
                    // On the first failure the list is emptied and an exception thrown, so callers
                    // get folders for all files or none.
                    listStudentFolder.Clear();
                    throw new Exception(sStudentFile + " : " + ex.Message);

                }
                i++;
                listStudentFolder.Add(sStudentFolder);
            }
            return listStudentFolder;
        }
        /// <summary>
        /// Decrypts every *.ans file in sDir into &lt;temp&gt;\&lt;name&gt;.anw and returns the
        /// output paths in sorted order. A missing folder surfaces as Directory.GetFiles'
        /// exception, and a failing file stops the loop with DoCrypt's exception, leaving earlier
        /// outputs on disk.
        /// </summary>
        public List<string> GetANWFile(string sDir)  // 解壓縮修改為判斷檔案類型，以支援 .aia, .zip
        {
            List<string> listANWFile = new List<string>();

            WriteLog("----- GetANWFile 準備取得 " + sDir + "*.ans");
            string[] files = Directory.GetFiles(@sDir, "*.ans");
            string sANWFile = "";
            WriteLog("----- GetANWFile 取得 *.ans共" + files.Length + "筆");
            WriteLog("----- GetANWFile 準備重新排序ans檔案順序");
            // Sorting makes the returned order independent of file system enumeration; it compares
            // full paths with the culture-aware comparer, so q10.ans comes before q2.ans.
            Array.Sort(files);
            WriteLog("----- GetANWFile 排序ans檔案順序完成");

            string sTargetDirectory = System.IO.Path.GetTempPath(); //指定解壓縮存放的路徑
            foreach (string sStudentFile in files)
            {
                WriteLog("----- GetANWFile 開始解編碼核分檔=" + sStudentFile);
                //先解密每個*.ans檔，加上解出檔案全名的.ANW
                sANWFile = sTargetDirectory + System.IO.Path.GetFileNameWithoutExtension(sStudentFile) + ".anw";
                DoCrypt(sStudentFile, sANWFile);
                WriteLog("----- GetANWFile 完成解編碼核分檔=" + sStudentFile);
                listANWFile.Add(sANWFile);
            }

            return listANWFile;
        }
        /// <summary>
        /// Parses the key at sANWFile, then grades each section. For every check set it finds the
        /// first file under sANSDir, searching recursively, that matches the check set's filename
        /// pattern. It runs CheckXML when the set has score keys and CheckJSON when it has UI
        /// items, and finally evaluates the section's rules. Returns the parsed list with results
        /// written onto it.
        /// </summary>
        public List<Model.clsScoreSection> ExScore(string sANSDir, string sANWFile)  // 解壓縮修改為判斷檔案類型，以支援 .aia, .zip
        {
            WriteLog("");
            WriteLog("");
            WriteLog("**************************************************");

            List<Model.clsScoreSection> ListScoreSection = InitScoreSections(sANWFile);

            string sCheckResult = "";
            string sThisScoreFile = "";

            foreach (Model.clsScoreSection thisClsScoreSection in ListScoreSection)
            {
                WriteLog("");
                WriteLog("v (ExScore) 開始檢核 [" + thisClsScoreSection.SectionName + "]");
                foreach (Model.clsCheckSet thisClsCheckSet in thisClsScoreSection.listCheckSet)
                {
                    WriteLog("");
                    WriteLog("--------------------------------------------------");
                    WriteLog("v (ExScore) 開始檢核 [" + thisClsCheckSet.checksetName + "]");
                    string sFileName = thisClsCheckSet.sScoreFile;


                    // sFileName is a search pattern, so wildcards in the key work; with several
                    // matches in different subfolders only the first one returned is graded.
                    sThisScoreFile = Directory.GetFiles(sANSDir, sFileName, SearchOption.AllDirectories).FirstOrDefault();


                    // A missing file is only logged; this set's blocks and components are not
                    // checked, and rules see them with whatever flags they already carry.
                    if ((sThisScoreFile == null) || (sThisScoreFile == ""))
                    {
                        sCheckResult += "X";
                        WriteLog("x (ExScore) 檔案不存在 : [" + sThisScoreFile + "]");
                    }
                    else
                    {
                        // Both checks may run on the same file. Each catches its own exceptions,
                        // so a failure in the XML pass does not stop the JSON pass.
                        if (thisClsCheckSet.listscorekey.Count > 0)
                        {
                            CheckXML(sThisScoreFile, thisClsCheckSet);
                        }
                        if (thisClsCheckSet.listUIScoreItem.Count > 0)
                        {
                            CheckJSON(sThisScoreFile, thisClsCheckSet);
                        }

                    }

                }

                // Runs after the check-set loop so CheckOR sees the bPass flags of every check set
                // in this section.
                foreach (Model.clsRule _thisRule in thisClsScoreSection.listRule)
                {
                    try
                    {
                        // StartsWith is case-sensitive, so only rules beginning with lowercase
                        // "[checkor]" are evaluated, and other rules keep whatever bPass they had.
                        // Replace strips the marker and leaves the comma-separated check set
                        // names.
                        if (_thisRule.sRule.StartsWith("[checkor]"))
                        {
                            _thisRule.bPass = CheckOR(thisClsScoreSection.listCheckSet, _thisRule.sRule.Replace("[checkor]", ""));
                        }
                    }
                    catch (Exception)
                    {
                        // 有錯就不算
                        _thisRule.bPass = false;
                    }

                }

            }

            WriteLog("v (ExScore) 評分完成");

            return ListScoreSection;
        }

        /// <summary>
        /// Grades an already built section list in place with the same steps ExScore runs after
        /// parsing; results land on the objects in ListScoreSection, and the ref parameter is never
        /// reassigned. CheckScoreItem shortens block XPath values in place, so a list that was
        /// already graded runs again with those shortened paths.
        /// </summary>
        public void ExScoreByScoreSection(string sANSDir, ref List<Model.clsScoreSection> ListScoreSection) // 改過CheckSet的內容
        {
            string sCheckResult = "";
            string sThisScoreFile = "";

            foreach (Model.clsScoreSection thisClsScoreSection in ListScoreSection)
            {
                WriteLog("");
                WriteLog("v (ExScoreByScoreSection) 開始檢核 [" + thisClsScoreSection.SectionName + "]");
                foreach (Model.clsCheckSet thisClsCheckSet in thisClsScoreSection.listCheckSet)
                {
                    WriteLog("");
                    WriteLog("--------------------------------------------------");
                    WriteLog("v (ExScoreByScoreSection) 開始檢核 [" + thisClsCheckSet.checksetName + "]");
                    string sFileName = thisClsCheckSet.sScoreFile;
                    // Same first-match recursive lookup as in ExScore.
                    sThisScoreFile = Directory.GetFiles(sANSDir, sFileName, SearchOption.AllDirectories).FirstOrDefault();
                    if ((sThisScoreFile == null) || (sThisScoreFile == ""))
                    {
                        sCheckResult += "X";
                        WriteLog("x (ExScoreByScoreSection) 檔案不存在 : [" + sThisScoreFile + "]");
                    }
                    else
                    {
                        if (thisClsCheckSet.listscorekey.Count > 0)
                        {
                            CheckXML(sThisScoreFile, thisClsCheckSet);
                        }
                        if (thisClsCheckSet.listUIScoreItem.Count > 0)
                        {
                            CheckJSON(sThisScoreFile, thisClsCheckSet);
                        }

                    }

                }

                foreach (Model.clsRule _thisRule in thisClsScoreSection.listRule)
                {
                    try
                    {
                        if (_thisRule.sRule.StartsWith("[checkor]"))
                        {
                            _thisRule.bPass = CheckOR(thisClsScoreSection.listCheckSet, _thisRule.sRule.Replace("[checkor]", ""));
                        }
                    }
                    catch (Exception)
                    {
                        // 有錯就不算
                        _thisRule.bPass = false;
                    }

                }

            }

            WriteLog("v (ExScoreByScoreSection) 評分完成");
        }
        /// <summary>
        /// 取出這個檔案的ScoreItem的ScoreKey，再檢查每一筆ScoreItem
        /// </summary>
        /// <param name="thisScoreFile"></param>
        /// <param name="thisCheckSet"></param>
        private void CheckXML(string thisScoreFile, Model.clsCheckSet thisCheckSet)
        {
            // Stage 1 must succeed before any score item is checked, because items rooted at
            // "scorekey" start from the element it finds. If no key element is found, the method
            // returns and leaves every score item unchecked. Any exception, such as unreadable XML
            // or a path shorter than its parent's, is only logged, and grading moves on to the
            // next check set.
            try
            {
                WriteLog("v (CheckXML) 開始檢核 [" + thisScoreFile + "]");

                XDocument doc = XDocument.Load(thisScoreFile);

                // 1.取出ScoreKey的節點
                thisCheckSet.ScoreKeyElement = GetScoreKeyNode(doc.Root, thisCheckSet);
                if (thisCheckSet.ScoreKeyElement == null)
                {
                    WriteLog("x (CheckXML) 找不到要檢核的節點");
                    return;
                }
                else
                {
                    WriteLog("v (CheckXML) 取得ScoreKey節點完成");
                }

                // 2.依核分檔指示，檢查ScoreItem並加分
                foreach (Model.clsScoreItem thisScoreItem in thisCheckSet.listscoreitem)
                {
                    WriteLog("");
                    WriteLog("v (CheckXML) 開始檢核 [" + thisScoreItem.ScoreItemName + "]");


                    XElement _root = null;
                    string _rootPath = "";
                    // "scorekey" is compared case-sensitively. Any other ScoreRoot must name an
                    // item that appears earlier in listscoreitem, since only items already
                    // processed have ScoreItemElement and RootXPath set.
                    if (thisScoreItem.ScoreRoot == "scorekey")
                    {
                        _root = thisCheckSet.ScoreKeyElement;
                        _rootPath = thisCheckSet.RootXPath;
                    }
                    else
                    {
                        // If several items share the name, the first one is used as the root.
                        Model.clsScoreItem _scoreitem = thisCheckSet.listscoreitem.Where(x => x.ScoreItemName == thisScoreItem.ScoreRoot).FirstOrDefault();
                        if (_scoreitem == null)
                        {
                            WriteLog("x (CheckXML) 找不到要檢核的起始點");
                            continue;
                        }
                        else
                        {
                            _root = _scoreitem.ScoreItemElement;
                            _rootPath = _scoreitem.RootXPath;
                        }
                    }

                    // Also sets this item's RootXPath, so later items can use this item as their
                    // root.
                    thisScoreItem.ScoreItemElement = CheckScoreItem(_root, _rootPath, thisScoreItem, thisCheckSet);
                    if (thisScoreItem.ScoreItemElement == null)
                    {
                        WriteLog("x (CheckXML) 沒有對應到的節點，不繼續往下找");
                        // The first item with no usable element stops the loop, so later items of
                        // this check set are never checked. This also happens when an item matched
                        // only leaf elements, because CheckScoreItem returns null then.
                        break;
                    }
                    else
                    {
                        WriteLog("v (CheckXML) 檢核ScoreItem節點完成");
                    }

                }

            }
            catch (Exception ex)
            {
                WriteLog("x (CheckXML) 發生意外錯誤 : " + ex.Message);
            }
        }
        /// <summary>
        /// Walks the check set's score-key blocks in order down the document. Each block's path is
        /// searched relative to the element matched by the last block whose match had children, and
        /// that element becomes the new search root. Returns that deepest element with children, or
        /// null if a block fails or no matched element had children. Marks matched blocks as passed
        /// and may capture sSpecifiedValue for [scorekey].value checks.
        /// </summary>
        private XElement GetScoreKeyNode(XElement _root, Model.clsCheckSet thisCheckSet)
        {
            XElement _rootElement = null;
            XElement _thisRootElement = _root;
            string doneXpath = "";
            string preXPath = "";
            // 判斷是否屬於同一層(XPath中有任一不符合，就做[root].[other].[others])
            int BlockIndex = 0;
            foreach (Model.clsBlock eachItem in thisCheckSet.listscorekey)
            {
                if (doneXpath == "")
                {
                    doneXpath = eachItem.XPath;
                }
                if (preXPath != "")
                {

                    // Strips the parent's path by length, which assumes this block's XPath starts
                    // with it: with preXPath "app/form", "app/form/field" becomes "/field" and
                    // then "field". A shorter XPath throws, and CheckXML logs the error.
                    doneXpath = eachItem.XPath.Substring(preXPath.Length);

                }

                if (doneXpath != "" && doneXpath.StartsWith("/"))
                {
                    doneXpath = doneXpath.Substring(1);
                }

                if (doneXpath != "")
                {
                    WriteLog("v (GetScoreKeyNode) 查詢[" + eachItem.XPath + "] 的 " + doneXpath);
                    // BlockIndex tells GetKeyElement which block's checks to apply and which block
                    // comes next for its lookahead.
                    XElement thisElement = GetKeyElement(_thisRootElement, BlockIndex, thisCheckSet, eachItem.XPath, doneXpath);
                    if (thisElement == null)
                    {
                        // A failed block ends the walk and the whole key counts as not found;
                        // blocks after it are not checked.
                        _rootElement = null;
                        eachItem.sCheckResult = "找不到對應的節點[" + eachItem.XPath + "]";
                        WriteLog("x (GetScoreKeyNode) " + eachItem.sCheckResult);
                        break;
                    }
                    else
                    {
                        eachItem.bPass = true;
                        // The block's "value" entry names an attribute whose content becomes the
                        // check set's sSpecifiedValue; a later block with the same entry
                        // overwrites it.
                        if (eachItem.CheckAttributes.ContainsKey("value"))
                        {
                            string sAttributeName = eachItem.CheckAttributes["value"];
                            XAttribute attrib = thisElement.Attribute(sAttributeName);
                            if (attrib != null)
                            {
                                thisCheckSet.sSpecifiedValue = attrib.Value.ToString();
                            }
                        }
                        // 有子節點，才指定出來
                        if (thisElement.HasElements)
                        {
                            // Leaf matches are checked but do not move the search root, so sibling
                            // leaves can be listed one after another under the same parent path.
                            _thisRootElement = thisElement;
                            _rootElement = thisElement;
                            preXPath = eachItem.XPath;
                            WriteLog("v (GetScoreKeyNode) 變更要查詢的節點為 " + _rootElement.Name.LocalName);
                        }
                    }
                    BlockIndex++;
                }
                else
                {
                    WriteLog("x (GetScoreKeyNode) [" + eachItem.XPath + "]的查詢路徑空值");
                }
            }
            // Recorded even when a block failed, so RootXPath is the path of the last parent
            // actually reached.
            thisCheckSet.RootXPath = preXPath;
            return _rootElement;
        }
        //檢查每個ScoreItem，回傳這個ScoreItem有沒有作答的節點建構
        private XElement CheckScoreItem(XElement _root, string rootXPath, Model.clsScoreItem thisScoreItem, Model.clsCheckSet thisCheckSet)
        {
            // Works like GetScoreKeyNode for one score item, but starts at _root with paths
            // relative to rootXPath. Returns the deepest matched element that has children, or
            // null when a block fails or no matched element had children.
            XElement _rootElement = null;
            XElement _thisRootElement = _root;

            string doneXpath = "";
            string preXPath = "";
            string preDoneXPath = "";
            // 判斷是否屬於同一層(XPath中有任一不符合，就做[root].[other].[others])
            foreach (Model.clsBlock eachItem in thisScoreItem.listBlock)
            {
                // Cuts rootXPath's length off the front of the block's XPath, in place: with
                // rootXPath "app/form", "app/form/list/item" becomes "/list/item". Later steps use
                // the shortened form, and running this again on the same block cuts it further.
                eachItem.XPath = eachItem.XPath.Substring(rootXPath.Length);
                doneXpath = eachItem.XPath;


                if (preXPath != "")
                {
                    // With preXPath "/list/item", "/list/item/x" becomes "/x" and then "x".
                    doneXpath = doneXpath.Substring(preXPath.Length);
                }

                if (doneXpath != "" && doneXpath.StartsWith("/"))
                {
                    doneXpath = doneXpath.Substring(1);
                }

                if (doneXpath == "")
                {
                    // An empty relative path means this block names the element last descended
                    // into. The search root moves to the parent of the current root, and the
                    // parent path recorded before the last descent is searched again from there. A
                    // null root or a root without a parent throws, which CheckXML logs.
                    XElement _pElement = _thisRootElement.Parent;
                    _thisRootElement = null;
                    _thisRootElement = _pElement;
                    doneXpath = preDoneXPath;
                    WriteLog("v (GetScoreKeyNode) 查詢同層的其他子節點，變更要查詢的節點為 " + _thisRootElement.Name.LocalName);
                }

                if (doneXpath != "")
                {
                    WriteLog("v (GetScoreKeyNode) 查詢[" + eachItem.XPath + "] 的 " + doneXpath);
                    XElement thisElement = GetElement(_thisRootElement, eachItem, thisCheckSet, doneXpath);
                    if (thisElement == null)
                    {
                        _rootElement = null;
                        eachItem.sCheckResult = "找不到對應的節點[" + eachItem.XPath + "]";
                        WriteLog("x (GetScoreKeyNode) " + eachItem.sCheckResult);
                        break;
                    }
                    else
                    {
                        if (eachItem.CheckAttributes.ContainsKey("value"))
                        {
                            string sAttributeName = eachItem.CheckAttributes["value"];
                            XAttribute attrib = thisElement.Attribute(sAttributeName);
                            if (attrib != null)
                            {
                                thisScoreItem.sSpecifiedValue = attrib.Value.ToString();
                            }
                        }
                        eachItem.bPass = true;
                        // 有子節點，才指定出來
                        if (thisElement.HasElements)
                        {
                            // Keeps the previous parent path for the same-element case handled
                            // above.
                            preDoneXPath = preXPath;
                            _thisRootElement = thisElement;
                            _rootElement = thisElement;
                            preXPath = eachItem.XPath;
                            WriteLog("v (GetScoreKeyNode) 變更要查詢的節點為 " + _rootElement.Name.LocalName);
                        }
                    }

                }
                else
                {
                    WriteLog("x (GetScoreKeyNode) [" + eachItem.XPath + "]的查詢路徑空值");
                }
            }
            // For example, rootXPath "app/form" and preXPath "/list/item" give
            // "app/form/list/item", which items rooted here strip from their own block paths.
            thisScoreItem.RootXPath = rootXPath + preXPath;

            return _rootElement;
        }
        /// <summary>
        /// Resolves SubXPath below _root one segment at a time. Intermediate segments follow the
        /// first child with that local name, ignoring namespaces and without backtracking. At the
        /// last segment every child with that name is tested against the block at BlockIndex. A
        /// candidate with children is accepted only if the next score-key block also resolves
        /// beneath it, checked recursively, so among look-alike elements the one holding the rest
        /// of the key wins.
        /// </summary>
        private XElement GetKeyElement(XElement _root, int BlockIndex, Model.clsCheckSet thisCheckSet, string preXPath, string SubXPath)
        {
            XElement _returnElement = null;
            Model.clsBlock thisCheckNode = thisCheckSet.listscorekey[BlockIndex];
            // 以每個節點下去找
            try
            {
                // Empty segments from leading or doubled slashes are skipped, but a trailing slash
                // makes the last segment empty, so the final-segment test never runs and null is
                // returned.
                string[] arrXpath = SubXPath.Split('/');

                int ixpath = 0;
                XElement thisElement = _root;

                foreach (string tmpPath in arrXpath)
                {

                    ixpath += 1;
                    if (!tmpPath.Equals(""))
                    {
                        if (thisElement == null)
                        {
                            break;
                        }
                        else
                        {
                            IEnumerable<XElement> _elements = thisElement.Elements().Where(x => x.Name.LocalName == tmpPath);
                            // ixpath counts every segment, empty ones included, so this is true
                            // only for the last element of the split.
                            if (ixpath == arrXpath.Count())
                            {
                                // 檢查每個可能的節點
                                foreach (XElement _element in _elements)
                                {
                                    // 檢查每個可能相符的節點的內容和屬性
                                    if (IsThisElement(_element, thisElement, thisCheckNode, thisCheckSet))
                                    {
                                        if (BlockIndex + 1 < thisCheckSet.listscorekey.Count && _element.HasElements)
                                        {
                                            Model.clsBlock _nextBlock = thisCheckSet.listscorekey[BlockIndex + 1];
                                            // The next block's path is made relative to this
                                            // block's full XPath, as GetScoreKeyNode will do if
                                            // this element becomes the root.
                                            string nextXPath = _nextBlock.XPath.Substring(preXPath.Length);
                                            if (nextXPath != "" && nextXPath.StartsWith("/"))
                                            {
                                                nextXPath = nextXPath.Substring(1);
                                            }
                                            // A failed lookahead rejects this candidate, and the
                                            // loop tries the next sibling with the same name.
                                            if (GetKeyElement(_element, BlockIndex + 1, thisCheckSet, _nextBlock.XPath, nextXPath) != null)
                                            {
                                                _returnElement = _element;
                                                break;
                                            }
                                        }
                                        else
                                        {
                                            _returnElement = _element;
                                            break;
                                        }
                                    }

                                }
                            }
                            else
                            {
                                // FirstOrDefault gives null when no child has the name; the next
                                // non-empty segment then ends the walk with a null result.
                                thisElement = _elements.FirstOrDefault();
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLog("x (GetElement=" + SubXPath + ") " + ex.Message);
                throw ex;
            }
            return _returnElement;
        }
        /// <summary>
        /// The same segment walk as GetKeyElement without the lookahead: returns the first child at
        /// the final segment that passes IsThisElement for thisCheckNode, or null.
        /// </summary>
        private XElement GetElement(XElement _root, Model.clsBlock thisCheckNode, Model.clsCheckSet thisCheckSet, string SubXPath)
        {
            XElement _returnElement = null;
            // 以每個節點下去找
            try
            {
                string[] arrXpath = SubXPath.Split('/');

                int ixpath = 0;
                XElement thisElement = _root;

                foreach (string tmpPath in arrXpath)
                {
                    ixpath += 1;
                    if (!tmpPath.Equals(""))
                    {
                        if (thisElement == null)
                        {
                            break;
                        }
                        else
                        {
                            IEnumerable<XElement> _elements = thisElement.Elements().Where(x => x.Name.LocalName == tmpPath);
                            if (ixpath == arrXpath.Count())
                            {
                                // 檢查每個可能的節點
                                foreach (XElement _element in _elements)
                                {
                                    // 檢查每個可能相符的節點的內容和屬性
                                    if (IsThisElement(_element, thisElement, thisCheckNode, thisCheckSet))
                                    {
                                        _returnElement = _element;
                                        break;
                                    }
                                }
                            }
                            else
                            {
                                thisElement = _elements.FirstOrDefault();
                            }
                        }
                    }

                }
            }
            catch (Exception ex)
            {
                WriteLog("x (GetElement=" + SubXPath + ") " + ex.Message);
                throw ex;
            }
            return _returnElement;
        }
        /// <summary>
        /// Decides whether nElement satisfies a block, checking its text first and then every
        /// attribute check. ChecksCount starts at the number of checks and drops once per satisfied
        /// check. The element matches only when the count reaches zero and no check failed fatally.
        /// For example, {name=btn1, value=text, type=[checkor]button,submit} on an element with
        /// name="btn1" type="submit" counts 3, 2, 1, 0 and matches.
        /// </summary>
        private bool IsThisElement(XElement nElement, XElement _root, Model.clsBlock thisCheckNode, Model.clsCheckSet thisCheckSet)
        {
            bool bThisElement = false;
            bool bCanCheckAttribute = true;
            System.Text.StringBuilder sbTheCheckedValue = new System.Text.StringBuilder();
            // scorekey出現的是元素的內容XPath
            // 檢查：元素的內容
            if (thisCheckNode.XPathNodeValue != "")
            {
                // Compares the element's Value, which includes all descendant text, lowercased on
                // both sides. The "[checkcontains]" prefix is matched case-sensitively, and its
                // remainder may list ^-separated parts that must all occur.
                if (thisCheckNode.XPathNodeValue.StartsWith("[checkcontains]"))
                {
                    if (IsContainsString(nElement.Value.ToLower(), thisCheckNode.XPathNodeValue.ToLower().Replace("[checkcontains]", "")))
                    {
                        WriteLog("v (IsThisElement) 符合的字串 " + thisCheckNode.XPathNodeValue);
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {

                    if (nElement.Value.ToLower().Equals(thisCheckNode.XPathNodeValue.ToLower()))
                    {
                        WriteLog("v (IsThisElement) 符合的字串 " + thisCheckNode.XPathNodeValue);
                    }
                    else
                    {
                        return false;
                    }
                }

            }


            // 檢查屬性

            int ChecksCount = thisCheckNode.CheckAttributes.Count;


            // 當檢查屬性中有任一屬性不符合，這個節點就不是，繼續找下一個
            foreach (KeyValuePair<string, string> kvpChecksAttribute in thisCheckNode.CheckAttributes)
            {

                // 節點的內容
                WriteLog("v (IsThisElement) ... 查找屬性 " + kvpChecksAttribute.Key);
                string sAttributeName = kvpChecksAttribute.Key;


                // The attribute must be absent; if it is present the element fails at once, and
                // the text after the marker is used only in the log.
                if (kvpChecksAttribute.Value.StartsWith("[checknotexist]"))
                {
                    if (nElement.Attribute(sAttributeName) == null)
                    {
                        sbTheCheckedValue.AppendLine("第" + sTNO + "題:" + kvpChecksAttribute.Key + " = 不存在 ; " + kvpChecksAttribute.Key + "= 不存在");
                        WriteLog("v (IsThisElement) 不存在 " + kvpChecksAttribute.Value);
                        ChecksCount--;
                    }
                    else
                    {
                        ChecksCount = 0;
                        bCanCheckAttribute = false;
                        WriteLog("* (IsThisElement) 此節點這個屬性 " + kvpChecksAttribute.Key + "的" + kvpChecksAttribute.Value.Replace("[checknotexist]", "") + "存在，繼續比對下一個節點");
                        break;
                    }
                    continue;
                }

                // 沒有屬性名稱時，當節點值看待(節點的值是value)
                if (sAttributeName.Equals("value"))
                {
                    // The "value" key is the capture instruction used by GetScoreKeyNode and
                    // CheckScoreItem, not a comparison, so it counts as satisfied.
                    ChecksCount -= 1;
                    continue;
                }
                XAttribute attrib = nElement.Attribute(sAttributeName);
                // A missing attribute fails the element immediately. Unsatisfied comparisons below
                // do not break the loop but leave ChecksCount above zero.
                if (attrib == null)
                {
                    ChecksCount = 0;
                    bCanCheckAttribute = false;
                    WriteLog("* (IsThisElement) 此節點沒有這個屬性名稱 " + kvpChecksAttribute.Key + "，繼續比對下一個節點");
                    break;
                }

                // 要檢核的屬性值(這個節點的屬性值)
                string sAttributeValue = attrib.Value.ToString();

                // 核分條件設定的值
                string sCheckValue = kvpChecksAttribute.Value;

                WriteLog("* (IsThisElement) 此節點開始比對核分檔的屬性名稱" + kvpChecksAttribute.Key + "，屬性值" + sCheckValue + "，答案的屬性值" + sAttributeValue);
                // for ScoreItem和ScoreKey
                if ((sCheckValue.ToLower().StartsWith("[scoreitem") && sCheckValue.ToLower().EndsWith("value")) || sCheckValue.ToLower().Equals("[scorekey].value"))
                {
                    string thisSpecifiedValue = "";
                    if (sCheckValue.ToLower().Equals("[scorekey].value"))
                    {
                        // for ScoreKey
                        thisSpecifiedValue = thisCheckSet.sSpecifiedValue;
                    }
                    else
                    {
                        // for ScoreItem
                        //  該節點比對其他節點的結果值   [scoreitemswot_strengths].value -> swot_strengths
                        string sSetName = sCheckValue.Substring(1, sCheckValue.IndexOf("]") - 1);
                        // for ScoreItem
                        thisSpecifiedValue = thisCheckSet.listscoreitem.Where(x => x.ScoreItemName == sSetName).FirstOrDefault().sSpecifiedValue;
                    }

                    // 該節點 比對其他節點的結果 是否符合
                    if (thisSpecifiedValue.ToLower().Equals(sAttributeValue.ToLower()))
                    {
                        sbTheCheckedValue.AppendLine("第" + sTNO + "題:" + kvpChecksAttribute.Key + "(比對其他節點的結果) = " + thisSpecifiedValue + " ; " + kvpChecksAttribute.Key + "(比對其他節點的結果)=" + sAttributeValue);
                        WriteLog("v (IsThisElement) 符合的" + sCheckValue + "的屬性值 " + sAttributeValue);
                        ChecksCount -= 1;
                    }
                }
                else if (sCheckValue.ToLower().StartsWith("[checkcontains]"))
                {
                    // 包含的字串
                    if (IsContainsString(sAttributeValue.ToLower(), sCheckValue.ToLower().Replace("[checkcontains]", "")))
                    {
                        sbTheCheckedValue.AppendLine("第" + sTNO + "題:" + kvpChecksAttribute.Key + " = " + sCheckValue + " ; " + kvpChecksAttribute.Key + "=" + sAttributeValue);
                        WriteLog("v (IsThisElement) 包含此字串" + sCheckValue);
                        ChecksCount -= 1;
                    }
                }
                else if (sCheckValue.ToLower().StartsWith("[checkor]"))
                {
                    // 用逗號分隔
                    if (AttributeCheckOR(sAttributeValue.ToLower(), sCheckValue.ToLower().Replace("[checkor]", "")))
                    {
                        sbTheCheckedValue.AppendLine("第" + sTNO + "題:" + kvpChecksAttribute.Key + " = " + sCheckValue + " ; " + kvpChecksAttribute.Key + "=" + sAttributeValue);
                        WriteLog("v (IsThisElement) 符合 " + sCheckValue);
                        ChecksCount -= 1;
                    }
                    else
                    {
                        // Same effect as falling through: the check stays unsatisfied.
                        continue;
                    }
                }
                else
                {

                    // Plain values are compared case-insensitively as whole strings.
                    if (sCheckValue.ToLower().Equals(sAttributeValue.ToLower()))
                    {
                        sbTheCheckedValue.AppendLine("第" + sTNO + "題:" + kvpChecksAttribute.Key + " = " + sCheckValue + " ; " + kvpChecksAttribute.Key + "=" + sAttributeValue);
                        WriteLog("v (IsThisElement) 符合的屬性值 " + sAttributeValue);
                        ChecksCount -= 1;
                    }

                }



            }

            // Both conditions are needed because a fatal failure also sets ChecksCount to 0;
            // bCanCheckAttribute is what separates that case from all checks passing.
            if (bCanCheckAttribute && ChecksCount == 0)
            {
                // 當檢查屬性中所有屬性都符合，這個節點才是符合檢核規則
                bThisElement = true;
            }
            else
            {
                bThisElement = false;
            }
            sbTheCheckedValue.Clear();
            sbTheCheckedValue = null;
            return bThisElement;
        }


        /// <summary>
        /// Compares sString2 with the UTF-16 little-endian bytes of sString1 written as
        /// comma-separated decimal numbers: "A" becomes "65,0", so ("A", "65,0") is true. An empty
        /// sString1 matches only an empty sString2.
        /// </summary>
        private bool IsTheSameString(string sString1, string sString2)
        {
            bool bTheSame = false;

            try
            {
                byte[] bytes = System.Text.Encoding.Unicode.GetBytes(sString1);
                string sBytes = "";
                foreach (byte b in bytes)
                {
                    if (sBytes != "")
                    {
                        sBytes += ",";
                    }
                    sBytes += b.ToString();
                }
                if (sBytes == sString2)
                {
                    bTheSame = true;
                }
            }
            catch (Exception ex)
            {
                WriteLog("x (IsTheSameString) check " + sString1 + " = " + sString2 + " : " + ex.Message);
                throw new Exception("(check " + sString1 + " = " + sString2 + ")" + ex.Message);
            }
            return bTheSame;
        }
        /// <summary>
        /// Tests whether sString1 contains sString2; when sString2 contains '^', every non-empty
        /// part must occur, in any order. For example, "cab" against "a^b" is true and against
        /// "a^z" is false. An empty needle, or one made only of '^', always matches. Callers
        /// lowercase both sides.
        /// </summary>
        private bool IsContainsString(string sString1, string sString2)
        {
            bool bContains = false;

            try
            {

                // A^B^C 格式的，就要檢查全部都要存在
                if (sString2.Contains("^"))
                {
                    string[] arrString = sString2.Split('^');

                    bool bContainsAll = true;
                    foreach (string tmpString2 in arrString)
                    {
                        if (!tmpString2.Equals("") && !sString1.Contains(tmpString2))
                        {
                            bContainsAll = false;
                        }
                    }

                    bContains = bContainsAll;
                }

                else
                {
                    if (sString1.Contains(sString2))
                    {
                        bContains = true;

                    }

                }

            }
            catch (Exception ex)
            {
                WriteLog("x (IsContainsString) check " + sString1 + " contains " + sString2 + " : " + ex.Message);
                throw new Exception("(check " + sString1 + " contains " + sString2 + ")" + ex.Message);
            }
            return bContains;
        }

        /// <summary>
        /// Evaluates a [checkor] rule by trying the listed check sets in order. A set passes when
        /// all its score-key blocks, the blocks of each score item and the components of each UI
        /// score item have bPass set. The first passing set ends the search, and every listed set
        /// is then marked passed. Sets examined before it get bPass false. Names match exactly
        /// without trimming, and an unknown name throws, which ExScore records as a failed rule.
        /// </summary>
        private bool CheckOR(List<Model.clsCheckSet> CheckSets, string sCheckValue) // OR檢查中其中一組CheckSet符合
        {
            bool bThisRuleOK = false;
            string[] arrCheckORCheckSetName = sCheckValue.Split(',');
            try
            {
                foreach (string thisSetName in arrCheckORCheckSetName)
                {
                    if (!thisSetName.Equals(""))
                    {
                        Model.clsCheckSet _thisCheckSet = CheckSets.Where(x => x.checksetName == thisSetName).FirstOrDefault();
                        if (_thisCheckSet == null)
                        {
                            throw new Exception(thisSetName + " does not exist.");
                        }
                        else
                        {
                            // A set with no score keys passes this step. A set with a failing key
                            // keeps bThisRuleOK false, and the UI loop below can only keep it
                            // false.
                            if (_thisCheckSet.listscorekey.Where(x => x.bPass == false).FirstOrDefault() == null)
                            {
                                bThisRuleOK = true;
                                // ScoreItem是有可能為0個的
                                foreach (Model.clsScoreItem _thisScoreItem in _thisCheckSet.listscoreitem)
                                {
                                    // Once one item fails, later items cannot restore the result
                                    // because bThisRuleOK is part of the condition; a set with no
                                    // score items passes on its keys alone.
                                    if (bThisRuleOK && _thisScoreItem.listBlock.Where(x => x.bPass == false).FirstOrDefault() == null)
                                    {
                                        bThisRuleOK = true;
                                    }
                                    else
                                    {
                                        bThisRuleOK = false;
                                    }
                                }
                            }



                            // UI核分ScoreItem是有可能為0個的
                            foreach (Model.clsUIScoreItem _thisUIScoreItem in _thisCheckSet.listUIScoreItem)
                            {
                                if (bThisRuleOK && _thisUIScoreItem.listUIComponent.Where(x => x.bPass == false).FirstOrDefault() == null)
                                {
                                    bThisRuleOK = true;
                                }
                                else
                                {
                                    bThisRuleOK = false;
                                }
                            }

                            _thisCheckSet.bPass = bThisRuleOK;

                            if (bThisRuleOK)
                            {
                                WriteLog("規則檢查[checkor]" + sCheckValue + "，檢查結果為正確");
                                break;
                            }
                        }
                    }
                }


                // 如果檢查狀態為true，那這個CheckSets中，與ruleCheckOR中有設定的CheckSet都要設為true，才能夠在HTML中合理地顯示綠色
                if (bThisRuleOK)
                {
                    foreach (string thisSetName in arrCheckORCheckSetName)
                    {
                        if (!thisSetName.Equals(""))
                        {
                            Model.clsCheckSet _thisCheckSet = CheckSets.Where(x => x.checksetName == thisSetName).FirstOrDefault();
                            if (_thisCheckSet == null)
                            {
                                throw new Exception(thisSetName + " does not exist.");
                            }
                            else
                            {
                                _thisCheckSet.bPass = bThisRuleOK;
                            }
                        }
                    }

                }


            }
            catch (Exception ex)
            {
                WriteLog("x (CheckOR) check " + sCheckValue + " : " + ex.Message);
                throw new Exception("(check " + sCheckValue + ")" + ex.Message);
            }
            return bThisRuleOK;
        }
        /// <summary>
        /// Returns true when sString1 equals any comma-separated entry of sString2 exactly. Entries
        /// are not trimmed, so "button, submit" matches "button" and " submit" but not "submit";
        /// callers lowercase both sides.
        /// </summary>
        private bool AttributeCheckOR(string sString1, string sString2)
        {
            bool bResult = false;
            string[] arrString2 = sString2.Split(',');
            try
            {
                foreach (string tmpString2 in arrString2)
                {
                    // 符合其中一個就算
                    if (tmpString2 == sString1)
                    {
                        bResult = true;
                    }
                }

            }
            catch (Exception ex)
            {
                WriteLog("x (AttributeCheckOR) check " + sString1 + " in " + sString2 + " : " + ex.Message);
                throw new Exception("(check " + sString1 + " in " + sString2 + ")" + ex.Message);
            }
            return bResult;
        }
        /// <summary>
        /// Grades the check set's UI score items against a JSON answer file. Each non-empty
        /// component key is a JSON path for SelectToken. A missing token passes only when the
        /// expected value starts with "[checknotexist]". A present token passes on case-insensitive
        /// equality of its text or, with a "[checkcontains]" prefix, when every ^-separated part
        /// occurs. Failures record a reason in sCheckResult, and any exception is only logged,
        /// leaving later components unchecked.
        /// </summary>
        private void CheckJSON(string thisScoreFile, Model.clsCheckSet thisCheckSet)
        {
            try
            {
                WriteLog("v (CheckJSON) 開始檢核 [" + thisScoreFile + "]");

                // 把檔案內容寫成json物件
                string filecontent = System.IO.File.ReadAllText(thisScoreFile, Encoding.UTF8);
                // Strips the wrapper markers so the content parses as plain JSON; they are removed
                // anywhere in the text, including inside string values.
                filecontent = filecontent.Replace("#|", "").Replace("$JSON", "").Replace("|#", "");

                // If the text is not valid JSON after stripping, parsing throws here and no
                // component of this set is checked.
                JToken jsonObject = JToken.Parse(filecontent);
                // 使用jsonObject.SelectToken(key) != null 判斷是否取得該值 
                // 取值 => string value =  jsonObject.SelectToken(key).ToString()
                // 2019.01.02 add search web ui object
                foreach (Model.clsUIScoreItem _thisUIScoreItem in thisCheckSet.listUIScoreItem)
                {
                    WriteLog("");
                    WriteLog("v (CheckJSON) 開始檢核 [" + _thisUIScoreItem.UIScoreItemName + "]");
                    foreach (Model.clsUIComponent _thisUIComponent in _thisUIScoreItem.listUIComponent)
                    {
                        if (!_thisUIComponent.sKey.Equals(""))
                        {
                            // SelectToken returns null for a path that does not exist; a malformed
                            // path throws and ends the whole method.
                            JToken _thisToken = jsonObject.SelectToken(_thisUIComponent.sKey);
                            if (_thisToken == null)
                            {
                                if (_thisUIComponent.sValue != "" && _thisUIComponent.sValue.StartsWith("[checknotexist]"))
                                {
                                    _thisUIComponent.bPass = true;
                                    WriteLog("v (CheckJSON) 檢核不可存在的節點內容: " + _thisUIComponent.sKey);
                                }
                                else
                                {
                                    _thisUIComponent.sCheckResult = "沒有對應到的節點";
                                    WriteLog("x (CheckJSON) 沒有對應到的節點: " + _thisUIComponent.sKey);
                                }
                            }
                            else
                            {
                                // For a string value ToString gives the raw text without quotes;
                                // objects and arrays give their formatted JSON text.
                                string _thisTokenValue = _thisToken.ToString();
                                // An existing token fails a [checknotexist] component, since the
                                // token text does not equal the marker text and no contains test
                                // runs for it.
                                if (_thisTokenValue == _thisUIComponent.sValue || _thisTokenValue.ToLower() == _thisUIComponent.sValue.ToLower())
                                {
                                    _thisUIComponent.bPass = true;
                                }
                                else if (_thisUIComponent.sValue != "" && _thisUIComponent.sValue.StartsWith("[checkcontains]"))
                                {
                                    // An empty token value never passes a contains test, even
                                    // though IsContainsString on its own accepts an empty needle.
                                    if (_thisTokenValue != "" && IsContainsString(_thisTokenValue.ToLower(), _thisUIComponent.sValue.ToLower().Replace("[checkcontains]", "")))
                                    {
                                        _thisUIComponent.bPass = true;
                                    }
                                }

                                if (_thisUIComponent.bPass)
                                {
                                    WriteLog("v (CheckJSON) 對應到的節點內容: " + _thisUIComponent.sKey + " = " + _thisUIComponent.sValue);
                                }
                                else
                                {
                                    // The actual answer is appended so the reason shows what was
                                    // submitted.
                                    _thisUIComponent.sCheckResult = "作答內容錯誤，" + _thisTokenValue;
                                }
                            }

                        }

                    }
                    WriteLog("v (CheckJSON) 檢核UIScoreItem完成");
                }

            }
            catch (Exception ex)
            {
                WriteLog("x (CheckJSON) 發生意外錯誤 : " + ex.Message);
            }
        }


    }
}
