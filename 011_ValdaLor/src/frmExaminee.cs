/*
 * Lets an operator add a new examinee or edit an existing one, using the in-memory list
 * modSystem.examinees as the source of every dropdown choice and of the fields not shown on
 * screen. The constructor stores the examinee, where null means add mode, and localizes the texts.
 * Load then runs InitContent, which fills the lists and, in edit mode, keeps the original values
 * in the controls' Tags. Choosing a subject or an exam number fills in the dependent fields, and
 * Leave handlers check the time entries. On OK, InputChcek validates, SetData builds a new
 * Examinee from the inputs plus copied row values, and DBFunctions adds or updates it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Windows.Forms;
using System.Drawing;
using ObraBex.Tools;
using ObraBex.Model;
using CalreNia;

namespace ValdaLor
{
    /// <summary>
    /// 考生資料增加及調整畫面。
    /// Add or update examinee data.
    /// </summary>
    public partial class frmExaminee : baseForm
    {
        /// <summary>
        /// Examinee being edited; null puts the form in add mode, which changes the button text,
        /// the enabled ID box, the duplicate check, the update-status code and seat numbering.
        /// </summary>
        private Examinee _Examinee;
        /// <summary>
        /// Exam date written into every saved record; txtExamTime_Leave reads it as an
        /// eight-character yyyyMMdd string to build a date for parsing times.
        /// </summary>
        private string _ExamDate;
        /// <summary>
        /// Pipe-delimited list of paper codes from config, set in InitContent and read again by
        /// cmbSubject_SelectionChangeCommitted, so InitContent must run before any subject
        /// selection.
        /// </summary>
        private string sShowScoreOnline;

        /// <summary>
        /// Replaces designer texts with localized strings from the FORM_Examinee section. It must
        /// run after _Examinee is assigned, because the OK button gets the btnOK_Next text in add
        /// mode and btnOK_Update in edit mode.
        /// </summary>
        private void SetUILanguage()
        {
            this.Text = modSystem.myResource.GetString("FORM_Examinee", "FRM_Text");

            labExamineeTitle1.Text = modSystem.myResource.GetString("FORM_Examinee", "labExamineeTitle1");
            labExamineeDesc1.Text = modSystem.myResource.GetString("FORM_Examinee", "labExamineeDesc1");

            labExamineeTitle2.Text = modSystem.myResource.GetString("FORM_Examinee", "labExamineeTitle2");
            labExamineeDesc2.Text = modSystem.myResource.GetString("FORM_Examinee", "labExamineeDesc2");
            labExamineeDesc3.Text = modSystem.myResource.GetString("FORM_Examinee", "labExamineeDesc3");
            labExamineeDesc4.Text = modSystem.myResource.GetString("FORM_Examinee", "labExamineeDesc4");

            labExamineeTitle3.Text = modSystem.myResource.GetString("FORM_Examinee", "labExamineeTitle3");
            labExamineeDesc5.Text = modSystem.myResource.GetString("FORM_Examinee", "labExamineeDesc5");
            labExamineeDesc6.Text = modSystem.myResource.GetString("FORM_Examinee", "labExamineeDesc6");
            labExamineeDesc7.Text = modSystem.myResource.GetString("FORM_Examinee", "labExamineeDesc7");

            labExamineeTitle4.Text = modSystem.myResource.GetString("FORM_Examinee", "labExamineeTitle4");
            labExamineeDesc8.Text = modSystem.myResource.GetString("FORM_Examinee", "labExamineeDesc8");
            labExamineeDesc9.Text = modSystem.myResource.GetString("FORM_Examinee", "labExamineeDesc9");
            labExamineeDesc10.Text = modSystem.myResource.GetString("FORM_Examinee", "labExamineeDesc10");

            labExamineeTooltip1.Text = modSystem.myResource.GetString("FORM_Examinee", "labExamineeTooltip1");
            labExamineeTooltip2.Text = modSystem.myResource.GetString("FORM_Examinee", "labExamineeTooltip2");

            if (_Examinee == null)
            {
                btnOK.Text = modSystem.myResource.GetString("FORM_Examinee", "btnOK_Next");
            }
            else
            {
                btnOK.Text = modSystem.myResource.GetString("FORM_Examinee", "btnOK_Update");
            }
            btnCancel.Text = modSystem.myResource.GetString("FORM_Examinee", "btnCancel");
        }

        /// <summary>
        /// Rebuilds the paper and exam-number lists for one subject from the distinct values among
        /// all examinees with that SUBNAME, and blanks the time boxes.
        /// </summary>
        private void LoadSubjectInfo(string sSUBNAME)
        {
            cmbExamPaperNo.Items.Clear();
            foreach (var Dir in modSystem.examinees.Where(x => x.SUBNAME == sSUBNAME).Select(x => x.DIRADD).Distinct().ToList())
            {
                // Only the last segment of each paper path is listed, trimmed; a path ending in
                // \A12 Basic gives the item A12 Basic. SetData later finds the full path again by
                // substring match.
                cmbExamPaperNo.Items.Add(Dir.Substring(Dir.LastIndexOf(@"\") + 1).Trim());
            }

            cmbExamNo.Items.Clear();
            foreach (var ExamNo in modSystem.examinees.Where(x => x.SUBNAME == sSUBNAME).Select(x => x.EXAMNO).Distinct().ToList())
            {
                cmbExamNo.Items.Add(ExamNo);
            }

            txtBGNTime.Text = "";
            txtENDTime.Text = "";

            txtCourseTime.Text = "";
            txtSkillTime.Text = "";
            // The first matching row's course and skill times go into the Tags, which act as the
            // lower bound in txtSubjectExamTime_Leave and decide whether each box is enabled; with
            // no matching row both are 0.
            int iCourseTime = modSystem.examinees.Where(x => x.SUBNAME == sSUBNAME).Select(x => x.COURSETIME).FirstOrDefault();
            int iSkillTime = modSystem.examinees.Where(x => x.SUBNAME == sSUBNAME).Select(x => x.SKILLTIME).FirstOrDefault();
            txtCourseTime.Tag = iCourseTime.ToString();
            txtSkillTime.Tag = iSkillTime.ToString();
        }

        /// <summary>
        /// Fills the attendance, subject and classroom lists, then sets up either add mode or edit
        /// mode. Exceptions thrown here are caught in frmExaminee_Load.
        /// </summary>
        private void InitContent()
        {
            // Index 0 is the DEF_Absence text and index 1 the DEF_Attendance text; SetData maps
            // index 1 to ISABSET "1" and any other index to "0".
            cmbIsAbsent.Items.Add(modSystem.myResource.GetString("General", "DEF_Absence"));
            cmbIsAbsent.Items.Add(modSystem.myResource.GetString("General", "DEF_Attendance"));

            chkSkillAutoScore.Text = modSystem.myResource.GetString("FORM_Examinee", "chkSkillAutoScore1");
            chkSkillAutoScore.Checked = false;
            // Auto-score stays off until a subject is chosen and its paper qualifies.
            chkSkillAutoScore.Enabled = false;

            foreach (string sSubName in modSystem.examinees.Select(x => x.SUBNAME).Distinct().ToList())
            {
                cmbSubject.Items.Add(sSubName);
            }

            foreach (string sClassroomName in modSystem.examinees.Select(x => x.CLASSROOMNAME).Distinct().ToList())
            {
                cmbClassroom.Items.Add(sClassroomName);
            }

            if (_Examinee == null)
            {
                modSystem.myLog.WriteLog("frmExaminee.InitContent(): Add New Examinees.");

                // In add mode the date comes from the first loaded examinee, so every added record
                // shares it; with an empty list FirstOrDefault yields null and ToString throws,
                // which the Load handler reports.
                _ExamDate = modSystem.examinees.Select(x => x.EXAMDATE).FirstOrDefault().ToString();
                var sItemClassName = modSystem.examinees.Select(x => x.ITEMCLASSNAME).FirstOrDefault().ToString();

                this.sShowScoreOnline = modSystem.myConfig.sPaperShowScoreOnline;

                txtLoginID.Enabled = true;
                cmbIsAbsent.SelectedIndex = 0;
                // A single classroom is preselected; with several, the user must pick one or
                // InputChcek rejects the form.
                if (cmbClassroom.Items.Count == 1)
                {
                    cmbClassroom.SelectedIndex = 0;
                }

                // 鍵盤動作
                // KB action
                txtLoginID.Focus();
            }
            else
            {

                modSystem.myLog.WriteLog("frmExaminee.InitContent(): View the Examinee Data.");

                // Tags keep the original values; SetData compares the edited texts against them to
                // build the update-status flags and to decide whether to renumber the seat.
                txtLoginID.Tag = _Examinee.ID;
                txtName.Tag = _Examinee.NAME;
                cmbIsAbsent.Tag = _Examinee.ISABSET;
                cmbSubject.Tag = _Examinee.SUBNAME;
                cmbExamPaperNo.Tag = _Examinee.DIRADD;
                // These two Tags are overwritten by LoadSubjectInfo below with the subject's
                // first-row times, so the enable checks further down use the subject values, not
                // this examinee's.
                txtCourseTime.Tag = _Examinee.COURSETIME.ToString();
                txtSkillTime.Tag = _Examinee.SKILLTIME.ToString();
                chkSkillAutoScore.Tag = _Examinee.SkillAutoScore;
                cmbExamNo.Tag = _Examinee.EXAMNO;
                txtBGNTime.Tag = _Examinee.BGNTIME;
                txtENDTime.Tag = _Examinee.ENDTIME;
                cmbClassroom.Tag = _Examinee.CLASSROOMNAME;
                _ExamDate = _Examinee.EXAMDATE;

                // 資料值寫入
                //Write the Data value.
                txtLoginID.Text = _Examinee.ID;
                txtLoginID.Enabled = false;
                txtName.Text=_Examinee.NAME;

                // ISABSET "1" selects index 1; anything else, including null, selects index 0.
                if (_Examinee.ISABSET == "1")
                {
                    cmbIsAbsent.SelectedIndex = 1;
                }
                else
                {
                    cmbIsAbsent.SelectedIndex = 0;
                }

                cmbSubject.Text = _Examinee.SUBNAME;
                // LoadSubjectInfo must run before the paper, exam-number and time texts are set,
                // because it clears and refills those lists and blanks the time boxes.
                LoadSubjectInfo(_Examinee.SUBNAME);
                cmbExamPaperNo.Text = _Examinee.DIRADD.Substring(_Examinee.DIRADD.LastIndexOf(@"\") + 1).Trim();

                txtCourseTime.Text = _Examinee.COURSETIME.ToString();
                txtSkillTime.Text = _Examinee.SKILLTIME.ToString();
                chkSkillAutoScore.Checked = _Examinee.SkillAutoScore;
                // A box whose subject time is 0 is disabled and greyed; SetData still reads and
                // saves its value.
                if (Convert.ToInt32(txtCourseTime.Tag) > 0)
                {
                    txtCourseTime.Enabled = true;
                    txtCourseTime.BackColor = Color.White;
                }
                else
                {
                    txtCourseTime.Enabled = false;
                    txtCourseTime.BackColor = Color.LightGray;
                }
                if (Convert.ToInt32(txtSkillTime.Tag) > 0)
                {
                    txtSkillTime.Enabled = true;
                    txtSkillTime.BackColor = Color.White;
                }
                else
                {
                    txtSkillTime.Enabled = false;
                    txtSkillTime.BackColor = Color.LightGray;
                }

                chkSkillAutoScore.Enabled = false;
                string sItemClassNo = modSystem.GetConfigSection(_Examinee.ITEMCLASSNAME);
                string sSubjectNo = _Examinee.SubjectNo;
                // The paper code is the first three characters of the last path segment; a segment
                // shorter than three characters makes Substring throw.
                string sPaperNo = _Examinee.DIRADD.Substring(_Examinee.DIRADD.LastIndexOf(@"\") + 1).Substring(0, 3);
                this.sShowScoreOnline = modSystem.myConfig.sPaperShowScoreOnline;
                // Auto-scoring is offered when the paper code appears as |code| in the
                // show-score-online list, which also swaps the checkbox text, or when a
                // SkillScoreConfig entry matches item class, subject and paper ignoring case;
                // otherwise the box stays disabled.
                if ((this.sShowScoreOnline != "") && (this.sShowScoreOnline.Contains("|" + sPaperNo + "|")))
                {
                    chkSkillAutoScore.Text = modSystem.myResource.GetString("FORM_Examinee", "chkSkillAutoScore3");
                    chkSkillAutoScore.Enabled = true;
                }
                else if (modSystem.myConfig.SkillScoreConfig.Where(x => x.ItemClassNo == sItemClassNo && x.SubjectNo.ToUpper() == sSubjectNo.ToUpper() && x.PaperNo.ToUpper() == sPaperNo.ToUpper()).FirstOrDefault() != null)
                {
                    chkSkillAutoScore.Enabled = true;
                }

                cmbExamNo.Text = _Examinee.EXAMNO;
                txtBGNTime.Text = _Examinee.BGNTIME;
                txtENDTime.Text = _Examinee.ENDTIME;

                cmbClassroom.Text = _Examinee.CLASSROOMNAME;
            }

            //衝堂或作業中的考生資料改為唯讀。
            //The Data should be Read-Only by examinee Click or Editing.
            if (_Examinee != null && _Examinee.ISABSET == "1")
            {
                // Only an existing examinee with ISABSET "1" locks the form: the whole input panel
                // and OK are disabled, leaving Cancel.
                modSystem.myLog.WriteLog("frmExaminee.InitContent(): Examinee Data is readonly.");

                panel2.Enabled = false;
                btnOK.Enabled = false;
            }
        }

        /// <summary>
        /// Checks required fields in a fixed order and shows only the first failing message;
        /// returns true when all checks pass.
        /// </summary>
        private bool InputChcek()
        {
            bool bRet = false;
            string sMsgCmd = "";

            if ((txtLoginID.Text ?? "").Trim() == "")
            {
                sMsgCmd = "MSG_IDIsEmpty";
            }
            else if ((txtName.Text ?? "").Trim() == "")
            {
                sMsgCmd = "MSG_NameIsEmpty";
            }
            else if (cmbSubject.SelectedIndex == -1)
            {
                sMsgCmd = "MSG_SubjectIsEmpty";
            }
            else if (cmbExamPaperNo.SelectedIndex == -1)
            {
                sMsgCmd = "MSG_ExamPaperIsEmpty";
            }
            else if (cmbExamNo.SelectedIndex == -1)
            {
                sMsgCmd = "MSG_ExamNoIsEmpty";
            }
            else if ((txtBGNTime.Text ?? "").Trim() == "")
            {
                sMsgCmd = "MSG_BGNTimeIsEmpty";
            }
            else if ((txtENDTime.Text ?? "").Trim() == "")
            {
                sMsgCmd = "MSG_ENDTimeIsEmpty";
            }
            else if (cmbClassroom.SelectedIndex == -1)
            {
                sMsgCmd = "MSG_ClassroomIsEmpty";
            }
            else if (txtBGNTime.Text.CompareTo(txtENDTime.Text) > 0)
            {
                // Times are compared as strings; with four-digit HHmm values lexical order matches
                // time order, so begin 1300 with end 0900 fails while equal times pass.
                sMsgCmd = "MSG_BGNTimeError";
            }
            else if (_Examinee == null)  //add new examinee
            {
                //Check Duplicate Examinee
                if (modSystem.examinees.Where(x => x.ID.ToUpper() == txtLoginID.Text.ToUpper() && x.EXAMNO == cmbExamNo.Text && x.SUBNAME == cmbSubject.Text).ToList().Count() > 0)
                {
                    // In add mode, a row with the same ID ignoring case, the same exam number and
                    // the same subject counts as a duplicate; edits skip this check.
                    sMsgCmd = "MSG_ExamDataDuplicate";
                }
            }

            if (sMsgCmd != "")
            {
                MessageBox.Show(modSystem.myResource.GetString("FORM_Examinee", sMsgCmd), modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            else
            {
                bRet = true;
            }

            return bRet;
        }

        /// <summary>
        /// Builds a new Examinee from the form rather than changing _Examinee. Fields not on the
        /// form are copied from existing rows matched by exam number and subject, by paper path,
        /// and by classroom.
        /// </summary>
        private Examinee SetData()
        {
            Examinee thisExaminee = null;
            string sUpdateStatus = "";

            thisExaminee = new Examinee();

            if (_Examinee == null) //add new examinee
            {
                // Added records get UPDATESTATUS 10000, whose leading 1 marks a new record.
                sUpdateStatus = "10000";
                thisExaminee.ID = txtLoginID.Text.Trim();
            }
            else
            {
                string sStatus = modSystem.examinees
                                    .Where(x => x.ID.ToUpper() == txtLoginID.Text.ToUpper() && x.EXAMNO == cmbExamNo.Text && x.SUBNAME == cmbSubject.Text)
                                    .Select(x => x.UPDATESTATUS).FirstOrDefault();

                // If the stored row for this ID, exam number and subject has a status starting
                // with 1, the record keeps the new-record code 10000 instead of getting change
                // flags.
                if (sStatus != null && sStatus.Trim() != "" && sStatus.Substring(0, 1) == "1") //Add New Examinee
                {
                    sUpdateStatus = "10000";
                }
                else
                {
                    // Otherwise the code is 0 followed by four flags, 1 meaning changed: ID, name,
                    // exam number or subject, and paper. Example: editing only the name gives
                    // 00100.
                    sUpdateStatus = "0";
                    if (txtLoginID.Text.ToUpper() == ((string)txtLoginID.Tag).ToUpper())
                    {
                        sUpdateStatus += "0";
                    }
                    else
                    {
                        sUpdateStatus += "1";
                    }
                    if (txtName.Text.ToUpper() == ((string)txtName.Tag).ToUpper())
                    {
                        sUpdateStatus += "0";
                    }
                    else
                    {
                        sUpdateStatus += "1";
                    }
                    if (cmbExamNo.Text == (string)cmbExamNo.Tag && cmbSubject.Text == (string)cmbSubject.Tag)
                    {
                        sUpdateStatus += "0";
                    }
                    else
                    {
                        sUpdateStatus += "1";
                    }
                    // The paper counts as unchanged when the original full path contains the
                    // selected segment text.
                    if (((string)cmbExamPaperNo.Tag).Contains(cmbExamPaperNo.Text))
                    {
                        sUpdateStatus += "0";
                    }
                    else
                    {
                        sUpdateStatus += "1";
                    }
                }

                thisExaminee.ID = _Examinee.ID;
            }

            // A code with no flag set, 00000, parses to 0 and is stored as an empty string; 10000
            // and any flagged code are kept.
            if (Convert.ToInt32(sUpdateStatus) == 0)
            {
                sUpdateStatus = "";
            }
            thisExaminee.UPDATESTATUS = sUpdateStatus;

            thisExaminee.NAME = txtName.Text.Trim();
            if (cmbIsAbsent.SelectedIndex == 1)
            {
                thisExaminee.ISABSET = "1";
            }
            else
            {
                thisExaminee.ISABSET = "0";
            }
            thisExaminee.SUBNAME = cmbSubject.Text;
            thisExaminee.EXAMNO = cmbExamNo.Text;
            thisExaminee.SkillAutoScore = chkSkillAutoScore.Checked;
            thisExaminee.BGNTIME = txtBGNTime.Text.Trim();
            thisExaminee.ENDTIME = txtENDTime.Text.Trim();
            // An empty or non-numeric time box makes Convert.ToInt32 throw; btnOK_Click catches it
            // and shows the message without saving.
            thisExaminee.COURSETIME = Convert.ToInt32(txtCourseTime.Text);
            thisExaminee.SKILLTIME = Convert.ToInt32(txtSkillTime.Text);
            thisExaminee.CLASSROOMNAME = cmbClassroom.Text;

            //---======================---
            //由原有的資料複製
            //Copy Old SysData
            var OldRow = modSystem.examinees.Where(x => x.EXAMNO == thisExaminee.EXAMNO && x.SUBNAME == thisExaminee.SUBNAME).FirstOrDefault();

            // OldRow is the first examinee with the same exam number and subject; if none exists
            // these reads throw and btnOK_Click's catch stops the save.
            thisExaminee.EXAMPLCNO = OldRow.EXAMPLCNO;
            thisExaminee.EXAMPLCNAME = OldRow.EXAMPLCNAME;
            thisExaminee.ITEMNO = OldRow.ITEMNO;
            thisExaminee.ITEMNAME = OldRow.ITEMNAME;
            thisExaminee.ITEMCLASSNAME = OldRow.ITEMCLASSNAME;
            thisExaminee.SubjectNo = OldRow.SubjectNo;
            thisExaminee.SUBJECTNAME = OldRow.SUBJECTNAME;
            thisExaminee.APNAME = OldRow.APNAME;
            thisExaminee.EXAMCLASSNAME = OldRow.EXAMCLASSNAME;
            thisExaminee.CARDID = OldRow.CARDID;
            thisExaminee.CARDPASS = OldRow.CARDPASS;
            thisExaminee.CLASSNAME = string.Empty;
            // Blank or null remarks become a single space; other remarks are trimmed.
            thisExaminee.REMARK1 = OldRow.REMARK1 == null || OldRow.REMARK1.Trim() == "" ? " " : (OldRow.REMARK1 ?? "").Trim();
            thisExaminee.REMARK2 = OldRow.REMARK2 == null || OldRow.REMARK2.Trim() == "" ? " " : (OldRow.REMARK2 ?? "").Trim();
            thisExaminee.REMARK3 = OldRow.REMARK3 == null || OldRow.REMARK3.Trim() == "" ? " " : (OldRow.REMARK3 ?? "").Trim();
            thisExaminee.REMARK4 = OldRow.REMARK4 == null || OldRow.REMARK4.Trim() == "" ? " " : (OldRow.REMARK4 ?? "").Trim();
            thisExaminee.REMARK5 = OldRow.REMARK5 == null || OldRow.REMARK5.Trim() == "" ? " " : (OldRow.REMARK5 ?? "").Trim();
            thisExaminee.REMARK6 = OldRow.REMARK6 == null || OldRow.REMARK6.Trim() == "" ? " " : (OldRow.REMARK6 ?? "").Trim();
            thisExaminee.REMARK7 = OldRow.REMARK7 == null || OldRow.REMARK7.Trim() == "" ? " " : (OldRow.REMARK7 ?? "").Trim();
            thisExaminee.REMARK8 = OldRow.REMARK8 == null || OldRow.REMARK8.Trim() == "" ? " " : (OldRow.REMARK8 ?? "").Trim();
            thisExaminee.REMARK9 = OldRow.REMARK9 == null || OldRow.REMARK9.Trim() == "" ? " " : (OldRow.REMARK9 ?? "").Trim();
            thisExaminee.AutoScore = OldRow.AutoScore;
            thisExaminee.SOURCEDATA = OldRow.SOURCEDATA;
            thisExaminee.CEntryName = OldRow.CEntryName;
            thisExaminee.PASSWORD = OldRow.PASSWORD;


            //同一天考試
            //Exam/Test One Day
            thisExaminee.EXAMDATE = _ExamDate;

            //SUBNAME有可能多個試卷，因此應優先使用 Paper Path 來找相關的資料
            var PaperRow = modSystem.examinees.Where(x => x.DIRADD.Contains(cmbExamPaperNo.Text)).FirstOrDefault();
            // PaperRow is the first row whose path contains the selected paper text; its
            // paper-specific fields are used in place of the subject row's.
            thisExaminee.DIRADD = PaperRow.DIRADD;
            thisExaminee.FileRouteAdd = PaperRow.FileRouteAdd;
            thisExaminee.MODEL = PaperRow.MODEL;
            thisExaminee.COURSENUM = PaperRow.COURSENUM;
            thisExaminee.SKILLNUM = PaperRow.SKILLNUM;
            thisExaminee.COURSEDIS = PaperRow.COURSEDIS;
            thisExaminee.SKILLDIS = PaperRow.SKILLDIS;


            //CLASSROOM
            //Exam/Test Table
            string sClassroomNo = modSystem.examinees.Where(x => x.CLASSROOMNAME == thisExaminee.CLASSROOMNAME).Select(x => x.CLASSROOMNO).FirstOrDefault();
            // The classroom number comes from any row with the same classroom name, or is empty if
            // there is none.
            thisExaminee.CLASSROOMNO = sClassroomNo ?? "";

            //SeatNO - Table Order Number
            if (_Examinee == null || cmbClassroom.Text != (string)cmbClassroom.Tag)
            {
                // A new examinee, or one moved to another classroom, gets the highest seat number
                // among rows with the same classroom and begin time plus one; with no such rows
                // FirstOrDefault gives 0, so seat 1. Otherwise the old seat is kept.
                int iMaxSeatNo = modSystem.examinees.Where(x => x.CLASSROOMNAME == thisExaminee.CLASSROOMNAME && x.BGNTIME == thisExaminee.BGNTIME)
                                                    .OrderByDescending(x => x.SEATNO).Select(x => x.SEATNO).FirstOrDefault();
                thisExaminee.SEATNO = iMaxSeatNo + 1;
            }
            else
            {
                thisExaminee.SEATNO = _Examinee.SEATNO;
            }

            return thisExaminee;
        }

        /// <summary>
        /// Assigns _Examinee before SetUILanguage because the OK button text depends on it;
        /// InitContent waits until Load.
        /// </summary>
        public frmExaminee(Examinee ThisExaminee)
        {
            InitializeComponent();

            _Examinee = ThisExaminee;
            SetUILanguage();
        }

        private void frmExaminee_Load(object sender, EventArgs e)
        {
            // Setting both maximum and minimum to the current size stops the dialog from being
            // resized.
            this.MaximumSize = Size;
            this.MinimumSize = Size;

            modSystem.myLog.WriteLog("frmExaminee_Load()");
            try
            {
                // Failures in InitContent are logged and shown, and the form still opens with
                // whatever was filled in.
                InitContent();
            }
            catch (Exception ex)
            {
                modSystem.myLog.WriteLog("frmExaminee.InitContent()：" + ex.Message);
                MessageBox.Show(ex.Message, modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            // Localized texts change the widths of the auto-sized labels, so each label is moved
            // to end one pixel left of its input.
            labExamineeDesc2.Left = txtLoginID.Left - labExamineeDesc2.Width - 1;
            labExamineeDesc3.Left = txtName.Left - labExamineeDesc3.Width - 1;
            labExamineeDesc4.Left = cmbIsAbsent.Left - labExamineeDesc4.Width - 1;
            labExamineeDesc5.Left = cmbSubject.Left - labExamineeDesc5.Width - 1;
            labExamineeDesc6.Left = cmbExamPaperNo.Left - labExamineeDesc6.Width - 1;
            labExamineeDesc7.Left = cmbExamNo.Left - labExamineeDesc7.Width - 1;
            labExamineeDesc8.Left = txtBGNTime.Left  - labExamineeDesc8.Width - 1;
            labExamineeDesc9.Left = txtCourseTime.Left  - labExamineeDesc9.Width - 1;
            labExamineeDesc10.Left= cmbClassroom.Left  - labExamineeDesc10.Width - 1;

        
        }

        /// <summary>
        /// Resets the inputs after a successful add so the next examinee can be entered; the
        /// dropdown item lists and the time Tags are kept.
        /// </summary>
        private void ClearUI()
        {
            txtLoginID.Text = "";
            txtName.Text = "";
            cmbIsAbsent.SelectedIndex = 0;
            cmbSubject.SelectedIndex = -1;
            cmbExamPaperNo.SelectedIndex = -1;
            chkSkillAutoScore.Checked = false;
            chkSkillAutoScore.Enabled = false;
            cmbExamNo.SelectedIndex = -1;
            txtCourseTime.Text = "";
            txtSkillTime.Text = "";
            txtBGNTime.Text = "";
            txtENDTime.Text = "";
            cmbClassroom.SelectedIndex = -1;
        }

        /// <summary>
        /// Clears the dependent fields, reloads the paper and exam lists for the chosen subject,
        /// and recomputes the auto-score and time-box states.
        /// </summary>
        private void cmbSubject_SelectionChangeCommitted(object sender, EventArgs e)
        {
            cmbExamPaperNo.Items.Clear();
            cmbExamNo.Items.Clear();
            chkSkillAutoScore.Checked = false;
            txtCourseTime.Text = "";
            txtSkillTime.Text = "";
            txtBGNTime.Text = "";
            txtENDTime.Text = "";

            string sSUBNAME = cmbSubject.Text ?? "";
            if (sSUBNAME == "")
            {
                // With no subject text nothing is loaded, and the paper and exam lists stay empty.
                return;
            }

            try
            {
                LoadSubjectInfo(cmbSubject.Text);
            }
            catch (Exception ex)
            {
                modSystem.myLog.WriteLog("frmExaminee.cmbSubject_SelectionChangeCommitted() in LoadSubjectInfo：" + ex.Message);
                MessageBox.Show(ex.Message, modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            chkSkillAutoScore.Text = modSystem.myResource.GetString("FORM_Examinee", "chkSkillAutoScore1");
            chkSkillAutoScore.Enabled = false;
            // Config values come from the subject's first examinee row, so the paper code here is
            // taken from that row's path, not from the paper the user picks later.
            string sItemClassNo = modSystem.GetConfigSection(modSystem.examinees.Where(x => x.SUBNAME == sSUBNAME).Select(x => x.ITEMCLASSNAME).FirstOrDefault());
            string sSubjectNo = modSystem.examinees.Where(x => x.SUBNAME == sSUBNAME).Select(x => x.SubjectNo).FirstOrDefault();
            string sDirAdd = modSystem.examinees.Where(x => x.SUBNAME == sSUBNAME).Select(x => x.DIRADD).FirstOrDefault();
            // A final segment starting with A12 gives the code A12, which is then looked for as
            // |A12| in the online list.
            string sPaperNo = sDirAdd.Substring(sDirAdd.LastIndexOf(@"\") + 1).Substring(0, 3);
            if ((this.sShowScoreOnline != "") && (this.sShowScoreOnline.Contains("|" + sPaperNo + "|")))
            {
                chkSkillAutoScore.Text = modSystem.myResource.GetString("FORM_Examinee", "chkSkillAutoScore3");
                chkSkillAutoScore.Enabled = true;
            }
            else if (modSystem.myConfig.SkillScoreConfig.Where(x => x.ItemClassNo == sItemClassNo && x.SubjectNo.ToUpper() == sSubjectNo.ToUpper() && x.PaperNo.ToUpper() == sPaperNo.ToUpper()).FirstOrDefault() != null)
            {
                chkSkillAutoScore.Enabled = true;
            }

            // The box is only ever ticked here, from the subject's first row; it was cleared at
            // the top of this handler.
            bool bSkillAutoScore = modSystem.examinees.Where(x => x.SUBNAME == sSUBNAME).Select(x => x.SkillAutoScore).FirstOrDefault();
            if (bSkillAutoScore)
            {
                chkSkillAutoScore.Checked = bSkillAutoScore;
            }

            // Uses the Tags set by LoadSubjectInfo; if that call failed, the Tags keep their
            // earlier values.
            if (Convert.ToInt32(txtCourseTime.Tag) > 0)
            {
                txtCourseTime.Enabled = true;
                txtCourseTime.BackColor = Color.White;
            }
            else
            {
                txtCourseTime.Enabled = false;
                txtCourseTime.BackColor = Color.LightGray;
            }
            if (Convert.ToInt32(txtSkillTime.Tag) > 0)
            {
                txtSkillTime.Enabled = true;
                txtSkillTime.BackColor = Color.White;
            }
            else
            {
                txtSkillTime.Enabled = false;
                txtSkillTime.BackColor = Color.LightGray;
            }
        }

        /// <summary>
        /// Fills the times from the row with the earliest begin time for this subject and exam
        /// number; if there is none, the boxes keep their values.
        /// </summary>
        private void cmbExamNo_SelectionChangeCommitted(object sender, EventArgs e)
        {
            var item = modSystem.examinees.Where(x => x.SUBNAME == cmbSubject.Text && x.EXAMNO == cmbExamNo.Text).OrderBy(x => x.BGNTIME).FirstOrDefault();
            if (item != null)
            {
                txtBGNTime.Text = item.BGNTIME;
                txtENDTime.Text = item.ENDTIME;
                txtCourseTime.Text = item.COURSETIME.ToString();
                txtSkillTime.Text = item.SKILLTIME.ToString();
            }

            // Same rule as on subject change: the box is ticked when the subject's first row has
            // auto-score on, and never cleared here.
            bool bSkillAutoScore = modSystem.examinees.Where(x => x.SUBNAME == cmbSubject.Text).Select(x => x.SkillAutoScore).FirstOrDefault();
            if (bSkillAutoScore)
            {
                chkSkillAutoScore.Checked = bSkillAutoScore;
            }
        }

        /// <summary>
        /// Shared Leave handler for both login-time boxes: checks for four-digit HHmm input, then
        /// warns about overlapping sessions for this ID. It only warns; the text stays as typed and
        /// InputChcek decides later.
        /// </summary>
        private void txtExamTime_Leave(object sender, EventArgs e)
        {
            TextBox txtThis = (TextBox)sender;

            try
            {
                // _ExamDate must have at least eight characters; a shorter value throws, and the
                // outer handler reports it.
                string sExamDate = _ExamDate.Substring(0, 4) + "/" + _ExamDate.Substring(4, 2) + "/" + _ExamDate.Substring(6, 2);

                if (txtThis.Text.Trim() == "" || txtThis.Text.Length != 4)
                {
                    MessageBox.Show(modSystem.myResource.GetString("FORM_Examinee", "MSG_ErrorTimeFormat"), modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }

                // 0830 becomes 08:30 and is parsed together with the exam date; 2460 or 12ab fail
                // to parse and show the format message.
                string sTime = txtThis.Text.Substring(0, 2) + ":" + txtThis.Text.Substring(2, 2);

                DateTime dResult;
                if (!DateTime.TryParse(sExamDate + " " + sTime, out dResult)) //檢查格式是否正確
                {
                    MessageBox.Show(modSystem.myResource.GetString("FORM_Examinee", "MSG_ErrorTimeFormat"), modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }

                //檢查衝堂
                try
                {
                    // Collects this ID's rows whose begin time lies within the entered begin and
                    // end times, both ends inclusive, using string comparison.
                    List<string> list = modSystem.examinees
                                        .Where(x => x.ID.ToUpper() == txtLoginID.Text.ToUpper()
                                                && x.BGNTIME.CompareTo(txtBGNTime.Text) >= 0 && x.BGNTIME.CompareTo(txtENDTime.Text) <= 0)
                                        .Select(x => x.BGNTIME + "~" + x.ENDTIME + " " + x.SUBNAME).ToList();

                    // The warning listing those sessions appears only when more than two rows
                    // match.
                    if (list != null && list.Count() > 2)
                    {
                        string sTmp = "";
                        foreach (string s in list)
                        {
                            sTmp += s + System.Environment.NewLine;
                        }

                        MessageBox.Show(string.Format(modSystem.myResource.GetString("FORM_Examinee", "MSG_ExamTimeConflict"), sTmp), modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                }
                catch (Exception exs)
                {
                    modSystem.myLog.WriteLog("frmExaminee.txtExamTime_Leave() Check if ExamTime is Conflict：" + exs.Message);
                    MessageBox.Show(exs.Message, modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
            }
            catch (Exception ex)
            {
                modSystem.myLog.WriteLog("frmExaminee.txtExamTime_Leave()：" + ex.Message);
                MessageBox.Show(ex.Message, modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Shared Leave handler for the course and skill time boxes; each box's Tag holds its
        /// subject time.
        /// </summary>
        private void txtSubjectExamTime_Leave(object sender, EventArgs e)
        {
            //當輸入測驗時間小於最小值或大於最大值時，跳出提示訊息，
            //並將UI上考試時間改為最小值或最大值。

            const int iDef_MinExamTime = 10;
            const int iDef_MaxExamTime = 240;

            TextBox txtThis = (TextBox)sender;

            try
            {
                // Get the Minimum Time
                int iTmp = Convert.ToInt32(txtThis.Tag);
                // The minimum is the larger of the Tag value and 10: a Tag of 5 gives 10, a Tag of
                // 30 gives 30.
                if (iTmp < iDef_MinExamTime)
                {
                    iTmp = iDef_MinExamTime;
                }

                // Values below the minimum are raised to it and values above 240 lowered to 240,
                // with focus sent back to the box; empty or non-numeric text throws and is only
                // reported.
                if (Convert.ToInt32(txtThis.Text) < iTmp)
                {
                    MessageBox.Show(string.Format(modSystem.myResource.GetString("FORM_Examinee", "MSG_ExamTimeMin"), iTmp.ToString()), modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    txtThis.Text = iTmp.ToString();
                    txtThis.Focus();
                }
                else if (Convert.ToInt32(txtThis.Text) > iDef_MaxExamTime)
                {
                    MessageBox.Show(string.Format(modSystem.myResource.GetString("FORM_Examinee", "MSG_ExamTimeMax"), iDef_MaxExamTime.ToString()), modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    txtThis.Text = iDef_MaxExamTime.ToString();
                    txtThis.Focus();
                }
            }
            catch (Exception ex)
            {
                modSystem.myLog.WriteLog("frmExaminee.txtSubjectExamTime_Leave()：" + ex.Message);
                MessageBox.Show(ex.Message, modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Validates, builds the record, then adds or updates it; any failure shows a message and
        /// leaves the form open.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            if (!InputChcek())
            {
                return;
            }

            Examinee myExaminee = null;

            try
            {
                modSystem.myLog.WriteLog("frmExaminee.btnOK_Click(): Set ExamineeData.");

                myExaminee = SetData();
            }
            catch (Exception ex)
            {
                modSystem.myLog.WriteLog("frmExaminee.SetData()：" + ex.Message);
                MessageBox.Show(ex.Message, modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }

            if (_Examinee == null)  //add new examinee
            {
                try
                {
                    // The record is saved first and appended to modSystem.examinees only if the
                    // save succeeds, so later duplicate checks and lookups see it; in add mode the
                    // form stays open for the next entry.
                    DBFunctions.AddExaminee(myExaminee);
                    modSystem.examinees = modSystem.examinees.Concat(new List<Examinee> { myExaminee });

                    ClearUI();

                    modSystem.myLog.WriteLog("frmExaminee.btnOK_Click(): AddExaminee done.");
                }
                catch (Exception ex)
                {
                    modSystem.myLog.WriteLog("frmExaminee.AddExaminee：" + ex.Message);
                    MessageBox.Show(string.Format(modSystem.myResource.GetString("FORM_Examinee", "MSG_InsertError"), ex.Message), modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                finally
                {
                    txtLoginID.Focus();
                }
            }
            else //Update examinee
            {
                try
                {
                    // UpdateExaminee receives the original record first and the rebuilt one
                    // second; on success the dialog closes with DialogResult.OK.
                    DBFunctions.UpdateExaminee(new List<Examinee> { _Examinee, myExaminee });

                    modSystem.myLog.WriteLog("frmExaminee.btnOK_Click(): UpdateExaminee done.");

                    MessageBox.Show(modSystem.myResource.GetString("FORM_Examinee", "MSG_UpdateOK"), modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information);

                    DialogResult = DialogResult.OK;
                    Close();
                }
                catch (Exception ex)
                {
                    modSystem.myLog.WriteLog("frmExaminee.AddExaminee：" + ex.Message);
                    MessageBox.Show(string.Format(modSystem.myResource.GetString("FORM_Examinee", "MSG_UpdateError"), ex.Message), modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    txtName.Focus();
                }
            }
        }
    }
}
