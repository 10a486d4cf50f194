/*
 * Builds an examinee's score sheet and answer-check sheet from exam data, then renders them
 * through RDLC templates to PDF files or to a printer. GetScoreReport fills one ScoreReport object
 * with candidate details, with the course, skill and fill-in sections that the examinee's MODEL
 * calls for, and with the final score from GetFinalScore. Generate, Print and View are the public
 * entry points. Generate and Print reuse that one report object for both sheets, changing only
 * ReportTitle and the template chosen by GetTemplate between the two renders. The course section
 * writes a QR code bitmap into the application folder, and the report carries its path until
 * Generate deletes the file after rendering.
 */
using ZXing;
using ZXing.QrCode;
using ZXing.QrCode.Internal;
using System.Windows.Forms;
using System.IO;
using System;
using ObraBex;
using System.Drawing;
using System.Drawing.Imaging;
using System.Diagnostics;
using CalreNia;
using System.Drawing.Printing;
using System.Text;

namespace ValdaLor
{
    /// <summary>
    /// Holds no state: every member is static and works only on the examinee and report passed in.
    /// </summary>
    class ScorePaperProcess
    {
        /// <summary>
        /// 依試別科目取得成績單樣式
        /// </summary>
        /// <param name="examinee"></param>
        /// <param name="mReportType"></param>
        /// <param name="sScorepaper"></param>
        /// <returns></returns>
        private static string GetTemplate(ObraBex.Model.Examinee examinee, int mReportType, string sScorepaper)
        {
            // The path is the folder, then MODEL, then "_Score" or "_Check", then an automatic or
            // manual suffix only for models starting with "2", then ".rdlc". For example, MODEL
            // "21" with report type 1, SkillAutoScore true and SKILLNUM 8 gives
            // "21_Score_autoscore12.rdlc", while MODEL "31" with report type 0 gives
            // "31_Check.rdlc".
            string sTemplate = "";

            //取得報表對應的檢視畫面

            sTemplate = sScorepaper + examinee.MODEL;

            //報表範本：Score/Check
            if (mReportType == 1)
                sTemplate += "_Score";
            else
                sTemplate += "_Check";

            //組態技能檢定應考流程：AutoScore/Manual
            if (examinee.MODEL.StartsWith("2"))
            {
                // More than six skills selects the twelve-skill layout, so this test has to come
                // before the plain automatic case.
                if (examinee.SkillAutoScore == true && examinee.SKILLNUM > 6)
                {
                    sTemplate += "_autoscore12";
                }
                else if (examinee.SkillAutoScore == true)
                {
                    sTemplate += "_autoscore";
                }
                else
                {
                    sTemplate += "_manual";
                }
            }
            sTemplate += ".rdlc";

            // A missing template throws here and Generate and Print do not catch it, so nothing
            // after this point runs for the examinee, including the check sheet when the score
            // template is the one missing.
            if (!File.Exists(sTemplate))
            {
                throw new Exception(sTemplate + " does not exist.");
            }
            return sTemplate;
        }

        /// <summary>
        /// 成績單顯示的考試日期(ROC 109/07/22 08:30~09:35)
        /// </summary>
        /// <param name="ExamDate"></param>
        /// <param name="BGNTime"></param>
        /// <param name="ENDTime"></param>
        /// <returns></returns>
        private static string GetExamDateTime(string ExamDate, string BGNTime, string ENDTime)
        {
            // ExamDate is read as yyyyMMdd and the times as HHmm. For example, "20200722", "0830"
            // and "0935" pass 2020-1911=109, "07", "22" and "08:30~09:35" into the DEF_ExamDate
            // format.
            string sRet = "";
            try
            {
                sRet = string.Format(modSystem.myResource.GetString("ScoreReport", "DEF_ExamDate"),
                            (System.Convert.ToInt32(ExamDate.Substring(0, 4)) - 1911).ToString(), ExamDate.Substring(4, 2), ExamDate.Substring(6, 2),
                            BGNTime.Substring(0, 2) + ":" + BGNTime.Substring(2, 2) + "~" + ENDTime.Substring(0, 2) + ":" + ENDTime.Substring(2, 2));
            }
            catch (Exception e)
            {
                // Any failure, such as a string that is too short, a non-numeric year or a bad
                // format resource, falls back to the raw values joined as "date begin~end" and is
                // logged.
                sRet = ExamDate + " " + BGNTime + "~" + ENDTime;
                modSystem.myLog.WriteLog("x ScorePaperProcess.GetExamDateTime(" + sRet + ") : " + e.Message);
            }

            return sRet;
        }

