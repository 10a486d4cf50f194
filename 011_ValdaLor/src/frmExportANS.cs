/*
 * Builds the answer-file export dialog. The export can be narrowed by exam time range, classroom,
 * item and subject, and each candidate's answers are copied into a folder tree whose three levels
 * the user picks. The time, classroom, item and subject lists cascade: each change reloads the
 * lists below it from modSystem.examinees, and classrooms and subjects start out fully checked.
 * btnExportANS_Click reads every control on the UI thread into a StateObject. bkw_DoWork then
 * works only from that object on a worker thread, and the progress and completion handlers read
 * the same instance back to update the progress bar, unlock the form and report the result.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;

using ObraBex;
using ObraBex.Model;
using ObraBex.ExamDB;


namespace ValdaLor
{
    public partial class frmExportANS : baseForm
    {
        /// <summary>
        /// Maps a short layer key to the resource key of its localized combo text, so the same
        /// localized string can be added to the combos and later compared with in GetFolderName and
        /// bkw_DoWork. Keys "1" to "6" name real folder levels, "71" is only offered in cmbLayer1
        /// and "72" only in cmbLayer2/cmbLayer3. It stays null until frmExportANS_Load fills it, so
        /// InitContent must not run before that.
        /// </summary>
        private Dictionary<string, string> LayerDescription = null;
        /// <summary>
        /// Holds the state of the current or most recent export run. Each click on export replaces
        /// it, and the worker, progress and completion handlers all share this one instance.
        /// </summary>
        private StateObject CycleObject = null;


        /// <summary>
        /// Carries an export job from the UI thread to the worker and back, so the worker never has
        /// to read controls.
        /// </summary>
        private class StateObject
        {
            /// <summary>
            /// Empty on success; bkw_DoWork stores the message of the first exception here, and
            /// bkw_RunWorkerCompleted shows it.
            /// </summary>
            public string sMessage { set; get; }

            /// <summary>
            /// Export root path; btnExportANS_Click makes sure it ends with a backslash, so folder
            /// names can be appended directly.
            /// </summary>
            public string sExportRoot { set; get; }

            /// <summary>
            /// Localized text chosen in cmbLayer1; bkw_DoWork compares it with resource strings to
            /// decide the export mode and the first folder level.
            /// </summary>
            public string sLayer1 { set; get; }

            public string sLayer2 { set; get; }

            public string sLayer3 { set; get; }

            /// <summary>
            /// Examinees selected by GetExportExaminees; its count becomes the progress bar
            /// maximum.
            /// </summary>
            public List<Examinee> ExportExaminees;

            /// <summary>
            /// Number of examinees fully processed so far; the worker increments it after each one
            /// and the progress handler copies it into the bar.
            /// </summary>
            public int mProcessCount;

            public StateObject()
            {
                ExportExaminees = null;
                mProcessCount = 0;
                sMessage = "";
            }
        }

        /// <summary>
        /// SetUILanguage must run after InitializeComponent, because it writes localized text into
        /// controls that only exist once the designer code has built them.
        /// </summary>
        public frmExportANS()
        {
            InitializeComponent();
            SetUILanguage();
        }


        /// <summary>
        /// Runs once when the form opens. It freezes the window size, builds LayerDescription,
        /// fills the lists and picks the default folder layers, then realigns the labels to their
        /// localized widths.
        /// </summary>
        private void frmExportANS_Load(object sender, EventArgs e)
        {
            // Setting both limits to the current size stops the user from resizing the form.
            this.MaximumSize = this.Size;
            this.MinimumSize = this.Size;

            modSystem.myLog.WriteLog("frmExportANS_Load()");

            // Must be filled before InitContent, which reads these keys while filling the layer
            // combos.
            LayerDescription = new Dictionary<string, string>();
            LayerDescription.Add("1", "cmbLayerDesc1");
            LayerDescription.Add("2", "cmbLayerDesc2");
            LayerDescription.Add("3", "cmbLayerDesc3");
            LayerDescription.Add("4", "cmbLayerDesc4");
            LayerDescription.Add("5", "cmbLayerDesc5");
            LayerDescription.Add("6", "cmbLayerDesc6");
            LayerDescription.Add("71", "cmbLayerDesc71");
            LayerDescription.Add("72", "cmbLayerDesc72");

            // If modSystem.examinees is empty, setting SelectedIndex to 0 in InitContent throws
            // ArgumentOutOfRangeException, and this catch shows the message. The default layer
            // indexes below are then never applied.
            try
            {
                InitContent();
                // Default layers by index: cmbLayer1 index 0 is key "1" (classroom name),
                // cmbLayer2 index 5 is key "6" (BGNTIME~ENDTIME) and cmbLayer3 index 4 is key "5"
                // (last DIRADD segment). This yields a path such as root\F601\0900~1000\P03-1110.
                cmbLayer1.SelectedIndex = 0;
                // Setting this index raises cmbLayer2_SelectedIndexChanged. Index 5 is not the
                // last item, so cmbLayer3 stays enabled before its own default is set on the next
                // line.
                cmbLayer2.SelectedIndex = 5;
                cmbLayer3.SelectedIndex = 4;
            }
            catch (Exception ex)
            {
                modSystem.myLog.WriteLog("x frmExportANS_Load() in InitContent：" + ex.Message);
                MessageBox.Show(ex.Message, modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            // Right-aligns each label so it ends one pixel left of its control, because the
            // localized text can change the label's width. For example, with txtExportDir.Left 127
            // and a label width of 114, the label's Left becomes 12.
            labExportDir1.Left = txtExportDir.Left - labExportDir1.Width - 1;
            labExportDir2.Left = cmbLayer1.Left - labExportDir2.Width - 1;
            labExamTime.Left = cmbBGNTIME.Left - labExamTime.Width - 1;
            labClassRoom.Left = lstClassRoom.Left - labClassRoom.Width - 1;
            labItemNo.Left = cmbItemNo.Left - labItemNo.Width - 1;
            labSubject.Left = lstSubject.Left - labSubject.Width - 1;

        }

        /// <summary>
        /// Replaces the designer texts with strings from the "FORM_ExportANS" section of
        /// modSystem.myResource, grouped by the header, destination and source areas and the
        /// buttons.
        /// </summary>
        private void SetUILanguage()
        {
            this.Text = modSystem.myResource.GetString("FORM_ExportANS", "FRM_Text");

            //***Layout1
            labExprotANSTitle1.Text = modSystem.myResource.GetString("FORM_ExportANS", "labExprotANSTitle1");
            labExprotANSDesc1.Text = modSystem.myResource.GetString("FORM_ExportANS", "labExprotANSDesc1");
            labTips.Text = modSystem.myResource.GetString("FORM_ExportANS", "labTips");

            //***Layout2
            gbExportTo.Text = modSystem.myResource.GetString("FORM_ExportANS", "labExprotANSTitle2");
            labExportDir1.Text = modSystem.myResource.GetString("FORM_ExportANS", "labExportDir1");
            labExportDir2.Text = modSystem.myResource.GetString("FORM_ExportANS", "labExportDir2");
            labExportLayer1.Text = modSystem.myResource.GetString("FORM_ExportANS", "labExportLayer1");
            labExportLayer2.Text = modSystem.myResource.GetString("FORM_ExportANS", "labExportLayer2");
            labExportLayer3.Text = modSystem.myResource.GetString("FORM_ExportANS", "labExportLayer3");

            //***Layout3
            gbExportFrom.Text = modSystem.myResource.GetString("FORM_ExportANS", "labExprotANSTitle3");
            labExamTime.Text = modSystem.myResource.GetString("FORM_ExportANS", "labExamTime");
            labClassRoom.Text = modSystem.myResource.GetString("FORM_ExportANS", "labClassRoom");
            labItemNo.Text = modSystem.myResource.GetString("FORM_ExportANS", "labItemNo");
            labSubject.Text = modSystem.myResource.GetString("FORM_ExportANS", "labSubject");

            //***Layout4
            btnExportANS.Text = modSystem.myResource.GetString("FORM_ExportANS", "btnExportANS");
            btnCancel.Text = modSystem.myResource.GetString("FORM_ExportANS", "btnCancel");

        }

        /// <summary>
        /// Fills the three layer combos and the time combos, then starts the cascade through
        /// LoadClassRoom. It expects LayerDescription to be built and modSystem.examinees to be
        /// loaded.
        /// </summary>
        private void InitContent()
        {
            // Default export root; btnSelExportDir_Click or the user can replace it.
            txtExportDir.Text = "C:\\Export\\";

            // cmbLayer1 gets keys 1 to 6 plus "71" as its last item. Adding them in this order
            // fixes the indexes used in frmExportANS_Load.
            cmbLayer1.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["1"]));
            cmbLayer1.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["2"]));
            cmbLayer1.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["3"]));
            cmbLayer1.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["4"]));
            cmbLayer1.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["5"]));
            cmbLayer1.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["6"]));
            cmbLayer1.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["71"]));

            // cmbLayer2 and cmbLayer3 end with "72" instead of "71". The layer handlers rely on
            // that last item being the choice that gives no folder, because GetFolderName returns
            // "" for it.
            cmbLayer2.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["1"]));
            cmbLayer2.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["2"]));
            cmbLayer2.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["3"]));
            cmbLayer2.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["4"]));
            cmbLayer2.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["5"]));
            cmbLayer2.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["6"]));
            cmbLayer2.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["72"]));

            cmbLayer3.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["1"]));
            cmbLayer3.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["2"]));
            cmbLayer3.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["3"]));
            cmbLayer3.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["4"]));
            cmbLayer3.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["5"]));
            cmbLayer3.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["6"]));
            cmbLayer3.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["72"]));

            // Distinct begin and end times are sorted as strings, so the earliest start comes
            // first. This holds as long as the times share one fixed-width format.
            List<string> aryExamTime = modSystem.examinees.Select(x => x.BGNTIME).Distinct().OrderBy(x => x).ToList();
            foreach (string item in aryExamTime)
            {
                cmbBGNTIME.Items.Add(item);
            }

            List<string> aryExamTime2 = modSystem.examinees.Select(x => x.ENDTIME).Distinct().OrderBy(x => x).ToList(); 
            foreach (string item in aryExamTime2)
            {
                cmbENDTIME.Items.Add(item);
            }

            // The default range covers everything: the earliest begin time and the latest end
            // time.
            cmbBGNTIME.SelectedIndex = 0;
            cmbENDTIME.SelectedIndex = cmbENDTIME.Items.Count - 1;

            // Fills the classrooms for the default range, which in turn fills the items and
            // subjects.
            LoadClassRoom(cmbBGNTIME.Text, cmbENDTIME.Text);

        }

        /// <summary>
        /// Lists every classroom that has an examinee whose BGNTIME is at or after sBGNTime and
        /// whose ENDTIME is at or before sENDTime. All of them start checked, and the item and
        /// subject lists are rebuilt after them. Any exception is shown and logged rather than
        /// passed on.
        /// </summary>
        private void LoadClassRoom(string sBGNTime, string sENDTime)
        {
            try
            {
                // Time limits are ordinal-style string comparisons, not parsed times. For example,
                // with range 0900~1200, a session 0900~1000 passes, while 1300~1400 fails because
                // "1300" > "1200" on the end time.
                List<string> aryClassroom = modSystem.examinees.Where(x => x.BGNTIME.CompareTo(sBGNTime) >= 0 &&
                                                                           x.ENDTIME.CompareTo(sENDTime) <= 0)
                                                               .Select(x => x.CLASSROOMNAME).Distinct().OrderBy(x => x).ToList(); 

                if (aryClassroom != null)
                {
                    // The dependent lists are cleared first so they never show entries left over
                    // from the previous time range.
                    lstClassRoom.Items.Clear();
                    cmbItemNo.Items.Clear();
                    lstSubject.Items.Clear();

                    foreach (string item in aryClassroom)
                    {
                        lstClassRoom.Items.Add(item);
                        // SetItemChecked raises ItemCheck, so lstClassRoom_ItemCheck reloads the
                        // items for the classrooms checked so far as each room is added. The call
                        // after the loop then leaves the final state.
                        lstClassRoom.SetItemChecked(lstClassRoom.Items.Count - 1, true);
                    }

                    // An empty classroom list means no classroom filter here, so items are loaded
                    // for every classroom in the time range.
                    LoadItemNo(sBGNTime, sENDTime, "");
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Load ClassRoom : " + ex.Message);
                modSystem.myLog.WriteLog("x frmExportANS.LoadClassRoom() : " + ex.Message);
            }

        }

        /// <summary>
        /// Rebuilds cmbItemNo from the examinees in the time range and, if sClassroomList is not
        /// empty, only those whose classroom is in that list. It appends the localized "all" entry
        /// and then reloads the subjects.
        /// </summary>
        private void LoadItemNo(string sBGNTime, string sENDTime, string sClassroomList)
        {
            try
            {
                List<string> aryItemNo = null;

                // sClassroomList has the form "|A|B|". Wrapping each name in pipes before Contains
                // makes only whole names match, so "F60" does not match "|F601|".
                if (sClassroomList != "")
                {
                    aryItemNo = modSystem.examinees.Where(x => sClassroomList.Contains("|" + x.CLASSROOMNAME + "|") &&
                                                               x.BGNTIME.CompareTo(sBGNTime) >= 0 &&
                                                               x.ENDTIME.CompareTo(sENDTime) <= 0)
                                                   .Select(x => x.ITEMNAME).Distinct().OrderBy(x => x).ToList(); 
                }
                else
                {
                    aryItemNo = modSystem.examinees.Where(x => x.BGNTIME.CompareTo(sBGNTime) >= 0 &&
                                                               x.ENDTIME.CompareTo(sENDTime) <= 0)
                                                   .Select(x => x.ITEMNAME).Distinct().OrderBy(x => x).ToList(); 
                }


                if (aryItemNo != null)
                {
                    cmbItemNo.Items.Clear();
                    lstSubject.Items.Clear();

                    foreach (string item in aryItemNo)
                    {
                        cmbItemNo.Items.Add(item);
                    }

                    // The "all" entry is added only when there is at least one real item, and it
                    // is selected, so the subjects start out unfiltered by item.
                    if (cmbItemNo.Items.Count > 0)
                    {
                        cmbItemNo.Items.Add(modSystem.myResource.GetString("FORM_ExportANS", "cmbItemNoALL"));
                        cmbItemNo.SelectedIndex = cmbItemNo.Items.Count - 1;
                    }

                    // Passing "" as the item name takes the same branch in LoadSubject as the
                    // "all" entry.
                    LoadSubject(sBGNTime, sENDTime, "", sClassroomList);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Load ItemNo : " + ex.Message);
                modSystem.myLog.WriteLog("x frmExportANS.LoadItemNo() : " + ex.Message);
            }

        }

        /// <summary>
        /// Lists and checks every subject name in the time range, optionally limited to the
        /// classrooms in sClassroomList ("" means no limit) and to one item. An empty sItemName or
        /// the localized "all" text means no item limit.
        /// </summary>
        private void LoadSubject(string sBGNTime, string sENDTime, string sItemName, string sClassroomList)
        {
            try
            {
                List<string> arySubject = null;

                // These four branches differ only in which of the classroom and item conditions
                // they apply. The time conditions are always applied.
                if (sItemName == "" || sItemName == modSystem.myResource.GetString("FORM_ExportANS", "cmbItemNoALL"))
                {
                    if (sClassroomList != "")
                    {
                        arySubject = modSystem.examinees.Where(x => sClassroomList.Contains("|" + x.CLASSROOMNAME + "|") &&
                                                                    x.BGNTIME.CompareTo(sBGNTime) >= 0 &&
                                                                    x.ENDTIME.CompareTo(sENDTime) <= 0)
                                                        .Select(x => x.SUBNAME).Distinct().OrderBy(x => x).ToList();
                    }
                    else
                    {
                        arySubject = modSystem.examinees.Where(x => x.BGNTIME.CompareTo(sBGNTime) >= 0 &&
                                                                    x.ENDTIME.CompareTo(sENDTime) <= 0)
                                                        .Select(x => x.SUBNAME).Distinct().OrderBy(x => x).ToList(); 
                    }
                }
                else
                {
                    if (sClassroomList != "")
                    {
                        arySubject = modSystem.examinees.Where(x => sClassroomList.Contains("|" + x.CLASSROOMNAME + "|") &&
                                                                    x.ITEMNAME.CompareTo(sItemName) == 0 &&
                                                                    x.BGNTIME.CompareTo(sBGNTime) >= 0 &&
                                                                    x.ENDTIME.CompareTo(sENDTime) <= 0)
                                                        .Select(x => x.SUBNAME).Distinct().OrderBy(x => x).ToList();
                    }
                    else
                    {
                        arySubject = modSystem.examinees.Where(x => x.ITEMNAME.CompareTo(sItemName) == 0 &&
                                                                    x.BGNTIME.CompareTo(sBGNTime) >= 0 &&
                                                                    x.ENDTIME.CompareTo(sENDTime) <= 0)
                                                        .Select(x => x.SUBNAME).Distinct().OrderBy(x => x).ToList(); 
                    }
                }



                if (arySubject != null)
                {
                    lstSubject.Items.Clear();

                    foreach (string item in arySubject)
                    {
                        lstSubject.Items.Add(item);
                        // New subjects start checked, so by default the export covers every
                        // subject shown.
                        lstSubject.SetItemChecked(lstSubject.Items.Count - 1, true);
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Load Subject : " + ex.Message);
                modSystem.myLog.WriteLog("x frmExportANS.LoadSubject() : " + ex.Message);
            }
        }

        /// <summary>
        /// Turns one layer choice into a folder name for an examinee by comparing the chosen combo
        /// text with each localized layer text. Keys "71", "72" and any unknown text give "", which
        /// tells bkw_DoWork to skip that folder level.
        /// </summary>
        private string GetFolderName(Examinee examiee, string sUIName)
        {
            string sFolderName = "";

            if (sUIName == modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["1"]))
            {
                sFolderName = examiee.CLASSROOMNAME;
            }
            else if (sUIName == modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["2"]))
            {
                sFolderName = examiee.SUBJECTNAME;
            }
            else if (sUIName == modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["3"]))
            {
                sFolderName = examiee.SUBNAME;
            }
            else if (sUIName == modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["4"]))
            {
                sFolderName = examiee.APNAME;
            }
            else if (sUIName == modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["5"]))
            {
                // Takes the part of DIRADD after its last backslash, trimmed. For example,
                // "D:\\Exam\\P03-1110 " gives "P03-1110". Without a backslash, LastIndexOf returns
                // -1 and the whole value is used.
                sFolderName = examiee.DIRADD.Substring(examiee.DIRADD.LastIndexOf("\\") + 1).Trim();
            }
            else if (sUIName == modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["6"]))
            {
                // Uses the session range as the folder name, such as "0900~1000", which matches
                // the example path in the form's tip.
                sFolderName = examiee.BGNTIME + "~" + examiee.ENDTIME;
            }


            return sFolderName;
        }

        /// <summary>
        /// Collects the examinees to export from the current selections. An empty classroom or
        /// subject list here matches no one, unlike in the Load methods. Besides the UI filters, it
        /// keeps only examinees with SKILLNUM &gt; 0, SKILLTIME &gt; 0 and ISABSET equal to "1",
        /// sorted by SUBNAME descending, and it logs the selection.
        /// </summary>
        private List<Examinee> GetExportExaminees()
        {
            List<Examinee> arylstExaminee = null;

            string sBGNTime = cmbBGNTIME.Text;
            string sENDTime = cmbENDTIME.Text;

            // Builds "|A|B|" from the checked classrooms. If none are checked the string stays "",
            // and "".Contains("|x|") is false for every examinee.
            string sClassroomList = "";
            for (int i = 0; i <= lstClassRoom.Items.Count - 1; i++)
            {
                if (lstClassRoom.GetItemChecked(i))
                {
                    sClassroomList = sClassroomList + lstClassRoom.Items[i].ToString() + "|";
                }
            }
            if (sClassroomList != "")
            {
                sClassroomList = "|" + sClassroomList;
            }

            // cmbItemNo text is either a real item name, the localized "all" entry, or "" when the
            // list is empty. The last two both skip the item filter below.
            string sItemName = cmbItemNo.Text;

            string sSubjectList = "";
            for (int i = 0; i <= lstSubject.Items.Count - 1; i++)
            {
                if (lstSubject.GetItemChecked(i))
                {
                    sSubjectList = sSubjectList + lstSubject.Items[i].ToString() + "|";
                }
            }
            if (sSubjectList != "")
            {
                sSubjectList = "|" + sSubjectList;
            }


            if (sItemName == "" || sItemName == modSystem.myResource.GetString("FORM_ExportANS", "cmbItemNoALL"))
            {
                arylstExaminee = modSystem.examinees.Where(x => sClassroomList.Contains("|" + x.CLASSROOMNAME + "|") &&
                                                                x.BGNTIME.CompareTo(sBGNTime) >= 0 &&
                                                                x.ENDTIME.CompareTo(sENDTime) <= 0 &&
                                                                sSubjectList.Contains("|" + x.SUBNAME + "|") &&
                                                                x.SKILLNUM > 0 &&
                                                                x.SKILLTIME > 0 &&
                                                                x.ISABSET == "1")
                                                    .Select(x => x).OrderByDescending(x => x.SUBNAME).ToList();
            }
            else
            {
                arylstExaminee = modSystem.examinees.Where(x => sClassroomList.Contains("|" + x.CLASSROOMNAME + "|") &&
                                                                x.ITEMNAME.CompareTo(sItemName) == 0 &&
                                                                x.BGNTIME.CompareTo(sBGNTime) >= 0 &&
                                                                x.ENDTIME.CompareTo(sENDTime) <= 0 &&
                                                                sSubjectList.Contains("|" + x.SUBNAME + "|") &&
                                                                x.SKILLNUM > 0 &&
                                                                x.SKILLTIME > 0 &&
                                                                x.ISABSET == "1")
                                                   .Select(x => x).OrderByDescending(x => x.SUBNAME).ToList();
            }

            modSystem.myLog.WriteLog("Export SkillANSFiles from ExamTime(" + sBGNTime + "~" + sENDTime +
                                     "), Classroom(" + sClassroomList + "), ItemName(" + sItemName +
                                     "), Subject" + sSubjectList);

            return arylstExaminee;
        }

        /// <summary>
        /// Lets the user pick the export root with a folder dialog; cancelling leaves the current
        /// text unchanged.
        /// </summary>
        private void btnSelExportDir_Click(object sender, EventArgs e)
        {
            folderBrowserDialog1.Description = modSystem.myResource.GetString("FORM_ExportANS", "MSG_SelectEexportPath");
            folderBrowserDialog1.RootFolder = Environment.SpecialFolder.MyComputer;

            if (folderBrowserDialog1.ShowDialog(this) == DialogResult.Cancel)
                return;

            txtExportDir.Text = folderBrowserDialog1.SelectedPath;

            // A trailing backslash keeps the path consistent with the form btnExportANS_Click also
            // produces.
            if (!txtExportDir.Text.EndsWith(@"\"))
                txtExportDir.Text = txtExportDir.Text + @"\";
        }

        /// <summary>
        /// Choosing "71" exports everything into per-subject folders, so deeper levels make no
        /// sense. Both other layers are forced to their last "no folder" item and locked. Any other
        /// choice unlocks them.
        /// </summary>
        private void cmbLayer1_SelectionChangeCommitted(object sender, EventArgs e)
        {
            //檢查cmbLayer1是否為「按科目匯出答案檔」
            if (cmbLayer1.Text == modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["71"]))
            {
                //強制選擇「無目錄」
                cmbLayer2.SelectedIndex = cmbLayer2.Items.Count - 1;
                // Setting cmbLayer2.SelectedIndex just above raises
                // cmbLayer2_SelectedIndexChanged, which also forces cmbLayer3. The lines here then
                // enforce the same state directly.
                cmbLayer2.Enabled = false;
                cmbLayer3.SelectedIndex = cmbLayer3.Items.Count - 1;
                cmbLayer3.Enabled = false;
            }
            else
            {
                cmbLayer2.Enabled = true;
                cmbLayer3.Enabled = true;
            }
        }

        /// <summary>
        /// Wired to SelectedIndexChanged, not SelectionChangeCommitted, so it also runs when code
        /// sets the index. A third level cannot be used when the second level is the last,
        /// folder-less item.
        /// </summary>
        private void cmbLayer2_SelectedIndexChanged(object sender, EventArgs e)
        {
            //檢查cmbLayer2是否為「無目錄」
            if (cmbLayer2.SelectedIndex == cmbLayer2.Items.Count - 1)
            {
                //強制選擇「無目錄」
                cmbLayer3.SelectedIndex = cmbLayer3.Items.Count - 1;
                cmbLayer3.Enabled = false;
            }
            else
            {
                cmbLayer3.Enabled = true;
            }
        }

        /// <summary>
        /// When a new begin time is picked, the end time jumps to the latest end among sessions
        /// starting at that time, then the classroom cascade reloads.
        /// </summary>
        private void cmbBGNTIME_SelectionChangeCommitted(object sender, EventArgs e)
        {
            // Sorted descending as strings, so the first value is the latest. For example, with
            // sessions 0900~1000 and 0900~1030 it picks "1030".
            string sEndTime = modSystem.examinees.Where(x => x.BGNTIME == cmbBGNTIME.Text)
                                                 .OrderByDescending(x => x.ENDTIME)
                                                 .Select(x => x.ENDTIME)
                                                 .FirstOrDefault();
            // Every ENDTIME was added to cmbENDTIME in InitContent, so a non-empty value found
            // here is in the list and IndexOf returns a valid index.
            if (sEndTime != null && sEndTime != "")
            {
                cmbENDTIME.SelectedIndex = cmbENDTIME.Items.IndexOf(sEndTime);
            }

            LoadClassRoom(cmbBGNTIME.Text, cmbENDTIME.Text);
        }

        /// <summary>
        /// Changing only the end time keeps the begin time and reloads classrooms, items and
        /// subjects for the new range.
        /// </summary>
        private void cmbENDTIME_SelectionChangeCommitted(object sender, EventArgs e)
        {
            LoadClassRoom(cmbBGNTIME.Text, cmbENDTIME.Text);
        }

        /// <summary>
        /// Reloads the items and subjects for the checked classrooms whenever one is checked or
        /// unchecked.
        /// </summary>
        private void lstClassRoom_ItemCheck(object sender, ItemCheckEventArgs e)
        {
            string sClassroomList = "";
            for (int i = 0; i <= lstClassRoom.Items.Count - 1; i++)
            {
                // ItemCheck fires before the check state changes, so the item being toggled is
                // read from e.NewValue. GetItemChecked would still return its old state.
                bool bChecked = (i == e.Index) ? e.NewValue == CheckState.Checked : lstClassRoom.GetItemChecked(i);
                if (bChecked)
                {
                    sClassroomList = sClassroomList + lstClassRoom.Items[i].ToString() + "|";
                }
            }
            // If this leaves no room checked, the list is "" and LoadItemNo applies no classroom
            // filter.
            if (sClassroomList != "")
            {
                sClassroomList = "|" + sClassroomList;
            }

            LoadItemNo(cmbBGNTIME.Text, cmbENDTIME.Text, sClassroomList);
        }

        /// <summary>
        /// Reloads the subjects for the newly chosen item within the checked classrooms. No check
        /// is in progress here, so GetItemChecked already reflects the current state.
        /// </summary>
        private void cmbItemNo_SelectionChangeCommitted(object sender, EventArgs e)
        {
            string sClassroomList = "";
            for (int i = 0; i <= lstClassRoom.Items.Count - 1; i++)
            {
                if (lstClassRoom.GetItemChecked(i))
                {
                    sClassroomList = sClassroomList + lstClassRoom.Items[i].ToString() + "|";
                }
            }
            if (sClassroomList != "")
            {
                sClassroomList = "|" + sClassroomList;
            }

            LoadSubject(cmbBGNTIME.Text, cmbENDTIME.Text, cmbItemNo.Text, sClassroomList);
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Validates the form, snapshots every setting into a new StateObject on the UI thread,
        /// then locks the inputs and starts bkw. The worker reads only that snapshot.
        /// </summary>
        private void btnExportANS_Click(object sender, EventArgs e)
        {
            // Only an empty path is rejected here; a missing folder is created later by
            // Directory.CreateDirectory in the worker.
            if (txtExportDir.Text == "")
            {
                MessageBox.Show(modSystem.myResource.GetString("FORM_ExportANS", "MSG_SelectEexportPath"), modSystem.myResource.GetString("General", "MSG_Title"), 
                                                                                                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }

            // At least one classroom and one subject must be checked, because GetExportExaminees
            // matches nobody when either list is empty.
            if (lstClassRoom.CheckedItems.Count == 0 || lstSubject.CheckedItems.Count == 0)
            {
                MessageBox.Show(modSystem.myResource.GetString("FORM_ExportANS", "MSG_SelectSource"), modSystem.myResource.GetString("General", "MSG_Title"), 
                                                                                                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }


            try
            {
                // A fresh StateObject resets mProcessCount and sMessage, so nothing carries over
                // from an earlier run.
                CycleObject = new StateObject();

                //***layout2
                CycleObject.sExportRoot = txtExportDir.Text.Trim();
                // Normalising to a trailing backslash lets bkw_DoWork append folder names with
                // plain concatenation.
                if (!CycleObject.sExportRoot.EndsWith(@"\"))
                    CycleObject.sExportRoot = CycleObject.sExportRoot + @"\";

                // Combo texts are copied now because the worker must not touch controls from its
                // thread.
                CycleObject.sLayer1 = cmbLayer1.Text;
                CycleObject.sLayer2 = cmbLayer2.Text;
                CycleObject.sLayer3 = cmbLayer3.Text;


                //***layout3
                CycleObject.ExportExaminees = GetExportExaminees();

                // An empty result is turned into an exception so it is logged and shown through
                // the same catch as other setup failures, and the worker never starts.
                if (CycleObject.ExportExaminees == null || CycleObject.ExportExaminees.Count == 0)
                {
                    throw new Exception(modSystem.myResource.GetString("FORM_ExportANS", "MSG_NoneData"));
                }

            }
            catch (Exception ex)
            {
                modSystem.myLog.WriteLog("x btnExportANS_Click() : " + ex.Message);
                MessageBox.Show(ex.Message, modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }


            //***Lock UI
            gbExportFrom.Enabled = false;
            // Both input groups stay disabled until bkw_RunWorkerCompleted, so the selections
            // cannot change while the worker runs.
            gbExportTo.Enabled = false;

            //***initialize progress
            tsProgressBar.Value = 0;
            // One progress step per examinee; bkw_ProgressChanged sets Value to the processed
            // count.
            tsProgressBar.Maximum = CycleObject.ExportExaminees.Count;

            bkw.RunWorkerAsync();
        }

        /// <summary>
        /// Runs on a worker thread and exports each selected examinee's answers. If the file
        /// {sSCRDir}{EXAMNO}\{DIRADD tail}\{ID}.7z exists, it is extracted; otherwise the folder of
        /// the same path without ".7z" is copied. The first exception stops the loop and is kept in
        /// sMessage, and the finally block always returns the state object.
        /// </summary>
        private void bkw_DoWork(object sender, DoWorkEventArgs e) 
        {
            string sFrom = "";
            string sTo = "";
            string sSubjectFolder = "";
            StringBuilder sBuilder = new StringBuilder();

            // The logged target shows the chosen layer texts, not the resolved folder names.
            modSystem.myLog.WriteLog("Export SkillANSFiles to " + CycleObject.sExportRoot +
                                                CycleObject.sLayer1 + @"\" +
                                                CycleObject.sLayer2 + @"\" +
                                                CycleObject.sLayer3 + @"\");
            try
            {
                // Progress is reported after each examinee, so mProcessCount shows how many
                // finished before any failure.
                foreach (Examinee myExaminee in CycleObject.ExportExaminees)
                {
                    sFrom = modSystem.myConfig.sSCRDir + 
                            myExaminee.EXAMNO + @"\" +
                            myExaminee.DIRADD.Substring(myExaminee.DIRADD.LastIndexOf("\\") + 1).Trim() + @"\" +
                            myExaminee.ID + ".7z";  //***主動解壓縮的答案檔名

                    // Layer mode "71": every examinee of a subject goes into one folder named
                    // after SubjectNo directly under the root, with no per-examinee folder.
                    if (CycleObject.sLayer1 == modSystem.myResource.GetString("FORM_ExportANS", LayerDescription["71"]))
                    {
                        //***匯出科目答案檔
                        sSubjectFolder = CycleObject.sExportRoot + myExaminee.SubjectNo + @"\"; 
                        // Creating the folder only when it is missing lets examinees of the same
                        // subject share it without deleting earlier output.
                        if (!Directory.Exists(sSubjectFolder))
                            Directory.CreateDirectory(sSubjectFolder);

                        if (File.Exists(sFrom))
                        {
                            sBuilder.AppendLine("..." + sFrom + " Extract to " + sSubjectFolder);
                            // The archive is unpacked straight into the shared subject folder, so
                            // content from several examinees ends up side by side.
                            ObraBex.Common.DoExtract(sFrom, sSubjectFolder, "");
                        }
                        else
                        {
                            //***複製答案檔
                            sFrom = modSystem.myConfig.sSCRDir + 
                                    myExaminee.EXAMNO + @"\" +
                                    myExaminee.DIRADD.Substring(myExaminee.DIRADD.LastIndexOf("\\") + 1).Trim() + @"\" +
                                    myExaminee.ID;

                            // A missing source folder yields an empty array, so the examinee is
                            // skipped without error and still counted. Only files inside the
                            // immediate subfolders of the ID folder are copied; files directly in
                            // the ID folder are not.
                            foreach (string temp in Directory.Exists(sFrom) ? Directory.GetDirectories(sFrom) : new string[0])
                            {
                                foreach (string file in Directory.GetFiles(temp))
                                {
                                    // Files are renamed EXAMNO_DIRADD tail_ID_original name so
                                    // different examinees don't clash in the shared folder. For
                                    // example, "E1_P03-1110_A123_ans.docx".
                                    sTo = sSubjectFolder + myExaminee.EXAMNO + "_" + 
                                                           myExaminee.DIRADD.Substring(myExaminee.DIRADD.LastIndexOf("\\") + 1).Trim() + "_" +
                                                           myExaminee.ID + "_" +
                                                           Path.GetFileName(file);

                                    sBuilder.AppendLine("..." + file + " Copy File to " + sTo);

                                    // File.Copy is called with overwrite true, so a file with the
                                    // same name from an earlier run is replaced.
                                    if (File.Exists(file))
                                    {
                                        File.Copy(file, sTo, true);
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        // Layer mode: the path is built as root, then each non-empty layer, then
                        // SEATNO_ID. For example, C:\Export\ with layers F601, 0900~1000 and
                        // P03-1110, seat 05 and ID A123, gives
                        // C:\Export\F601\0900~1000\P03-1110\05_A123.
                        sTo = CycleObject.sExportRoot;

                        //***解析第一層目錄名稱
                        if (GetFolderName(myExaminee, CycleObject.sLayer1) != "")
                        {
                            // A level whose GetFolderName result is "" (the last "no folder" item)
                            // is skipped, so the levels that follow move up one place.
                            sTo = sTo + GetFolderName(myExaminee, CycleObject.sLayer1) + @"\";
                        }

                        //***解析第二層目錄名稱
                        if (GetFolderName(myExaminee, CycleObject.sLayer2) != "")
                        {
                            sTo = sTo + GetFolderName(myExaminee, CycleObject.sLayer2) + @"\";
                        }

                        //***解析第三層目錄名稱
                        if (GetFolderName(myExaminee, CycleObject.sLayer3) != "")
                        {
                            sTo = sTo + GetFolderName(myExaminee, CycleObject.sLayer3) + @"\";
                        }

                        //***解析目的目錄名稱
                        sTo = sTo + string.Format("{0}_{1}", myExaminee.SEATNO, myExaminee.ID);

                        //***刪除過期目錄
                        if (Directory.Exists(sTo))
                            modSystem.DeleteFolder(sTo);

                        //***建立新目錄
                        Directory.CreateDirectory(sTo);

                        // The examinee's folder was just deleted and recreated, so the extracted
                        // or copied content replaces anything from earlier runs.
                        if (File.Exists(sFrom))
                        {
                            sBuilder.AppendLine("..." + sFrom + " Extract to " + sTo);
                            ObraBex.Common.DoExtract(sFrom, sTo, "");
                        }
                        else
                        {
                            //***複製答案檔
                            sFrom = modSystem.myConfig.sSCRDir + 
                                    myExaminee.EXAMNO + @"\" +
                                    myExaminee.DIRADD.Substring(myExaminee.DIRADD.LastIndexOf("\\") + 1).Trim() + @"\" +
                                    myExaminee.ID;

                            // The log line is written even when the source folder is missing and
                            // nothing is copied.
                            sBuilder.AppendLine("..." + sFrom + " Copy Folder to " + sTo);

                            if (Directory.Exists(sFrom))
                            {
                                //***複製子目錄下所有內容
                                modSystem.CopyFolder(sFrom, sTo);
                            }
                        }
                    }

                    // The count is increased before ReportProgress, so the progress handler sees
                    // this examinee as done.
                    CycleObject.mProcessCount++;
                    // The percentage argument is unused; bkw_ProgressChanged reads mProcessCount
                    // from the shared object. ReportProgress works because WorkerReportsProgress
                    // is enabled on bkw.
                    bkw.ReportProgress(0, CycleObject);
                }

            }
            catch (Exception ex)
            {
                // The exception is caught here rather than left to surface as e.Error, so only the
                // message is kept and the remaining examinees are not processed.
                CycleObject.sMessage = ex.Message;
            }
            finally
            {
                // All extract and copy lines go to the log in one write, even when the loop failed
                // part way.
                modSystem.myLog.WriteLog(sBuilder.ToString());

                sBuilder.Clear();
                // Setting the result in finally gives bkw_RunWorkerCompleted the state object on
                // both success and failure.
                e.Result = CycleObject;
            }
        }

        /// <summary>
        /// Runs on the UI thread for each ReportProgress call and moves the bar to the processed
        /// count.
        /// </summary>
        private void bkw_ProgressChanged(object sender, ProgressChangedEventArgs e) 
        {
            StateObject StateInfo = (StateObject)e.UserState;

            // Setting ProgressBar.Value above Maximum throws ArgumentOutOfRangeException, so
            // larger counts are ignored.
            if (StateInfo.mProcessCount <= tsProgressBar.Maximum)
                tsProgressBar.Value = StateInfo.mProcessCount;

            Application.DoEvents();
        }

        /// <summary>
        /// Runs on the UI thread after DoWork ends. It fills the bar, unlocks the input groups,
        /// then shows either the error or the completion message with the processed count.
        /// </summary>
        private void bkw_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e) 
        {
            StateObject StateInfo = (StateObject)e.Result;
            string sErrMeg = "";


            //***UnLock UI
            tsProgressBar.Value = tsProgressBar.Maximum;
            // The groups are re-enabled whether the run succeeded or not, so the user can change
            // settings and try again.
            gbExportFrom.Enabled = true;
            gbExportTo.Enabled = true;

            // An exception that escaped DoWork takes precedence over a message the worker stored
            // in sMessage.
            if (e.Error != null)
            {
                sErrMeg = e.Error.ToString();
            }
            else if (StateInfo.sMessage.ToString() != "")
            {
                sErrMeg = StateInfo.sMessage;
            }

            if (sErrMeg != "")
            {
                modSystem.myLog.WriteLog("frmExportANS.bkw_RunWorkerCompleted : " + sErrMeg);
                MessageBox.Show(sErrMeg, modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            else
            {
                // MSG_WorkDone is formatted with the processed count as argument {0}.
                MessageBox.Show(string.Format(modSystem.myResource.GetString("FORM_ExportANS", "MSG_WorkDone"), StateInfo.mProcessCount),
                                                modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information);

                // On success the export root is opened by passing the result of
                // modSystem.DesktopOpen to Process.Start, but only if the folder exists.
                if (Directory.Exists(StateInfo.sExportRoot))
                    Process.Start(modSystem.DesktopOpen(StateInfo.sExportRoot));
            }
        }

    }
}
