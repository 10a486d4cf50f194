/*
 * Builds the post-exam report dialog and writes the chosen report to an Excel workbook, then opens
 * it. On load it reads every examinee once into _examinees, fills the report list, the begin/end
 * time lists and the classroom (or exam-paper) checklist, and every later filter queries that
 * in-memory set. Changing the report or either time reloads the checklist, and its first row
 * toggles all others. Export collects the checked rows, picks a file path and style, and runs one
 * of Report1–Report4 on a worker task, which adds one sheet per group and reports progress back to
 * the status bar.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;

using ObraBex;
using ObraBex.Model;
using CalreNia;
using MileVik;

namespace ValdaLor {
    public partial class frmReport : baseForm {
        /// <summary>
        /// In-memory examinee set, loaded once in frmReport_Load; all list filling and all four
        /// reports query it with LINQ, so the database is read only for per-examinee score details.
        /// </summary>
        private IEnumerable<Examinee> _examinees = null;

        /// <summary>
        /// SetUILanguage runs after InitializeComponent so the resource strings replace the texts
        /// the designer assigned.
        /// </summary>
        public frmReport() {
            InitializeComponent();

            SetUILanguage();
        }

        /// <summary>
        /// Setting both MaximumSize and MinimumSize to the current size stops the user from
        /// resizing the form.
        /// </summary>
        private void frmReport_Load(object sender, EventArgs e) {
            this.MaximumSize = this.Size;
            this.MinimumSize = this.Size;

            modSystem.myLog.WriteLog("frmReport_Load()");

            // Loading and InitContent share one try block, so a failure in either is logged and
            // shown as a warning, and the form stays open with whatever was filled so far.
            try {
                _examinees = DBFunctions.GetExaminees(modSystem.myConfig.mTestVersion);

                InitContent();
            }
            catch (Exception err) {
                modSystem.myLog.WriteLog("x frmReport_Load() in InitContent：" + err.Message);

                MessageBox.Show(err.Message, modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Applies localized texts for the form, labels, buttons and the tooltips of the three
        /// style buttons, all read from the "FORM_Report" resource section.
        /// </summary>
        private void SetUILanguage() {
            this.Text = modSystem.myResource.GetString("FORM_Report", "FRM_Text");
            labReport.Text = modSystem.myResource.GetString("FORM_Report", "LAB_ReportName");
            labExamTime.Text = modSystem.myResource.GetString("FORM_Report", "LAB_ExamTime");
            labClassroom.Text = modSystem.myResource.GetString("FORM_Report", "LAB_Classroom");
            labExportType.Text = modSystem.myResource.GetString("FORM_Report", "LAB_ExportType");
            btnExportExcel.Text = modSystem.myResource.GetString("FORM_Report", "btnExportExcel");
            btnCancel.Text = modSystem.myResource.GetString("FORM_Report", "btnCancel");

            toolTip1.SetToolTip(btnGeneral, modSystem.myResource.GetString("FORM_Report", "TIP_btnGeneral"));
            toolTip1.SetToolTip(btnCross, modSystem.myResource.GetString("FORM_Report", "TIP_btnCross"));
            toolTip1.SetToolTip(btnMark, modSystem.myResource.GetString("FORM_Report", "TIP_btnMark"));
        }

        /// <summary>
        /// Fills the controls in a fixed order: report names, then time lists, then the checklist,
        /// then the default style button; the later steps read the selections the earlier steps
        /// set.
        /// </summary>
        private void InitContent() {
            lstReport.Items.Clear();
            lstReport.Items.Add(modSystem.myResource.GetString("FORM_Report", "LST_ReportName1"));
            lstReport.Items.Add(modSystem.myResource.GetString("FORM_Report", "LST_ReportName2"));
            lstReport.Items.Add(modSystem.myResource.GetString("FORM_Report", "LST_ReportName3"));
            lstReport.Items.Add(modSystem.myResource.GetString("FORM_Report", "LST_ReportName4"));
            // This raises lstReport_SelectedIndexChanged before the time lists are filled; because
            // labClassroom already holds the classroom label from SetUILanguage, the handler does
            // not reload anything here.
            lstReport.SelectedIndex = 0;

            // Distinct times sorted as strings; the begin list defaults to the earliest and the
            // end list to the latest, so the initial window spans every session.
            foreach (string s in _examinees.Select(x => x.BGNTIME).Distinct().OrderBy(x => x).ToList()) {
                cmbBGNTIME.Items.Add(s);
            }
            foreach (string s in _examinees.Select(x => x.ENDTIME).Distinct().OrderBy(x => x).ToList()) {
                cmbENDTIME.Items.Add(s);
            }

            // With no examinees both lists are empty and setting index 0 throws, which
            // frmReport_Load catches and shows.
            cmbBGNTIME.SelectedIndex = 0;
            cmbENDTIME.SelectedIndex = cmbENDTIME.Items.Count - 1;

            // Loaded explicitly because SelectionChangeCommitted is raised only by user selection,
            // not by setting SelectedIndex in code.
            LoadClassRoom(cmbBGNTIME.Text, cmbENDTIME.Text);

            // Routes through Button_Click so all three style buttons get a bool Tag;
            // btnExportExcel_Click later casts btnCross.Tag and btnMark.Tag to bool.
            btnGeneral.PerformClick();
        }

        //載入考場資料
        private void LoadClassRoom(string sBGNTime, string sENDTime) {
            // Keeps the classrooms of examinees whose session lies inside the window: BGNTIME at
            // or after sBGNTime and ENDTIME at or before sENDTime. The comparison is string
            // ordering, so it matches time order only for equal-width strings, e.g. "09:00" before
            // "10:00", while "9:00" would sort after "10:00".
            try {
                List<string> ExamListsClassRoom = (from x in _examinees
                                                   where x.BGNTIME.CompareTo(sBGNTime) >= 0 && x.ENDTIME.CompareTo(sENDTime) <= 0
                                                   select x.CLASSROOMNAME).Distinct().OrderBy(x => x).ToList();
                if (ExamListsClassRoom != null) {
                    lstClassRoom.Items.Clear();
                    // Row 0 is always the select-all row, added checked; the real entries start at
                    // index 1, and both lstClassRoom_ItemCheck and btnExportExcel_Click skip row 0
                    // on that basis.
                    lstClassRoom.Items.Add(modSystem.myResource.GetString("FORM_Report", "LST_SelectAll"));
                    // This SetItemChecked raises lstClassRoom_ItemCheck for index 0 while it is
                    // the only row, so the select-all loop there runs over no items.
                    lstClassRoom.SetItemChecked((lstClassRoom.Items.Count - 1), true);

                    foreach (string arrExamine in ExamListsClassRoom) {
                        lstClassRoom.Items.Add(arrExamine);
                        lstClassRoom.SetItemChecked((lstClassRoom.Items.Count - 1), true);
                    }
                }
            }
            catch (Exception x) {
                MessageBox.Show("Load ClassRoom : " + x.Message);
                modSystem.myLog.WriteLog("x frmReport.LoadClassRoom() : " + x.Message);
            }
        }

        /// <summary>
        /// Same checklist layout as LoadClassRoom, but lists exam papers of examinees in the window
        /// whose MODEL starts with "2" and whose SkillAutoScore is false; Report4 reads these names
        /// back from the checked rows.
        /// </summary>
        private void LoadExamPaper(string sBGNTime, string sENDTime) {
            try {
                string ExamPaperName = "";
                List<string> ExamPaperPath = (from x in _examinees
                                              where x.BGNTIME.CompareTo(sBGNTime) >= 0 && x.ENDTIME.CompareTo(sENDTime) <= 0 && x.MODEL.StartsWith("2") && x.SkillAutoScore == false
                                              select x.DIRADD).Distinct().OrderBy(x => x).ToList();

                if (ExamPaperPath != null) {
                    lstClassRoom.Items.Clear();
                    lstClassRoom.Items.Add(modSystem.myResource.GetString("FORM_Report", "LST_SelectAll"));
                    lstClassRoom.SetItemChecked((lstClassRoom.Items.Count - 1), true);

                    foreach (string strTemp in ExamPaperPath) {
                        // Keeps the text after the last backslash, e.g. "D:\Papers\X01" gives
                        // "X01"; with no backslash LastIndexOf returns -1, the start becomes 0 and
                        // the whole path is kept.
                        ExamPaperName = strTemp.Substring(strTemp.LastIndexOf("\\") + 1).Trim();
                        lstClassRoom.Items.Add(ExamPaperName);
                        lstClassRoom.SetItemChecked((lstClassRoom.Items.Count - 1), true);
                    }
                }
            }
            catch (Exception x) {
                MessageBox.Show("Load ExamPaper : " + x.Message);
                modSystem.myLog.WriteLog("x frmReport.LoadExamPaper() : " + x.Message);
            }
        }

        /// <summary>
        /// A Tag of true marks the selected style and is drawn with modSystem.ButtonPaintWarning; a
        /// null or false Tag gets the normal modSystem.ButtonPaint.
        /// </summary>
        private void Button_Paint(object sender, PaintEventArgs e) {
            if ((sender as Button).Tag != null && ((bool)(sender as Button).Tag) == true) {
                modSystem.ButtonPaintWarning((Button)sender, e);
            }
            else {
                modSystem.ButtonPaint((Button)sender, e);
            }
        }

        /// <summary>
        /// Clears all three style flags and sets only the clicked button's, so exactly one of
        /// btnGeneral, btnCross and btnMark carries true after any click.
        /// </summary>
        private void Button_Click(object sender, EventArgs e) {
            btnGeneral.Tag = false;
            btnCross.Tag = false;
            btnMark.Tag = false;
            (sender as Button).Tag = true;
            // Refresh forces an immediate repaint so Button_Paint draws each button with its new
            // Tag.
            btnGeneral.Refresh();
            btnCross.Refresh();
            btnMark.Refresh();
        }

        //彎彎彎彎彎彎彎彎彎彎彎彎彎彎彎彎彎彎彎彎彎
        //  事件
        //彎彎彎彎彎彎彎彎彎彎彎彎彎彎彎彎彎彎彎彎彎

        //報表項目
        private void lstReport_SelectedIndexChanged(object sender, EventArgs e) {
            // Index 3 is the fourth report name added in InitContent; it switches the checklist
            // from classrooms to exam papers.
            if (lstReport.SelectedIndex == 3) {
                labClassroom.Text = modSystem.myResource.GetString("FORM_Report", "LAB_ExamPaper");
                LoadExamPaper(cmbBGNTIME.Text, cmbENDTIME.Text);
            }
            else {
                // Comparing the label text detects a return from the exam-paper view, so switching
                // among reports 0–2 keeps the user's current classroom checks instead of reloading
                // them.
                if (labClassroom.Text != modSystem.myResource.GetString("FORM_Report", "LAB_Classroom")) {
                    labClassroom.Text = modSystem.myResource.GetString("FORM_Report", "LAB_Classroom");
                    LoadClassRoom(cmbBGNTIME.Text, cmbENDTIME.Text);
                }
            }
        }

        //開始時段選擇時
        private void cmbBGNTIME_SelectionChangeCommitted(object sender, EventArgs e) {
            // Picks the latest ENDTIME among examinees that begin at the chosen time and selects
            // it in the end list, e.g. a 09:00 start with sessions ending 10:00 and 10:30 selects
            // 10:30. FirstOrDefault yields null when no examinee matches, and then the end
            // selection is left alone.
            string sEndDatetime = _examinees.Where(x => x.BGNTIME == cmbBGNTIME.Text).OrderByDescending(x => x.ENDTIME).Select(x => x.ENDTIME).FirstOrDefault();

            if (sEndDatetime != null && sEndDatetime != "")
                cmbENDTIME.SelectedIndex = cmbENDTIME.Items.IndexOf(sEndDatetime);

            // The checklist is rebuilt for the new window in whichever mode lstReport currently
            // shows, which resets all checks to checked.
            if (lstReport.SelectedIndex == 3) {
                LoadExamPaper(cmbBGNTIME.Text, cmbENDTIME.Text);
            }
            else {
                LoadClassRoom(cmbBGNTIME.Text, cmbENDTIME.Text);
            }
        }

        //結束時段選擇時
        private void cmbENDTIME_SelectionChangeCommitted(object sender, EventArgs e) {
            // Same reload as the begin-time handler, without adjusting the other list.
            if (lstReport.SelectedIndex == 3) {
                LoadExamPaper(cmbBGNTIME.Text, cmbENDTIME.Text);
            }
            else {
                LoadClassRoom(cmbBGNTIME.Text, cmbENDTIME.Text);
            }
        }

        //勾選全部電腦教室
        private void lstClassRoom_ItemCheck(object sender, ItemCheckEventArgs e) {
            // ItemCheck is raised before the check state changes, so GetItemChecked still returns
            // the old state and its negation is the state row 0 is about to take; rows 1..n are
            // set to that. Those SetItemChecked calls raise ItemCheck again with indexes above 0,
            // which this test ignores, so there is no recursion.
            if (e.Index == 0) {
                bool bCheckAll = (lstClassRoom.GetItemChecked(e.Index) ? false : true);
                for (int i = 1; i <= (lstClassRoom.Items.Count - 1); i++) {
                    lstClassRoom.SetItemChecked(i, bCheckAll);
                }
            }
        }

        private void btnCancel_Click(object sender, EventArgs e) {
            this.Close();
        }

        /// <summary>
        /// Disables the selection controls, gathers every input on the UI thread, runs the chosen
        /// report on a worker task, then opens the workbook or reports that no sheet was written.
        /// </summary>
        private async void btnExportExcel_Click(object sender, EventArgs e) {
            groupBox1.Enabled = false;

            toolStripStatusLabel1.Text = modSystem.myResource.GetString("FORM_Report", "MSG_Working");
            this.Cursor = Cursors.WaitCursor;

            try {
                // All control values are copied into locals here because the report methods run on
                // a worker thread and receive only these values.
                string sBGNTime = cmbBGNTIME.Text;
                string sENDTime = cmbENDTIME.Text;
                string sClassroomList = "";
                List<string> lstExampaper = new List<string>();

                if (lstReport.SelectedIndex == 3) {
                    // Exam-paper mode passes the checked names as a list; row 0, the select-all
                    // row, is skipped.
                    for (int j = 1; j <= (lstClassRoom.Items.Count - 1); j++) {
                        if (lstClassRoom.GetItemChecked(j)) {
                            lstExampaper.Add(lstClassRoom.Items[j].ToString());
                        }
                    }
                }
                else {
                    sClassroomList = "";
                    for (int j = 1; j <= (lstClassRoom.Items.Count - 1); j++) {
                        if (lstClassRoom.GetItemChecked(j)) {
                            // Builds a pipe-delimited list and then adds a leading pipe, e.g.
                            // checked "R1" and "R2" give "|R1|R2|", so the reports' Contains("|" +
                            // name + "|") matches whole names only and "R1" does not match "R12".
                            // With nothing checked the string stays empty, which the report
                            // filters treat as no classroom restriction.
                            sClassroomList = sClassroomList + lstClassRoom.Items[j].ToString() + "|";
                        }
                    }

                    if (sClassroomList != "")
                        sClassroomList = "|" + sClassroomList;
                }

                // The report's displayed name becomes part of the workbook file name.
                string sReportFileName = lstReport.Items[lstReport.SelectedIndex].ToString();

                // Takes the date and exam-place fields from the first entry of
                // modSystem.examWorkers; First throws on an empty collection, which the outer
                // catch turns into a warning.
                string ExamDate = modSystem.examWorkers.First().ExamDate;
                // Expects at least eight leading digits and inserts hyphens after the fourth and
                // sixth, so "YYYYMMDD" becomes "YYYY-MM-DD"; a shorter value throws and is caught
                // below.
                ExamDate = ExamDate.Substring(0, 4) + "-" + ExamDate.Substring(4, 2) + "-" + ExamDate.Substring(6, 2);
                string ExamPlaceNumber = modSystem.examWorkers.First().EXAMPLCNO;
                string ExamPlaceName = modSystem.examWorkers.First().EXAMPLCNAME;
                // Reports 0–2 are written next to the executable as "<date> <place name>(<report
                // name>).xlsx".
                string sExcelFileName = AppDomain.CurrentDomain.BaseDirectory + ExamDate + " " + modSystem.examWorkers.First().EXAMPLCNAME + "(" + sReportFileName + ").xlsx";

                if (lstReport.SelectedIndex == 3) {
                    // Report 4 writes into the configured export folder instead, with "C:\Export\"
                    // as the default, creating it when absent.
                    string sExportDir = Common.GetExamSetting("ExamMang", "ExportFolder", "C:\\Export\\");
                    if (System.IO.Directory.Exists(sExportDir) == false) {
                        System.IO.Directory.CreateDirectory(sExportDir);
                    }
                    sExcelFileName = sExportDir + ExamDate + " " + modSystem.examWorkers.First().EXAMPLCNAME + "(" + sReportFileName + ").xlsx";
                }

                // Any earlier workbook with the same name is deleted so the new export starts
                // without old sheets; Report1–Report3 then call the exporter once per sheet with
                // this same file name.
                if (System.IO.File.Exists(sExcelFileName)) {
                    System.IO.File.Delete(sExcelFileName);
                }

                // Style code passed to the reports: 0 plain, 1 from btnCross, 2 from btnMark;
                // Button_Click leaves only one Tag true, so at most one of the two assignments
                // runs.
                int mExportType = 0;
                if ((bool)btnCross.Tag)
                    mExportType = 1;
                if ((bool)btnMark.Tag)
                    mExportType = 2;

                toolStripProgressBar1.Value = 0;
                toolStripProgressBar1.Maximum = 100;
                // Progress<T> captures the UI synchronization context here, so the report methods
                // can call Report from the worker task while the bar is updated on the UI thread;
                // values at or above Maximum are clamped to 100.
                var progress = new Progress<int>((percent) => {
                    if (percent < toolStripProgressBar1.Maximum) {
                        toolStripProgressBar1.Value = percent;
                    }
                    else {
                        toolStripProgressBar1.Value = toolStripProgressBar1.Maximum;
                    }
                });

                modSystem.myLog.WriteLog("btnExportExcel_Click()：ready to export (" + sBGNTime + "~" + sENDTime + " " + sClassroomList + ") to " + sExcelFileName);

                int sheets = 0;
                // Each report returns the number of sheets it produced, and that count decides
                // below whether the file is opened.
                switch (lstReport.SelectedIndex) {
                    case 0:
                        sheets = await Task.Run(() => { return Report1(sExcelFileName, mExportType, progress, sBGNTime, sENDTime, sClassroomList); });
                        break;
                    case 1:
                        sheets = await Task.Run(() => { return Report2(sExcelFileName, mExportType, progress, sBGNTime, sENDTime, sClassroomList); });
                        break;
                    case 2:
                        sheets = await Task.Run(() => { return Report3(sExcelFileName, mExportType, progress, sBGNTime, sENDTime, sClassroomList); });
                        break;
                    case 3:
                        // Failures of the exam-paper report are rethrown wrapped in the localized
                        // MSG_Error format, with the original message inserted into it.
                        try {
                            sheets = await Task.Run(() => { return Report4(sExcelFileName, mExportType, progress, sBGNTime, sENDTime, lstExampaper); });
                        }
                        catch (Exception err) {
                            throw new Exception(String.Format(modSystem.myResource.GetString("FORM_Report", "MSG_Error"), err.Message));
                        }
                        break;
                }

                // The cursor and status text are restored on success here and in the catch on
                // failure; groupBox1 is re-enabled after both paths.
                this.Cursor = Cursors.Default;
                toolStripStatusLabel1.Text = "";
                // A positive sheet count starts a process with the start info
                // modSystem.DesktopOpen builds for the workbook; zero shows the no-data message
                // instead.
                if (sheets > 0) {
                    System.Diagnostics.Process excelFile = new System.Diagnostics.Process();
                    excelFile.StartInfo = modSystem.DesktopOpen(sExcelFileName);
                    excelFile.Start();

                    modSystem.myLog.WriteLog("btnExportExcel_Click()：" + sheets.ToString() + " sheets of " + sExcelFileName + ".");
                }
                else {
                    MessageBox.Show(modSystem.myResource.GetString("FORM_Report", "MSG_NoData"), modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            catch (Exception err) {
                this.Cursor = Cursors.Default;
                toolStripStatusLabel1.Text = "";
                modSystem.myLog.WriteLog("x btnExportExcel_Click()：" + err.Message);
                MessageBox.Show(err.Message, modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            groupBox1.Enabled = true;
        }

        //場次成績彙整表
        private int Report1(string ExcelFile, int mExportType, IProgress<int> progress, string sBGNTime, string sENDTime, string sClassroomList) {
            // One sheet per distinct classroom-and-session key "classroom,begin,end" among
            // examinees in the window and in sClassroomList; an empty list string accepts every
            // classroom.
            IEnumerable<string> ExamListsClassRoom = _examinees.Where(x => x.BGNTIME.CompareTo(sBGNTime) >= 0 && x.ENDTIME.CompareTo(sENDTime) <= 0 && (sClassroomList == "" || sClassroomList.Contains("|" + x.CLASSROOMNAME + "|") == true && x.MODEL.StartsWith("4") == false)).Select(x => x.CLASSROOMNAME + "," + x.BGNTIME + "," + x.ENDTIME).Distinct();

            int iPercent = 0;

            // Count enumerates the query once, and the foreach below enumerates it again; the same
            // count is returned as the number of sheets.
            int SheetTotal = ExamListsClassRoom.Count();
            int SheetIndex = 0;
            //測驗成績彙整表
            if (SheetTotal > 0) {
                foreach (string sCondition in ExamListsClassRoom) {
                    SheetIndex++;
                    iPercent = Convert.ToInt16(System.Math.Ceiling((double)SheetIndex / SheetTotal));
                    if (iPercent > 100) { iPercent = 100; }
                    progress.Report(iPercent);

                    // The key is split on commas, so a classroom name containing a comma would
                    // shift the begin and end fields.
                    string[] arrCondition = sCondition.Split(',');
                    string SheetName = arrCondition[0] + "(" + arrCondition[1] + "~" + arrCondition[2] + ")";
                    // Sheet names are cut to 28 characters, e.g. a 35-character classroom-and-time
                    // label keeps only its first 28.
                    if (SheetName.Length > 28) {
                        SheetName = SheetName.Substring(0, 28);
                    }

                    // The rows for one sheet: examinees with exactly that classroom, begin and end
                    // time, ordered by seat number.
                    IOrderedEnumerable<Examinee> excelExaminees = _examinees.Where(x => x.CLASSROOMNAME == arrCondition[0] && x.BGNTIME == arrCondition[1] && x.ENDTIME == arrCondition[2]).OrderBy(x => x.SEATNO);

                    DataTable dataTableExport = new DataTable();
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_ExamPlaceNo"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_ExamPlaceName"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_ClassroomName"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_ClassName"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_StudentID"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_ExamineeID"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_ExamineeName"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_SeatNo"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_SubjectName"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_ExamTime"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_CourseScores"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_SkillScores"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_TotalScores"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_IfPassed"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_Absent"));

                    foreach (Examinee examinee in excelExaminees) {
                        // Total is course plus skill score, raised to 0 when negative; a total of
                        // 70 or more is marked passed, so 69.5 fails and 70 passes.
                        double Score = examinee.CourseScore + examinee.SkillScore;
                        if (Score < 0) {
                            Score = 0;
                        }
                        string IfPassed = "";
                        if (Score >= 70) {
                            IfPassed = modSystem.myResource.GetString("FORM_Report", "DEF_Passed");
                        }
                        else {
                            IfPassed = modSystem.myResource.GetString("FORM_Report", "DEF_Failed");
                        }
                        string IfAttend = "";
                        // ISABSET equal to "1" maps to DEF_Attendance and any other value to
                        // DEF_Absence; the same mapping is used in Report2 and Report3.
                        if (examinee.ISABSET == "1") {
                            IfAttend = modSystem.myResource.GetString("General", "DEF_Attendance");
                        }
                        else {
                            IfAttend = modSystem.myResource.GetString("General", "DEF_Absence");
                        }

                        // The values follow the order of the 15 columns added above, and the Time
                        // column joins begin and end as "begin~end".
                        dataTableExport.Rows.Add(examinee.EXAMPLCNO, examinee.EXAMPLCNAME, examinee.CLASSROOMNAME, examinee.CLASSNAME, examinee.StudentID, examinee.ID, examinee.NAME, examinee.SEATNO.ToString(), examinee.SUBNAME, examinee.BGNTIME + "~" + examinee.ENDTIME, examinee.CourseScore.ToString(), examinee.SkillScore.ToString(), Score.ToString(), IfPassed, IfAttend);
                    }

                    // The style code picks the exporter call; style 2 also passes the absence
                    // column title and the absence text.
                    clsExportExcel myExportExcel = new clsExportExcel();
                    if (mExportType == 1) //雙色劃刪
                        myExportExcel.ExportExcelFileByDualColor(dataTableExport, ExcelFile, SheetName);
                    else if (mExportType == 2) //雙色註銷
                        myExportExcel.ExportExcelFileByMemoColor(dataTableExport, ExcelFile, SheetName, modSystem.myResource.GetString("FORM_Report", "Title_Absent"), modSystem.myResource.GetString("General", "DEF_Absence"));
                    else
                        myExportExcel.ExportExcelFile(dataTableExport, ExcelFile, SheetName);
                    myExportExcel = null;

                    progress.Report(100);
                }
            }
            return SheetTotal;
        }

        //學科成績表
        private int Report2(string ExcelFile, int mExportType, IProgress<int> progress, string sBGNTime, string sENDTime, string sClassroomList) {
            // One sheet per subject with at least one course question (COURSENUM > 0) among
            // examinees in the window and classroom list, excluding MODEL values starting with
            // "4".
            IEnumerable<string> ExamListsSubject = _examinees.Where(x => x.BGNTIME.CompareTo(sBGNTime) >= 0 && x.ENDTIME.CompareTo(sENDTime) <= 0 && (sClassroomList == "" || sClassroomList.Contains("|" + x.CLASSROOMNAME + "|") == true) && x.COURSENUM > 0 && x.MODEL.StartsWith("4") == false).Select(x => x.SUBJECTNAME).Distinct();

            int i = 0;
            int iPercent = 0;

            int SheetTotal = ExamListsSubject.Count();
            int SheetIndex = 0;
            if (SheetTotal > 0) {
                foreach (string sCondition in ExamListsSubject) {
                    SheetIndex++;
                    iPercent = Convert.ToInt16(System.Math.Ceiling((double)SheetIndex / SheetTotal));
                    if (iPercent > 100) { iPercent = 100; }
                    progress.Report(iPercent);

                    string SheetName = sCondition;
                    if (SheetName.Length > 28) {
                        SheetName = SheetName.Substring(0, 28);
                    }

                    // The sheet rows repeat the subject filter with the extra SUBJECTNAME match,
                    // ordered by classroom and then seat.
                    var excelExaminees = _examinees.Where(x => x.BGNTIME.CompareTo(sBGNTime) >= 0 && x.ENDTIME.CompareTo(sENDTime) <= 0 && (sClassroomList == "" || sClassroomList.Contains("|" + x.CLASSROOMNAME + "|") == true) && x.COURSENUM > 0 && x.MODEL.StartsWith("4") == false && x.SUBJECTNAME == sCondition).OrderBy(x => x.CLASSROOMNAME).ThenBy(x => x.SEATNO);
                    // The subject's largest COURSENUM sets how many per-question columns the sheet
                    // gets.
                    int DimLong = excelExaminees.Max(x => x.COURSENUM);

                    DataTable dataTableExport = new DataTable();
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_ClassName"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_ExamineeID"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_ExamineeName"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_SeatNo"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_ClassroomName"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_SubjectName"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_CourseSpendTime"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_SkillSpendTime"));
                    // Each per-question column title is the Title_CourseEachScore format filled
                    // with the 1-based question number.
                    for (i = 1; i <= DimLong; i++) {
                        dataTableExport.Columns.Add(String.Format(modSystem.myResource.GetString("FORM_Report", "Title_CourseEachScore"), i.ToString()));
                    }
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_CourseSumScores"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_TotalScores"));
                    dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_Absent"));

                    foreach (Examinee examinee in excelExaminees) {
                        double Score = examinee.CourseScore + examinee.SkillScore;

                        string IfAttend = "";
                        if (examinee.ISABSET == "1") {
                            IfAttend = modSystem.myResource.GetString("General", "DEF_Attendance");
                        }
                        else {
                            IfAttend = modSystem.myResource.GetString("General", "DEF_Absence");
                        }

                        // Points per correct answer come from the second comma-separated field of
                        // COURSEDIS, e.g. "40,2.5" gives 2.5; a value with no comma throws
                        // IndexOutOfRangeException.
                        double CourseDistrubution = Convert.ToSingle(examinee.COURSEDIS.Split(',')[1]);
                        double SumScore = 0;
                        // Detail rows for this examinee's course part (type "1"); each row fills
                        // one question column in order.
                        string[,] CScoreDetail = DBFunctions.GetScoreDetail(examinee.ID_ENC, examinee.EXAMNO, "1");

                        DataRow excelRow = dataTableExport.NewRow();
                        excelRow[0] = examinee.CLASSNAME;
                        excelRow[1] = examinee.ID;
                        excelRow[2] = examinee.NAME;
                        excelRow[3] = examinee.SEATNO.ToString();
                        excelRow[4] = examinee.CLASSROOMNAME;
                        excelRow[5] = examinee.SUBNAME;
                        excelRow[6] = examinee.CourseSPENDTIME.ToString();
                        excelRow[7] = examinee.SPENDTIME.ToString();
                        // The eight fixed columns occupy indexes 0–7, so question j is written at
                        // column 8 + j.
                        int col = 7;
                        for (int j = 0; j <= CScoreDetail.GetUpperBound(0); j++) {
                            col++;
                            // When columns 1 and 2 of a detail row are equal the question earns
                            // the full per-answer points, otherwise "0"; e.g. 3 matching rows at
                            // 2.5 give a course sum of 7.5.
                            if (CScoreDetail[j, 1] == CScoreDetail[j, 2]) {
                                excelRow[col] = CourseDistrubution.ToString();
                                SumScore = SumScore + CourseDistrubution;
                            }
                            else {
                                excelRow[col] = "0";
                            }
                        }
                        // The last three columns are written by position right after the question
                        // columns: course sum, total and attendance.
                        col++;
                        excelRow[col] = SumScore.ToString();
                        col++;
                        // The total uses the recomputed course sum plus the stored SkillScore, so
                        // it can differ from CourseScore + SkillScore used in Report1.
                        excelRow[col] = (SumScore + examinee.SkillScore).ToString();
                        col++;
                        excelRow[col] = IfAttend;

                        dataTableExport.Rows.Add(excelRow);

                    }
                    clsExportExcel myExportExcel = new clsExportExcel();
                    if (mExportType == 1) //雙色劃刪
                        myExportExcel.ExportExcelFileByDualColor(dataTableExport, ExcelFile, SheetName);
                    else if (mExportType == 2) //雙色註銷
                        myExportExcel.ExportExcelFileByMemoColor(dataTableExport, ExcelFile, SheetName, modSystem.myResource.GetString("FORM_Report", "Title_Absent"), modSystem.myResource.GetString("General", "DEF_Absence"));
                    else
                        myExportExcel.ExportExcelFile(dataTableExport, ExcelFile, SheetName);
                    myExportExcel = null;

                    progress.Report(100);
                }
            }
            return SheetTotal;
        }

        //術科成績表
        private int Report3(string ExcelFile, int mExportType, IProgress<int> progress, string sBGNTime, string sENDTime, string sClassroomList) {
            // Both subject-number lists are pipe-delimited strings from the exam settings, tested
            // with Contains("|" + SubjectNo + "|") for whole-code matches.
            string AccountingSubjectNo = Common.GetExamSetting("ExamMang", "AccountingSubjectNo", "|A|IA|");
            string EngineeringSubjectNo = Common.GetExamSetting("ExamMang", "EngineeringSubjectNo", "|PAD|PAI|PAS|PPA|PPM|PSA|PSB|PSM|");

            // One sheet per distinct subject in the window and classroom list; the method returns
            // at once when there are none.
            IEnumerable<string> ExamListsSubject2 = _examinees.Where(x => x.BGNTIME.CompareTo(sBGNTime) >= 0 && x.ENDTIME.CompareTo(sENDTime) <= 0 && (sClassroomList == "" || sClassroomList.Contains("|" + x.CLASSROOMNAME + "|") == true && x.MODEL.StartsWith("4") == false)).Select(x => x.SUBJECTNAME).Distinct();

            int i = 0;
            int iPercent = 0;

            int SheetTotal = ExamListsSubject2.Count();
            int SheetIndex = 0;

            if (SheetTotal == 0) {
                return SheetTotal;
            }

            int ScoreRange = 0;
            foreach (string sCondition in ExamListsSubject2) {
                SheetIndex++;
                iPercent = Convert.ToInt16(System.Math.Ceiling((double)SheetIndex / SheetTotal));
                if (iPercent > 100) { iPercent = 100; }
                progress.Report(iPercent);

                string SheetName = sCondition;
                if (SheetName.Length > 28) {
                    SheetName = SheetName.Substring(0, 28);
                }

                var excelExaminees = _examinees.Where(x => x.BGNTIME.CompareTo(sBGNTime) >= 0 && x.ENDTIME.CompareTo(sENDTime) <= 0 && (sClassroomList == "" || sClassroomList.Contains("|" + x.CLASSROOMNAME + "|") == true && x.MODEL.StartsWith("4") == false) && x.SUBJECTNAME == sCondition).OrderBy(x => x.CLASSROOMNAME).ThenBy(x => x.SEATNO);
                // DimLong starts as the subject's largest SKILLNUM and is then reduced to the
                // number of skill columns the sheet needs.
                int DimLong = excelExaminees.Max(x => x.SKILLNUM);

                int SkillSubNum = excelExaminees.Max(x => x.SkillSubNum); //每個考科,術科題庫/科目設定
                // The subject number is taken from the first examinee of the sheet and decides
                // which column layout every row of this sheet uses.
                string SubjectNo = excelExaminees.Select(x => x.SubjectNo).FirstOrDefault(); //每個考科
                DimLong = excelExaminees.Max(x => x.SKILLNUM); //每個考科,術科出題數量/科目設定
                // Subjects in the accounting list get a single skill column holding the summed
                // score.
                if (AccountingSubjectNo.Contains("|" + SubjectNo + "|") == true) {
                    DimLong = 1;
                }
                else {
                    // Otherwise SkillSubNum gives how many detail rows form one column, with 5
                    // used for engineering subjects set to 0; e.g. SKILLNUM 12 and a group size of
                    // 5 give Ceiling(12 / 5) = 3 columns. A group size of 0 keeps one column per
                    // detail row.
                    ScoreRange = SkillSubNum;
                    if (EngineeringSubjectNo.Contains("|" + SubjectNo + "|") == true && ScoreRange == 0) {
                        ScoreRange = 5;
                    }
                    if (ScoreRange > 0) {
                        DimLong = Convert.ToInt16(System.Math.Ceiling((double)DimLong / ScoreRange));
                    }
                }

                DataTable dataTableExport = new DataTable();
                dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_ClassName"));
                dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_ExamineeID"));
                dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_ExamineeName"));
                dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_SeatNo"));
                dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_ClassroomName"));
                dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_SubjectName"));
                dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_CourseSpendTime"));
                dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_SkillSpendTime"));
                dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_CourseScores"));
                // Skill columns follow the nine fixed columns (indexes 0–8), so the first skill
                // value lands at index 9.
                for (i = 1; i <= DimLong; i++) {
                    dataTableExport.Columns.Add(String.Format(modSystem.myResource.GetString("FORM_Report", "Title_SkillEachScore"), i.ToString()));
                }
                dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_SkillSumScores"));
                dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_TotalScores"));
                dataTableExport.Columns.Add(modSystem.myResource.GetString("FORM_Report", "Title_Absent"));

                foreach (Examinee examinee in excelExaminees) {
                    double Score = examinee.CourseScore + examinee.SkillScore;

                    string IfAttend = "";
                    if (examinee.ISABSET == "1") {
                        IfAttend = modSystem.myResource.GetString("General", "DEF_Attendance");
                    }
                    else {
                        IfAttend = modSystem.myResource.GetString("General", "DEF_Absence");
                    }

                    // Detail rows for the skill part (type "2"); column 3 of each row holds that
                    // item's score.
                    string[,] SScoreDetail = DBFunctions.GetScoreDetail(examinee.ID_ENC, examinee.EXAMNO, "2");
                    float mSkilTotalScore = 0;
                    float mSkillOneScore = 0;

                    DataRow excelRow = dataTableExport.NewRow();
                    excelRow[0] = examinee.CLASSNAME;
                    excelRow[1] = examinee.ID;
                    excelRow[2] = examinee.NAME;
                    excelRow[3] = examinee.SEATNO.ToString();
                    excelRow[4] = examinee.CLASSROOMNAME;
                    excelRow[5] = examinee.SUBNAME;
                    excelRow[6] = examinee.CourseSPENDTIME.ToString();
                    excelRow[7] = examinee.SPENDTIME.ToString();
                    excelRow[8] = examinee.CourseScore.ToString();
                    int col = 8;
                    // Accounting layout: all item scores are summed into the one skill column.
                    if (AccountingSubjectNo.Contains("|" + SubjectNo + "|") == true) { //會計丙式只有一次總成績
                        for (int j = 0; j <= SScoreDetail.GetUpperBound(0); j++) {
                            mSkilTotalScore = mSkilTotalScore + Convert.ToSingle(SScoreDetail[j, 3]);
                        }
                        col++;
                        excelRow[col] = mSkilTotalScore.ToString();
                    }
                    else if (ScoreRange > 0) { //其他科有設定原始題數與1題總題數
                        for (int j = 0; j <= SScoreDetail.GetUpperBound(0); j++) {
                            mSkillOneScore = mSkillOneScore + Convert.ToSingle(SScoreDetail[j, 3]);
                            if ((j + 1) % ScoreRange == 0) {
                                col++;
                                excelRow[col] = mSkillOneScore.ToString();
                                mSkilTotalScore = mSkilTotalScore + mSkillOneScore;
                                mSkillOneScore = 0;
                            }
                            else if (j == SScoreDetail.GetUpperBound(0)) {
                                col++;
                                excelRow[col] = mSkillOneScore.ToString();
                                mSkilTotalScore = mSkilTotalScore + mSkillOneScore;
                            }
                        }
                    }
                    else {
                        // Ungrouped layout: each item score is copied as is into its own column
                        // and added to the total.
                        for (int j = 0; j <= SScoreDetail.GetUpperBound(0); j++) {
                            col++;
                            excelRow[col] = SScoreDetail[j, 3];
                            mSkilTotalScore = mSkilTotalScore + Convert.ToSingle(SScoreDetail[j, 3]);
                        }
                    }

                    // The summary cells are addressed by column title rather than position, so
                    // they land correctly however many skill columns the row filled.
                    excelRow[modSystem.myResource.GetString("FORM_Report", "Title_SkillSumScores")] = mSkilTotalScore.ToString();
                    excelRow[modSystem.myResource.GetString("FORM_Report", "Title_TotalScores")] = (examinee.CourseScore + mSkilTotalScore).ToString();
                    excelRow[modSystem.myResource.GetString("FORM_Report", "Title_Absent")] = IfAttend;

                    dataTableExport.Rows.Add(excelRow);
                }
                clsExportExcel myExportExcel = new clsExportExcel();
                if (mExportType == 1) //雙色劃刪
                    myExportExcel.ExportExcelFileByDualColor(dataTableExport, ExcelFile, SheetName);
                else if (mExportType == 2) //雙色註銷
                    myExportExcel.ExportExcelFileByMemoColor(dataTableExport, ExcelFile, SheetName, modSystem.myResource.GetString("FORM_Report", "Title_Absent"), modSystem.myResource.GetString("General", "DEF_Absence"));
                else
                    myExportExcel.ExportExcelFile(dataTableExport, ExcelFile, SheetName);
                myExportExcel = null;
                progress.Report(100);
            }

            return SheetTotal;
        }

        //匯出術科人工評分表
        private int Report4(string ExcelFile, int mExportType, IProgress<int> progress, string sBGNTime, string sENDTime, List<string> lstExamPaper) {
            // No checked exam papers means no sheets, and the caller then shows the no-data
            // message.
            if (lstExamPaper.Count == 0) { return 0; }

            int SheetTotal = 0;
            int i = 0;
            int iPercent = 0;

            string GDrive_ExamPaperUrl = "";
            string TmpExcelFile = "";

            // An existing workbook with this name is renamed by appending the current time in
            // yyyyMMddHHmmss form to its file name.
            if (System.IO.File.Exists(ExcelFile) == true) {
                System.IO.File.Move(ExcelFile, ExcelFile.Replace(System.IO.Path.GetFileNameWithoutExtension(ExcelFile), System.IO.Path.GetFileNameWithoutExtension(ExcelFile) + System.DateTime.Now.ToString("yyyyMMddHHmmss")));
            }

            foreach (string sExamPaper in lstExamPaper) {
                i++;
                iPercent = Convert.ToInt16(System.Math.Ceiling((double)i / lstExamPaper.Count));
                if (iPercent > 100) { iPercent = 100; }
                progress.Report(iPercent);

                // Rows for a paper are attending examinees (ISABSET "1") in the window whose
                // DIRADD contains the paper name; seat numbers are padded to two digits, e.g. 7
                // becomes "07", so the string ordering matches numeric order for seats below 100.
                var manualSkillData = _examinees.Where(x => x.BGNTIME.CompareTo(sBGNTime) >= 0 && x.ENDTIME.CompareTo(sENDTime) <= 0 && x.DIRADD.Contains(sExamPaper) && x.ISABSET == "1").Select(x => new ExcelFunctions.typeTempExamimee {
                    SeatNo = x.SEATNO.ToString("00"),
                    PersonalID = x.ID
                }).OrderBy(x => x.SeatNo);

                // Papers with no matching examinee are skipped and do not count as a sheet.
                if (manualSkillData.Count() > 0) {
                    // The paper's scoring template is downloaded to the temp folder under the
                    // paper name, from the configured ExamPaperUrl base followed by the paper name
                    // and the "-評分表.xlsx" suffix.
                    TmpExcelFile = Path.GetTempPath() + sExamPaper + ".xlsx";
                    GDrive_ExamPaperUrl = Common.GetExamSetting("ExamMang", "ExamPaperUrl", "http://exampackage.example/ExampaperPackage/TQCplus/術科人工評分表/") + sExamPaper + "-評分表.xlsx";
                    modSystem.myLog.WriteLog("Report4() : Download " + GDrive_ExamPaperUrl + " to " + TmpExcelFile);
                    Common.DownloadFile(GDrive_ExamPaperUrl, TmpExcelFile);

                    modSystem.myLog.WriteLog("Report4() : ExportManualScoreReport sheet[" + sExamPaper + "] to " + ExcelFile);
                    // ExcelFunctions.ExportManualScoreReport takes the downloaded template, the
                    // target workbook, the paper name and the seat/ID rows; the temp copy is
                    // deleted after each paper.
                    ExcelFunctions.ExportManualScoreReport(TmpExcelFile, ExcelFile, sExamPaper, manualSkillData);
                    SheetTotal++;
                    if (System.IO.File.Exists(TmpExcelFile)) {
                        System.IO.File.Delete(TmpExcelFile);
                    }
                }
            }
            // The final 100 is reported once after all papers, and SheetTotal counts only papers
            // that had examinees.
            progress.Report(100);

            return SheetTotal;
        }
    }
}