        /// <summary>
        /// 成績單-最終成績與計算結果
        /// </summary>
        /// <param name="Model"></param>
        /// <param name="nCourseScore"></param>
        /// <param name="nSkillScore"></param>
        /// <param name="nSkill3Score"></param>
        /// <param name="bScoreByRounding">true:nnn ; false:nnn.x</param>
        /// <returns>[0]:成績數值 [1]:計算結果顯示文字</returns>
        private static string[] GetFinalScore(string Model, float nCourseScore, float nSkillScore, float nSkill3Score, bool bScoreByRounding)
        {
            // Both entries start empty and stay empty if anything below throws, so the caller then
            // gets "" for both the score and the result text.
            string[] sRet = new string[2];
            sRet[0] = "";
            sRet[1] = "";
            float nTempScore = 0;

            try
            {
                //Score Calculation
                switch (Model)
                {
                    // Model 11 uses the course score alone. Models 21 and 31 add the skill or
                    // fill-in part to it, and 22 and 32 use that part alone. Any other MODEL
                    // leaves the score at 0 and so reports a failure.
                    case "11":          //LicsA
                        nTempScore = nCourseScore;
                        break;

                    case "21":          //TCloudRunner
                        nTempScore = nCourseScore + nSkillScore;
                        break;

                    case "22":          //Skill only
                        nTempScore = nSkillScore;
                        break;

                    case "31":          //LicsB
                        nTempScore = nCourseScore + nSkill3Score;
                        break;

                    case "32":          //Skill3 only
                        nTempScore = nSkill3Score;
                        break;
                }

                // Wrong-answer penalties can push a course score below zero. For example, 2 right
                // at 4 points and 5 wrong at 3 points gives 8-15=-7, which is reported as 0.
                if (nTempScore < 0)
                {
                    nTempScore = 0;
                }

                // An exact zero skips number formatting and always gets the failure text.
                if (nTempScore == 0)
                {
                    sRet[0] = "0";
                    sRet[1] = modSystem.myResource.GetString("ScoreReport", "DEF_Failed");
                }
                else
                {
                    // 最終成績是否四捨五入
                    // true:nnn ; false:nnn.x
                    if (bScoreByRounding)
                    {
                        // The "#" format rounds away the fraction, so 85.6 becomes "86". Without
                        // rounding, the default float text keeps it as "85.6".
                        sRet[0] = nTempScore.ToString("#");
                    }
                    else
                    {
                        sRet[0] = nTempScore.ToString();
                    }

                    // 70 is the pass mark and is tested on the unrounded value, so 69.6 fails even
                    // when it is shown as "70".
                    if (nTempScore >= 70)
                    {
                        sRet[1] = modSystem.myResource.GetString("ScoreReport", "DEF_Passed");
                    }
                    else
                    {
                        sRet[1] = modSystem.myResource.GetString("ScoreReport", "DEF_Failed");
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed; the caller receives whatever entries were set
                // before the failure.
                modSystem.myLog.WriteLog("x ScorePaperProcess.GetFinalScore : " + ex.Message);
            }

            return sRet;
        }

        /// <summary>
        /// 成績單-QRCode
        /// </summary>
        /// <param name="sText"></param>
        /// <returns></returns>
        private static Bitmap GetQRCode(string sText)
        {
            // 設定條碼選項
            // 編碼物件
            BarcodeWriter bw = new BarcodeWriter
            {
                Format = BarcodeFormat.QR_CODE,
                Options = new QrCodeEncodingOptions
                {
                    Height = 212,
                    Width = 212,
                    ErrorCorrection = ErrorCorrectionLevel.L,
                    CharacterSet = "UTF-8",
                }
            };

            // Encodes the text as a 212 by 212 pixel QR bitmap using UTF-8 and the lowest
            // error-correction level; GetQRCodeFile disposes the bitmap after saving it.
            return bw.Write(sText);
        }

        /// <summary>
        /// 成績單-QRCode - Bitmap產生路徑
        /// </summary>
        /// <param name="sID"></param>
        /// <param name="sText"></param>
        /// <returns></returns>
        private static string GetQRCodeFile(string sID, string sText)
        {
            // Returns "" when creating or saving the image fails, so QRCodeFile stays empty and
            // the File.Exists check in Generate finds nothing to delete.
            string sRet = "";
            try
            {
                // There is one file per examinee ID in the application folder. An older file for
                // the same ID is deleted first, so the saved image matches this run.
                string ImgPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "qrcode" + sID + ".bmp");
                if (File.Exists(ImgPath))
                {
                    File.Delete(ImgPath);
                }

                Bitmap qrCode = GetQRCode(sText);
            
                qrCode.Save(ImgPath, ImageFormat.Bmp);
                qrCode.Dispose();
                sRet = ImgPath;
            }
            catch (Exception ep)
            {
                modSystem.myLog.WriteLog("x ScorePaperProcess.GetQRCodeFile(" + sText + ") : " + ep.Message);
            }

            return sRet;
        }

        /// <summary>
        /// 成績單-學科成績
        /// </summary>
        /// <param name="score"></param>
        /// <param name="examinee"></param>
        /// <returns></returns>
        private static float GetAndFillScore_Course(ObraBex.Model.ScoreReport score, ObraBex.Model.Examinee examinee)
        {
            // Returns the raw course score, which may be negative; GetFinalScore clamps it to
            // zero.
            float nCourseScore = 0;
            float nBase, nItemScore, nItemScore_negative;
            nBase = nItemScore = nItemScore_negative = 0;

            //QRCode：報名ID，考試梯次，考場代碼，考生答案
            string sText = examinee.ID + "_" + examinee.EXAMNO + "_" + examinee.EXAMPLCNO;

            try
            {
                // COURSEDIS is read as "base,points per right answer,penalty per wrong answer".
                // Fewer than three parts, or a part that is not a number, throws here.
                string[] CourseScore = examinee.COURSEDIS.Split(',');
                nBase = System.Convert.ToSingle(CourseScore[0]);
                nItemScore = System.Convert.ToSingle(CourseScore[1]);
                nItemScore_negative = System.Convert.ToSingle(CourseScore[2]);

                // Column 2 of each row is the examinee's answer, "" when blank, and the row counts
                // as right when it equals column 1.
                string[,] sAnswers = DBFunctions.GetScoreDetail(examinee.ID_ENC, examinee.EXAMNO, "1");

                int nGot = 0;           //答對題數
                int nLost = 0;          //答錯題數
                int nNone = 0;          //未答
                float nGotScore = 0;
                float nLostScore = 0;

                for (int i = 0; i <= sAnswers.GetUpperBound(0); i++)
                {
                    // Every answer, blanks included, is appended after an underscore so each
                    // question keeps its position in the QR text. For example, answers A, blank
                    // and C give "ID_EXAMNO_EXAMPLCNO_A__C".
                    sText = sText + "_" + sAnswers[i, 2];        //ANSWER

                    if (sAnswers[i, 2] != "")   //Answered
                    {
                        if (sAnswers[i, 1] == sAnswers[i, 2])
                        {
                            nGot = nGot + 1;
                        }
                        else
                        {
                            nLost = nLost + 1;
                        }
                    }
                    else                        //Not Answered
                    {
                        nNone = nNone + 1;
                    }
                }

                // With COURSEDIS "100,4,3", 20 right, 3 wrong and 2 blank give 80-9=71; blank
                // answers cost nothing.
                nGotScore = nGot * nItemScore;
                nLostScore = nLost * nItemScore_negative;
                nCourseScore = nGotScore - nLostScore;

                //ScorePaper:
                //(1): [RealCourse 25 題，每題 4 分計分，答錯每題罰 3 分]
                score.CourseTitle = string.Format(modSystem.myResource.GetString("ScoreReport", "DEF_CourseTitle"),
                                    examinee.COURSENUM.ToString(), nItemScore.ToString(), nItemScore_negative.ToString(), nBase.ToString());
                score.CourseGotNum = nGot.ToString();
                score.CourseLostNum = nLost.ToString();
                score.CourseNoneNum = nNone.ToString();
                score.CourseGotScore = nGotScore.ToString();
                // The penalty is held as a positive number, so the minus sign is added only for
                // display.
                score.CourseLostScore = "-" + nLostScore.ToString();
                // The total question count comes from COURSENUM, not from the number of database
                // rows.
                score.CourseSumNum = examinee.COURSENUM.ToString();
                score.CourseSumScore = nCourseScore.ToString();

                //QRCode
                score.QRCodeFile = GetQRCodeFile(examinee.ID, sText);
            }
            catch (Exception e)
            {
                modSystem.myLog.WriteLog("x ScorePaperProcess.GetAndFillScore_Course : " + e.Message);
                // The error is rethrown after logging, so a bad distribution string or a database
                // failure stops the whole report in GetScoreReport.
                throw;
            }

            return nCourseScore;
        }

        /// <summary>
        /// 成績單-操作能力
        /// </summary>
        /// <param name="score"></param>
        /// <param name="examinee"></param>
        /// <returns></returns>
        private static float GetAndFillScore_Skill(ObraBex.Model.ScoreReport score, ObraBex.Model.Examinee examinee)
        {
            // The skill total is the sum of the per-skill scores stored in the database, not
            // something computed from SKILLDIS.
            float nSkillScore = 0;
            float nBase = 0;

            try
            {
                string[] SkillScore = examinee.SKILLDIS.Split(',');
                // Only the first SKILLDIS entry, the base, is converted to a number; the per-skill
                // entries are copied as text.
                nBase = System.Convert.ToSingle(SkillScore[0]);

                //equal: ret(j, 0) = varItemNO(i)
                //       ret(j, 1) = varItemScore(i)
                //       ret(j, 2) = varStudentAnswer(k + 1)
                //       ret(j, 3) = iSkillsScore
                string[,] sAnswers = DBFunctions.GetScoreDetail(examinee.ID_ENC, examinee.EXAMNO, "2");

                score.SkillTitle = string.Format(modSystem.myResource.GetString("ScoreReport", "DEF_SkillTitle"),
                                            examinee.SKILLNUM.ToString(), nBase.ToString());
                score.SkillScore = nBase.ToString();

                // The twelve blocks below repeat one pattern. For skill k, sAnsSeq is 2k-1 and
                // SKILLDIS entry 2k fills SkillkScore, while database row k-1, column 3, fills
                // SkillkGot and is added to the total. For example, skill 3 uses sAnsSeq 5,
                // SKILLDIS entry 6 and row 2. Skills with no matching row keep their Got field
                // unset, and rows past the twelfth are never read.
                int sAnsSeq = 1;
                int nAuto = 0;      //No. of auto-score skills

                //Skill1
                if (sAnsSeq < SkillScore.Length)
                {
                    score.Skill1Score = SkillScore[sAnsSeq + 1];
                }
                if (nAuto <= sAnswers.GetUpperBound(0))
                {
                    score.Skill1Got = sAnswers[nAuto, 3];
                    // Column 3 must parse as a number; otherwise the exception reaches the catch
                    // below and is rethrown.
                    nSkillScore = nSkillScore + System.Convert.ToSingle(sAnswers[nAuto, 3]);
                }

                //Skill2
                sAnsSeq = sAnsSeq + 2;
                nAuto = nAuto + 1;
                if (sAnsSeq < SkillScore.Length)
                {
                    score.Skill2Score = SkillScore[sAnsSeq + 1];
                }
                if (nAuto <= sAnswers.GetUpperBound(0))
                {
                    score.Skill2Got = sAnswers[nAuto, 3];
                    nSkillScore = nSkillScore + System.Convert.ToSingle(sAnswers[nAuto, 3]);
                }

                //Skill3
                sAnsSeq = sAnsSeq + 2;
                nAuto = nAuto + 1;
                if (sAnsSeq < SkillScore.Length)
                {
                    score.Skill3Score = SkillScore[sAnsSeq + 1];
                }
                if (nAuto <= sAnswers.GetUpperBound(0))
                {
                    score.Skill3Got = sAnswers[nAuto, 3];
                    nSkillScore = nSkillScore + System.Convert.ToSingle(sAnswers[nAuto, 3]);
                }

                //Skill4
                sAnsSeq = sAnsSeq + 2;
                nAuto = nAuto + 1;
                if (sAnsSeq < SkillScore.Length)
                {
                    score.Skill4Score = SkillScore[sAnsSeq + 1];
                }
                if (nAuto <= sAnswers.GetUpperBound(0))
                {
                    score.Skill4Got = sAnswers[nAuto, 3];
                    nSkillScore = nSkillScore + System.Convert.ToSingle(sAnswers[nAuto, 3]);
                }

                //Skill5
                sAnsSeq = sAnsSeq + 2;
                nAuto = nAuto + 1;
                if (sAnsSeq < SkillScore.Length)
                {
                    score.Skill5Score = SkillScore[sAnsSeq + 1];
                }
                if (nAuto <= sAnswers.GetUpperBound(0))
                {
                    score.Skill5Got = sAnswers[nAuto, 3];
                    nSkillScore = nSkillScore + System.Convert.ToSingle(sAnswers[nAuto, 3]);
                }

                //Skill6
                sAnsSeq = sAnsSeq + 2;
                nAuto = nAuto + 1;
                if (sAnsSeq < SkillScore.Length)
                {
                    score.Skill6Score = SkillScore[sAnsSeq + 1];
                }
                if (nAuto <= sAnswers.GetUpperBound(0))
                {
                    score.Skill6Got = sAnswers[nAuto, 3];
                    nSkillScore = nSkillScore + System.Convert.ToSingle(sAnswers[nAuto, 3]);
                }

                //Skill7
                sAnsSeq = sAnsSeq + 2;
                nAuto = nAuto + 1;
                if (sAnsSeq < SkillScore.Length)
                {
                    score.Skill7Score = SkillScore[sAnsSeq + 1];
                }
                if (nAuto <= sAnswers.GetUpperBound(0))
                {
                    score.Skill7Got = sAnswers[nAuto, 3];
                    nSkillScore = nSkillScore + System.Convert.ToSingle(sAnswers[nAuto, 3]);
                }

                //Skill8
                sAnsSeq = sAnsSeq + 2;
                nAuto = nAuto + 1;
                if (sAnsSeq < SkillScore.Length)
                {
                    score.Skill8Score = SkillScore[sAnsSeq + 1];
                }
                if (nAuto <= sAnswers.GetUpperBound(0))
                {
                    score.Skill8Got = sAnswers[nAuto, 3];
                    nSkillScore = nSkillScore + System.Convert.ToSingle(sAnswers[nAuto, 3]);
                }

                //Skill9
                sAnsSeq = sAnsSeq + 2;
                nAuto = nAuto + 1;
                if (sAnsSeq < SkillScore.Length)
                {
                    score.Skill9Score = SkillScore[sAnsSeq + 1];
                }
                if (nAuto <= sAnswers.GetUpperBound(0))
                {
                    score.Skill9Got = sAnswers[nAuto, 3];
                    nSkillScore = nSkillScore + System.Convert.ToSingle(sAnswers[nAuto, 3]);
                }

                //Skill10
                sAnsSeq = sAnsSeq + 2;
                nAuto = nAuto + 1;
                if (sAnsSeq < SkillScore.Length)
                {
                    score.Skill10Score = SkillScore[sAnsSeq + 1];
                }
                if (nAuto <= sAnswers.GetUpperBound(0))
                {
                    score.Skill10Got = sAnswers[nAuto, 3];
                    nSkillScore = nSkillScore + System.Convert.ToSingle(sAnswers[nAuto, 3]);
                }

                //Skill11
                sAnsSeq = sAnsSeq + 2;
                nAuto = nAuto + 1;
                if (sAnsSeq < SkillScore.Length)
                {
                    score.Skill11Score = SkillScore[sAnsSeq + 1];
                }
                if (nAuto <= sAnswers.GetUpperBound(0))
                {
                    score.Skill11Got = sAnswers[nAuto, 3];
                    nSkillScore = nSkillScore + System.Convert.ToSingle(sAnswers[nAuto, 3]);
                }

                //Skill12
                sAnsSeq = sAnsSeq + 2;
                nAuto = nAuto + 1;
                if (sAnsSeq < SkillScore.Length)
                {
                    score.Skill12Score = SkillScore[sAnsSeq + 1];
                }
                if (nAuto <= sAnswers.GetUpperBound(0))
                {
                    score.Skill12Got = sAnswers[nAuto, 3];
                    nSkillScore = nSkillScore + System.Convert.ToSingle(sAnswers[nAuto, 3]);
                }

                // The displayed total is the sum of only the rows that were read, at most twelve.
                score.SkillGot = nSkillScore.ToString();
            }
            catch (Exception e)
            {
                modSystem.myLog.WriteLog("x ScorePaperProcess.GetAndFillScore_Skill : " + e.Message);
                // The error is rethrown after logging, so GetScoreReport and its caller stop on a
                // bad row.
                throw;
            }

            return nSkillScore;
        }

        /// <summary>
        /// 成績單-甄試
        /// </summary>
        /// <param name="score"></param>
        /// <param name="examinee"></param>
        /// <returns></returns>
        private static float GetAndFillScore_Skill3(ObraBex.Model.ScoreReport score, ObraBex.Model.Examinee examinee)
        {
            float nSkill3Score = 0;
            float nBase = 0;
            float nScoreGot, nScoreLost;
            nScoreGot = nScoreLost = 0;

            try
            {
                // Only the SKILLDIS base is used, and only for the section title.
                string[] SkillScore = examinee.SKILLDIS.Split(',');
                nBase = System.Convert.ToSingle(SkillScore[0]);

                string[,] sAnswers = DBFunctions.GetScoreDetail(examinee.ID_ENC, examinee.EXAMNO, "2");

                int nGot = 0;               //答對1個以上
                int nLost = 0;              //答錯
                int nNone = 0;              //未答

                for (int i = 0; i <= sAnswers.GetUpperBound(0); i++)
                {
                    //equal: ret(j, 0) = varItemNO(i)
                    //       ret(j, 1) = varItemScore(i)
                    //       ret(j, 2) = varStudentAnswer(k + 1)
                    //       ret(j, 3) = iSkillsScore
                    if (System.Convert.ToSingle(sAnswers[i, 3]) > 0)
                    {
                        // A positive row score counts as got, whatever the answer text is.
                        nGot = nGot + 1;
                        nScoreGot = nScoreGot + System.Convert.ToSingle(sAnswers[i, 3]);
                    }
                    else if ((System.Convert.ToSingle(sAnswers[i, 3]) <= 0) && (sAnswers[i, 2] != ""))
                    {
                        // An answered row scoring zero or less counts as lost, and its value,
                        // never positive, is added to nScoreLost.
                        nLost = nLost + 1;
                        nScoreLost = nScoreLost + System.Convert.ToSingle(sAnswers[i, 3]);
                    }
                    else if ((System.Convert.ToSingle(sAnswers[i, 3]) == 0) && (sAnswers[i, 2] == ""))
                    {
                        // Only a blank row scoring exactly zero counts as unanswered.
                        nNone = nNone + 1;
                    }
                }

                // For example, row scores of 5, 5, -2 (answered) and 0 (blank) give 2 got for 10,
                // 1 lost for -2 and 1 unanswered, for a total of 8 over 4 items.
                nSkill3Score = nScoreGot + nScoreLost;

                // The item count adds up the three classified groups rather than the number of
                // rows.
                int nSumNum = nGot + nLost + nNone;         //應考題數
                // The fill-in section reuses the skill title resource, filled with SKILLNUM and
                // the base.
                score.FillBlankTitle = string.Format(modSystem.myResource.GetString("ScoreReport", "DEF_SkillTitle"),
                                            examinee.SKILLNUM.ToString(), nBase.ToString());
                score.FillBlankGotNum = nGot.ToString();
                score.FillBlankGotScore = nScoreGot.ToString();
                score.FillBlankLostNum = nLost.ToString();
                score.FillBlankLostScore = nScoreLost.ToString();
                score.FillBlankNoneNum = nNone.ToString();
                score.FillBlankSumNum = nSumNum.ToString();
                score.FillBlankSumScore = nSkill3Score.ToString();
            }
            catch (Exception e)
            {
                modSystem.myLog.WriteLog("x ScorePaperProcess.GetAndFillScore_Skill3 : " + e.Message);
                throw;
            }

            return nSkill3Score;
        }

        /// <summary>
        /// 成績單-GetScoreReport
        /// </summary>
        /// <param name="examinee"></param>
        /// <param name="sScorepaper"></param>
        /// <param name="bScoreByRounding"></param>
        /// <returns></returns>
        private static ObraBex.Model.ScoreReport GetScoreReport(ObraBex.Model.Examinee examinee, string sScorepaper, bool bScoreByRounding)
        {
            //宣告報表content
            ObraBex.Model.ScoreReport myReport = new ObraBex.Model.ScoreReport();


            // A part stays 0 when the model does not use it, which keeps the sums in GetFinalScore
            // correct.
            float nCourse_Score = 0;
            float nSkill_Score = 0;
            float nSkill3_Score = 0;

            //BackgroundImagePath：ITE/ICB/IOB/TQC+
            if (File.Exists(sScorepaper + "Images\\" + examinee.ITEMCLASSNAME + "Background.png"))
            {
                // Each image is optional and is looked up by ITEMCLASSNAME in the Images subfolder
                // of the language folder; a missing file leaves its path unset.
                myReport.BackgroundImagePath = sScorepaper + "Images\\" + examinee.ITEMCLASSNAME + "Background.png";
            }
            //LOGOTitlePath：ITE/ICB/IOB/TQC+
            if (File.Exists(sScorepaper + "Images\\" + examinee.ITEMCLASSNAME + "LOGO.png"))
            {
                myReport.LOGOTitlePath = sScorepaper + "Images\\" + examinee.ITEMCLASSNAME + "LOGO.png";
            }
            //FooterImagePath：ITE/ICB/IOB/TQC+
            if (File.Exists(sScorepaper + "Images\\" + examinee.ITEMCLASSNAME + "Footer.png"))
            {
                myReport.FooterImagePath = sScorepaper + "Images\\" + examinee.ITEMCLASSNAME + "Footer.png";
            }

            //CourseName & SKillName
            if (examinee.ITEMCLASSNAME == "TQC+")
            {
                // Only the TQC+ class uses the alternative course and skill names.
                myReport.CourseName = modSystem.myResource.GetString("ScoreReport", "DEF_ProCourseName");
                myReport.SKillName = modSystem.myResource.GetString("ScoreReport", "DEF_ProSkillName");
            }
            else
            {
                myReport.CourseName = modSystem.myResource.GetString("ScoreReport", "DEF_CourseName");
                myReport.SKillName = modSystem.myResource.GetString("ScoreReport", "DEF_SkillName");
            }

            //NoticeText
            if (examinee.ITEMCLASSNAME == "ITE" && examinee.MODEL == "21")
            {
                // ITE with model 21 reads the "NoticeManual" key instead of "Notice"; a missing
                // resource gives "".
                myReport.NoticeText = modSystem.myResource.GetString("ScoreReport", examinee.ITEMCLASSNAME + "NoticeManual") ?? "";   //Manual scoring TCloudRunner
            }
            else
            {
                myReport.NoticeText = modSystem.myResource.GetString("ScoreReport", examinee.ITEMCLASSNAME + "Notice") ?? "";
            }

            if (myReport.NoticeText != "")
            {
                // "^^" in the notice resource marks a line break.
                myReport.NoticeText = myReport.NoticeText.Replace("^^", Environment.NewLine);
            }

            //Candidate Information
            myReport.ExamplaceName = examinee.EXAMPLCNAME;
            myReport.ExamDateTime = GetExamDateTime(examinee.EXAMDATE, examinee.BGNTIME, examinee.ENDTIME);
            myReport.ClassroomName = examinee.CLASSROOMNAME;
            myReport.SeatNo = examinee.SEATNO.ToString();
            myReport.ItemName = examinee.ITEMNAME;
            // Removes from the subject name the parenthesised suffix built from ITEMCLASSNAME.
            myReport.SubjectName = examinee.SUBNAME.Replace("(" + examinee.ITEMCLASSNAME + "專業級)", "");
            myReport.ExamineeName = examinee.NAME;
            myReport.ExamineeID = examinee.ID;

            //Course Score
            if ((examinee.MODEL == "11") || (examinee.MODEL == "21") || (examinee.MODEL == "31"))
            {
                // Only this step creates the QR code file, so models 22 and 32, which have no
                // course part, get no QR code.
                nCourse_Score = GetAndFillScore_Course(myReport, examinee);
            }

            //Skill Score
            if ((examinee.MODEL == "21") || (examinee.MODEL == "22"))
            {
                if (examinee.SkillAutoScore == true)
                {
                    // Model 21 or 22 without automatic scoring leaves the skill part at 0, so
                    // model 21 then totals only the course score.
                    nSkill_Score = GetAndFillScore_Skill(myReport, examinee);
                }
            }

            //Skill3 Score
            if ((examinee.MODEL == "31") || (examinee.MODEL == "32"))
            {
                nSkill3_Score = GetAndFillScore_Skill3(myReport, examinee);
            }

            //Final Score & Results
            string[] sFinalScore = GetFinalScore(examinee.MODEL, nCourse_Score, nSkill_Score, nSkill3_Score, bScoreByRounding);

            //capability only: SkillAutoScore == True
            if (!((examinee.MODEL == "22") && (examinee.SkillAutoScore == false)))
            {
                // Model 22 without automatic scoring has no computed score, so TotalScore is left
                // unset in that case only.
                myReport.TotalScore = string.Format(modSystem.myResource.GetString("ScoreReport", "DEF_TotalScore"), sFinalScore[0], sFinalScore[1]);
            }
            return myReport;
        }

        /// <summary>
        /// 依照試別及科目產生成績單。共產生兩份：Score.PDF - 成績單、Check.PDF - 複查答案表
        /// </summary>
        /// <param name="SCRCenter"></param>
        /// <param name="examinee"></param>
        /// <param name="bScoreByRounding"></param>
        /// <param name="bPrint_OnePage"></param>
        public static void Generate(string SCRCenter, ObraBex.Model.Examinee examinee, bool bScoreByRounding, bool bPrint_OnePage)
        {
            //語系資料夾
            string sScorepaper = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"Resource\" + modSystem.myConfig.sUILanguage + @"\");
            
            //取得報表用的參數資料表
            ObraBex.Model.ScoreReport myReport = GetScoreReport(examinee, sScorepaper, bScoreByRounding);

            // SCRCenter is joined directly, so it needs a trailing backslash, the form
            // SystemConfig keeps for sSCRDir. A file lands at, for example,
            // "<SCRCenter>ScorePaper\<EXAMNO>\<ID><suffix>.PDF".
            string sTargetFolderPath = SCRCenter + "ScorePaper\\" + examinee.EXAMNO + "\\";
            if (!Directory.Exists(sTargetFolderPath))
            {
                Directory.CreateDirectory(sTargetFolderPath);
            }

            string sTargetFilePath = "";
            string sTemplate = "";
            int nReportType = 0;
            // With bPrint_OnePage set, only the check sheet is produced; otherwise the score sheet
            // is rendered first and then the check sheet.
            if (!bPrint_OnePage)
            {
                //Score.pdf - 成績單
                nReportType = 1;

                //報表細部參數
                myReport.ReportTitle = modSystem.myResource.GetString("ScoreReport", examinee.ITEMCLASSNAME + "ScoreReportTitle");

                //報表範本的選擇
                sTemplate = GetTemplate(examinee, nReportType, sScorepaper);

                //Target Folder
                sTargetFilePath = sTargetFolderPath + examinee.ID + modSystem.myResource.GetString("ScoreReport", "DEF_ScoreReport") + ".PDF";

                //Output ScorePaper to PDF
                ObraBex.ScoreReportFunctions.ToPDF(myReport, sTemplate, sTargetFilePath);

            }

            //Check.pdf - 複查答案表
            nReportType = 0;

            //報表細部參數
            myReport.ReportTitle = modSystem.myResource.GetString("ScoreReport", examinee.ITEMCLASSNAME + "CheckReportTitle");

            //報表範本的選擇
            sTemplate = GetTemplate(examinee, nReportType, sScorepaper);

            //Target Folder
            sTargetFilePath = sTargetFolderPath + examinee.ID + modSystem.myResource.GetString("ScoreReport", "DEF_ScoreReportCheck") + ".PDF";

            //Output ScorePaper to PDF
            ObraBex.ScoreReportFunctions.ToPDF(myReport, sTemplate, sTargetFilePath);

            //Delete QRCode Picture
            try
            {
                // The image is deleted only after both renders, because the report refers to its
                // path; any error here is ignored.
                if (File.Exists(myReport.QRCodeFile))
                {
                    File.Delete(myReport.QRCodeFile);
                }
            }
            catch
            { }
        }

        /// <summary>
        /// 依照試別及科目查看成績單。共有兩份：Score.PDF - 成績單、Check.PDF - 複查答案表
        /// </summary>
        /// <param name="SCRCenter"></param>
        /// <param name="examinee"></param>
        public static void View(string SCRCenter, ObraBex.Model.Examinee examinee)
        {
            // Only the score sheet is opened; if it has not been generated, nothing happens and
            // nothing is logged.
            string sFilePath = SCRCenter + "ScorePaper\\" + examinee.EXAMNO + "\\" + examinee.ID + modSystem.myResource.GetString("ScoreReport", "DEF_ScoreReport") + ".PDF";

            try
            {
                if (File.Exists(sFilePath))
                {
                    // The path is passed through DesktopOpen before Process.Start runs it.
                    System.Diagnostics.Process.Start(modSystem.DesktopOpen(sFilePath));
                }
            }
            catch (Exception err)
            {
                modSystem.myLog.WriteLog("ScorePaperProcess.View() Fail to Open " + sFilePath + ": " + err.Message);
            }
        }

        /// <summary>
        /// 依照試別及科目列印成績單。共兩份：Score - 成績單、Check - 複查答案表
        /// </summary>
        /// <param name="SCRCenter"></param>
        /// <param name="examinee"></param>
        /// <param name="bScoreByRounding"></param>
        public static void Print(string SCRCenter, ObraBex.Model.Examinee examinee, bool bScoreByRounding, bool bPrint_OnePage)
        {
            //語系資料夾
            string sScorepaper = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"Resource\" + modSystem.myConfig.sUILanguage + @"\");

            //取得報表用的參數資料表
            ObraBex.Model.ScoreReport myReport = GetScoreReport(examinee, sScorepaper, bScoreByRounding);

            //範本路徑與檔名
            string sTemplate = "";
            int nReportType = 0;

            // This follows the same sequence as Generate, but the sheets go to the printer instead
            // of to files, so no output folder is needed.
            if (!bPrint_OnePage)
            {
                //報表範本的選擇：Score - 成績單
                nReportType = 1;

                //報表細部參數
                myReport.ReportTitle = modSystem.myResource.GetString("ScoreReport", examinee.ITEMCLASSNAME + "ScoreReportTitle");
                sTemplate = GetTemplate(examinee, nReportType, sScorepaper);

                //Score.pdf - 成績單：Call printout method
                ObraBex.ScoreReportFunctions.PrintOut(myReport, sTemplate);
            }

            //報表範本的選擇：Check - 複查答案表
            nReportType = 0;

            //報表細部參數
            myReport.ReportTitle = modSystem.myResource.GetString("ScoreReport", examinee.ITEMCLASSNAME + "CheckReportTitle");
            // The check sheet is always printed, whether or not the score sheet was printed before
            // it.
            sTemplate = GetTemplate(examinee, nReportType, sScorepaper);

            //Check.pdf - 複查答案表：Call printout method
            ObraBex.ScoreReportFunctions.PrintOut(myReport, sTemplate);
        }
    }
}
