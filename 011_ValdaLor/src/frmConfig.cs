/*
 * Windows Forms dialog that edits an encrypted INI settings file, copies it to two service folders
 * and can restart two services named in modSystem.myConfig. LoadSetting decrypts the file into a
 * temporary plain-text copy, reads values from that copy into the controls and into in-memory
 * lists, then deletes the copy. The combo SelectionChangeCommitted handlers and the text-box Leave
 * handlers write user edits into those lists as they happen. btnOK_Click is shared by the save and
 * deploy buttons: it validates the form, takes a snapshot of the general controls through
 * SaveTempSetting, then runs SaveSetting and, for deploy, DeploySetting on worker threads, each
 * repeating the decrypt, write, encrypt cycle. The admin sections are loaded, shown and saved only
 * for privilege 99.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration;
using System.Configuration.Internal;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using ObraBex;

namespace ValdaLor
{
    public partial class frmConfig : baseForm
    {
        /// <summary>
        /// Per-class settings held in memory, one entry per cmbItemClass item and in the same
        /// order. LoadSetting builds the list, the per-class combo handlers change it and
        /// SaveSetting writes each entry to its own INI section. Entries are found by exact match
        /// on ItemClassName against cmbItemClass.Text, so names must stay in the upper-cased form
        /// the combo shows.
        /// </summary>
        private List<typeItemClass> _UpdatedItemClass;

        /// <summary>
        /// Port in effect at load time or at the last save, parsed from the displayed server name.
        /// btnOK_Click compares it with the newly saved port to decide whether to rewrite the
        /// service config and restart services, then stores the new port here so a second save with
        /// no change skips the restart.
        /// </summary>
        private string _MainURLPortOld;

        /// <summary>
        /// Entries from the numbered SkillExamOnline sections, loaded for every user. Element i
        /// belongs to section SkillExamOnline(i+1) and to item i of cmbSettingValue_1. Element 0 is
        /// also held by reference in the matching _UpdatedItemClass entry, so edits from either tab
        /// change the same object.
        /// </summary>
        private List<ExamOnlineConfig> SkillExamOnlineConfig { get; set; }

        /// <summary>
        /// Entries from the numbered SkillScoreOnline sections. It stays null unless the user has
        /// privilege 99, and SaveSetting skips it when null. Element i matches item i of
        /// cmbSettingValue_2.
        /// </summary>
        private List<ScoreOnlineConfig> scoreOnlineConfig { get; set; }

        public frmConfig()
        {
            // Must run first, because SetUILanguage assigns text and combo items to the controls
            // created here.
            InitializeComponent();

            // Fills every yes/no combo with YES at index 0 and NO at index 1. LoadSetting, the
            // handlers and SaveTempSetting all depend on that index order.
            SetUILanguage();
        }

        /// <summary>
        /// Runs after the constructor, so the combos already hold their localized items when
        /// LoadSetting selects indexes in them.
        /// </summary>
        private void frmConfig_Load(object sender, EventArgs e)
        {
            // Setting both limits to the current size stops the user from resizing the form.
            MaximumSize = Size;
            MinimumSize = Size;

            // 系統管理者
            tabSkillTest.Parent = null;
            // Detaching the tab page removes it from tabControl1. Only privilege 99 adds it back,
            // as the last tab, so other users never see the online-exam and scoring fields.
            if (modSystem.UserInfo.mPrivilege == 99)
            {
                tabSkillTest.Parent = tabControl1;
            }

            modSystem.myLog.WriteLog("frmConfig_Load(Privilege=" + modSystem.UserInfo.mPrivilege + ")");

            // LoadSetting makes the same privilege check itself, and it fills the admin fields
            // only for privilege 99.
            LoadSetting();
        }

        /// <summary>
        ///  Set UI by selected language
        /// </summary>
        private void SetUILanguage()
        {
            // Every caption is looked up in the FORM_SystemSettings resource section under the key
            // named in each call, so changing the language means editing resources, not this
            // method.
            Text = modSystem.myResource.GetString("FORM_SystemSettings", "FRM_Text");

            btnSave.Text = modSystem.myResource.GetString("FORM_SystemSettings", "BTN_Save");
            btnDeploy.Text = modSystem.myResource.GetString("FORM_SystemSettings", "BTN_Deploy");
            btnCancel.Text = modSystem.myResource.GetString("FORM_SystemSettings", "BTN_Cancel");

            tabGeneral.Text = modSystem.myResource.GetString("FORM_SystemSettings", "TAB_General");
            labUILanguage.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_UILanguage");
            labData.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_Data");
            labSCRCenter.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_SCRCenter");
            grpClient.Text = modSystem.myResource.GetString("FORM_SystemSettings", "GRP_Client");
            labServerName.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_ServerName");
            btnSetIP.Text = modSystem.myResource.GetString("FORM_SystemSettings", "BTN_SetIP");
            labPort.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_Port");
            labDefaultLogo.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_DefaultLogo");
            labBackground.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_Background");
            labSystemName.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_SystemName");
            labCheckEnv.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_CheckEnv");

            // The order matters: index 0 stands for YES and index 1 for NO. LoadSetting selects by
            // this rule, and SaveTempSetting writes "YES" only for index 0.
            cmbCheckEnv.Items.Clear();
            cmbCheckEnv.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_YES"));
            cmbCheckEnv.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_NO"));
            labRunProtect.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_RunProtect");

            cmbRunProtect.Items.Clear();
            cmbRunProtect.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_YES"));
            cmbRunProtect.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_NO"));
            labRunSecurityProxy.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_RunSecurityProxy");

            cmbRunSecurityProxy.Items.Clear();
            cmbRunSecurityProxy.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_YES"));
            cmbRunSecurityProxy.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_NO"));

            labUploadMethod.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_UploadMethod");

            cmbUploadMethod.Items.Clear();
            // Item index equals the integer saved as UploadMethod, so these two items must keep
            // this order.
            cmbUploadMethod.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_UploadMethod0"));
            cmbUploadMethod.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_UploadMethod1"));

            tabItemClass.Text = modSystem.myResource.GetString("FORM_SystemSettings", "TAB_ItemClass");
            labItemClass.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_ItemClass");

            // The resource text is a format string. Here its placeholder is filled with an empty
            // string; cmbItemClass_SelectionChangeCommitted fills it later with a bracketed class
            // label.
            grpItemClass.Text = string.Format(modSystem.myResource.GetString("FORM_SystemSettings", "GRP_ItemClass"), "");
            labScorePaper.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_ScorePaper");
            cmbScorePaper.Items.Clear();
            // Indexes 0, 1 and 2 are the PrintScorePaper values.
            // cmbItemClass_SelectionChangeCommitted converts the stored string straight to this
            // index, and cmbScorePaper_SelectionChangeCommitted stores the index back as text.
            cmbScorePaper.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_NoneScorePaper"));
            cmbScorePaper.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_GenerateScorePaper"));
            cmbScorePaper.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_PrintScorePaper"));
            labScoreByRounding.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_ScoreByRounding");

            cmbScoreByRounding.Items.Clear();
            cmbScoreByRounding.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_YES"));
            cmbScoreByRounding.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_NO"));
            labViewScoreOnEndUI.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_ViewScoreOnEndUI");

            cmbViewScoreOnEndUI.Items.Clear();
            cmbViewScoreOnEndUI.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_YES"));
            cmbViewScoreOnEndUI.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_NO"));
            labViewScoreDetail.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_ViewScoreDetail");

            cmbViewScoreDetail.Items.Clear();
            cmbViewScoreDetail.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_YES"));
            cmbViewScoreDetail.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_NO"));

            cmbShowScoreSummary.Items.Clear();
            // Index 0 shows neither score, 1 turns on ShowScore and 2 turns on ShowScoreSummary.
            // The two handlers that read or write this combo depend on this order.
            cmbShowScoreSummary.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_NotShowScore"));
            cmbShowScoreSummary.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_ShowScore"));
            cmbShowScoreSummary.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_ShowScoreSummary"));

            grbSkillExamOnline.Text = modSystem.myResource.GetString("FORM_SystemSettings", "GRP_SkillExamOnline");
            // Base caption only. When an entry with online config is selected,
            // cmbItemClass_SelectionChangeCommitted puts that entry's DisplayName in front of it.
            labSkillExamOnline.Text = modSystem.myResource.GetString("FORM_SystemSettings", "CMB_SkillExamOnline");

            // YES at index 0 and NO at index 1. cmbSkillExamOnline_SelectionChangeCommitted maps
            // them to UseStatus.
            cmbSkillExamOnline.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_YES"));
            cmbSkillExamOnline.Items.Add(modSystem.myResource.GetString("FORM_SystemSettings", "CMB_NO"));

            tabSkillTest.Text = modSystem.myResource.GetString("FORM_SystemSettings", "TAB_SkillTest");
            // Captions for the admin tab, which is shown only for privilege 99.
            admingrb1.Text = modSystem.myResource.GetString("FORM_SystemSettings", "GRP_Admin1");
            labSettingName_1.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_SettingName_1");
            labSetting_1_1.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_Setting_1_1");
            labSetting_1_2.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_Setting_1_2");
            labSetting_1_3.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_Setting_1_3");

            admingrb2.Text = modSystem.myResource.GetString("FORM_SystemSettings", "GRP_Admin2");
            labSettingName_2.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_SettingName_2");
            labSetting_2_1.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_Setting_2_1");
            labSetting_2_2.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_Setting_2_2");
            labSetting_2_3.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_Setting_2_3");
            labSetting_2_4.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_Setting_2_4");
            labSetting_2_5.Text = modSystem.myResource.GetString("FORM_SystemSettings", "LAB_Setting_2_5");
        }

        /// <summary>
        /// 讀取設定
        /// </summary>
        private void LoadSetting()
        {
            // Read BELVIFENExam.ini
            var txtConfigFile = File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory + "BELVIFENExam.ini", Encoding.ASCII); //(無BOM)

            // 2016/09/01 - Configration file encryptor
            var sTempFile = Path.GetTempFileName();
            // The stored file is encrypted. Common.StringDecrypt turns it into plain INI text in a
            // new temp file, so that every GetExamSetting call below can read sections and keys by
            // file name. The copy is deleted at the end of this method.
            File.WriteAllText(sTempFile, Common.StringDecrypt(txtConfigFile), Encoding.ASCII); //(無BOM)

            // UI語言
            var myList = ObraBex.Common.GetExamSetting("Initialize", "UILanguageList", "en-us|zh-tw", sTempFile).Split('|');
            // The list text is split on '|'. Empty parts are skipped, so "en-us|zh-tw|" still
            // yields two items. The item equal to modSystem.myConfig.sUILanguage becomes selected.
            // If none matches, nothing is selected, and SaveTempSetting then saves an empty
            // cmbUILanguage.Text.
            cmbUILanguage.Items.Clear();
            foreach (var dr in myList)
            {
                if (dr == "") continue;
                cmbUILanguage.Items.Add(dr);
                if (modSystem.myConfig.sUILanguage == dr)
                {
                    // Find index
                    cmbUILanguage.SelectedIndex = cmbUILanguage.Items.Count - 1;
                }
            }

            // 資料路徑
            txtData.Text = Common.GetExamSetting("ExamMang", "DataFolder", @"C:\BELVIFEN\ValdaLor\DATA\", sTempFile);
            // The built-in paths apply only when the key is absent. Both values are later tested
            // with Directory.Exists before any save.
            txtSCRCenter.Text = Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\BELVIFEN\SCRCenter\", sTempFile);

            // 伺服器位址
            txtServerName.Text = ShowServerName(Common.GetExamSetting("WebAPI", "MainURL", "", sTempFile));
            if (txtServerName.Text.Replace("http://", "").LastIndexOf(":") > 0)
            {
                _MainURLPortOld = txtServerName.Text.Substring(txtServerName.Text.Replace("http://", "").LastIndexOf(":") + 1);
            }
            else
            {
                _MainURLPortOld = "80";
            }

            // Local Port
            txtPort.Text = ObraBex.Common.GetExamSetting("ExamClient", "LocalPort", "80", sTempFile);

            // 認證類別
            var ItemClassList = ObraBex.Common.GetExamSetting("Initialize", "ItemClass", "TQC|ITE|DTL|CHM|RSG|TLT|IAFT|BBB|OPC", sTempFile).Split('|');
            // The comparison below upper-cases both sides, so the file may spell DefaultLogo or
            // the class list in any case.
            var sDefaultLogo = ObraBex.Common.GetExamSetting("ExamClient", "DefaultLogo", "TQC", sTempFile);
            cmbDefaultLogo.Items.Clear();
            cmbItemClass.Items.Clear();
            // Each non-empty key is added, upper-cased, to both cmbItemClass and cmbDefaultLogo in
            // the same order. cmbDefaultLogo selects the item matching DefaultLogo. With no match
            // it stays unselected, and SaveTempSetting then saves an empty DefaultLogo.
            foreach (var item in ItemClassList)
            {
                if (item == "") continue;

                // 認證類別
                cmbItemClass.Items.Add(item.ToUpper());

                // 預設認證背景
                cmbDefaultLogo.Items.Add(item.ToUpper());
                if (sDefaultLogo.ToUpper() == item.ToUpper())
                {
                    // Find index
                    cmbDefaultLogo.SelectedIndex = cmbDefaultLogo.Items.Count - 1;
                }
            }

            // 指定認證背景圖檔
            txtSpecifiedBackgrond.Text = Common.GetExamSetting("ExamClient", "SpecifiedBackgrondImage", "", sTempFile);

            // 指定系統名稱圖檔
            txtSpecifiedSysName.Text = Common.GetExamSetting("ExamClient", "SpecifiedSysNameImage", "", sTempFile);

            // 顯示測驗環境檢查
            if (Common.GetExamSetting("ExamClient", "CheckEnvironment", "NO", sTempFile) == "NO")
            {
                // Only the exact text "NO" selects the NO item. Any other stored value, such as
                // "no" or "YES", selects index 0. The two settings below follow the same rule.
                cmbCheckEnv.SelectedIndex = 1;
            }
            else
            {
                cmbCheckEnv.SelectedIndex = 0;
            }

            // 執行防弊程式
            if (Common.GetExamSetting("ExamClient", "RunProtect", "NO", sTempFile) == "NO")
            {
                cmbRunProtect.SelectedIndex = 1;
            }
            else
            {
                cmbRunProtect.SelectedIndex = 0;
            }

            // 12/30/2019, 執行網路防弊程式
            if (Common.GetExamSetting("ExamClient", "RunSecurityProxy", "NO", sTempFile) == "NO")
            {
                cmbRunSecurityProxy.SelectedIndex = 1;
            }
            else
            {
                cmbRunSecurityProxy.SelectedIndex = 0;
            }

            // 09/01/2021, 作答檔上傳方式
            cmbUploadMethod.SelectedIndex = Convert.ToInt32(Common.GetExamSetting("ExamClient", "UploadMethod", "0"));

            // 12/5/2019，術科網路化 By TQC專用
            SkillExamOnlineConfig = GetSkillExamOnlineConfig(sTempFile);

            // 新增或修改的認證類別
            _UpdatedItemClass = new List<typeItemClass>();

            // 成績單產生及列印:
            // 0=不需產生;
            // 1=產生成績單電子檔;
            // 2=列印成績單
            // 認證類別：TQC, TQC+
            // 認證類別：ITE, EEC
            for (int i = 0, loopTo = cmbItemClass.Items.Count - 1; i <= loopTo; i++)
            {
                // The loop reads cmbItemClass.Items rather than the raw list, so keys are already
                // upper-cased and free of empty parts. Each key names its own INI section. Missing
                // keys default to PrintScorePaper "0", ScoreByRounding "NO" and "YES" for the four
                // view flags.
                var oItemClass = new typeItemClass();
                var sKey = cmbItemClass.Items[i].ToString();
                oItemClass.ItemClassName = sKey;
                oItemClass.PrintScorePaper = Common.GetExamSetting(sKey, "PrintScorePaper", "0", sTempFile);
                oItemClass.ScoreByRounding = Common.GetExamSetting(sKey, "ScoreByRounding", "NO", sTempFile);
                oItemClass.ViewScoreOnEndUI = Common.GetExamSetting(sKey, "ViewScoreOnEndUI", "YES", sTempFile);
                oItemClass.ViewScoreDetail = Common.GetExamSetting(sKey, "ViewScoreDetail", "YES", sTempFile);
                oItemClass.ShowScoreSummary = Common.GetExamSetting(sKey, "ShowScoreSummary", "YES", sTempFile);
                oItemClass.ShowScore = Common.GetExamSetting(sKey, "ShowScore", "YES", sTempFile);

                // TQC 主單位要求，將術科網路連線測驗的設定，改在各個TQC項目的最後
                if (sKey == "TQC" && SkillExamOnlineConfig.Count > 0)
                {
                    // Only the one hard-coded class key gets the first SkillExamOnline entry, and
                    // it gets the same object, not a copy. When the list is empty, the entry keeps
                    // a null config and its online group stays hidden.
                    oItemClass.myExamOnlineConfig = SkillExamOnlineConfig[0];
                }

                // A key listed twice gives two entries with the same name. The handlers edit only
                // the first one they find with FirstOrDefault, while SaveSetting writes every
                // entry in list order.
                _UpdatedItemClass.Add(oItemClass);
            }

            // 程式設計，師生網路線上評分
            scoreOnlineConfig = null;
            // Admin-only block. For other users scoreOnlineConfig stays null and both admin combos
            // stay empty.
            if (modSystem.UserInfo.mPrivilege == 99)
            {

                // 術科測驗的網路連線測驗
                cmbSettingValue_1.Items.Clear();
                foreach (var item in SkillExamOnlineConfig)
                {
                    // Items are added in list order, so combo index equals list index. Every admin
                    // handler relies on this to index SkillExamOnlineConfig.
                    cmbSettingValue_1.Items.Add(item.DisplayName);
                }

                // 術科測驗的網路連線測驗=>固定選擇第一項
                if (cmbSettingValue_1.Items.Count > 0)
                {
                    // Setting SelectedIndex in code does not raise SelectionChangeCommitted, the
                    // only event this combo handles, so the fields for the first entry are filled
                    // here by hand.
                    cmbSettingValue_1.SelectedIndex = 0;
                    labSettingValue_1_1.Text = SkillExamOnlineConfig[0].ItemClassNo;
                    txtSettingValue_1_2.Text = SkillExamOnlineConfig[0].SubjectNo;
                    txtSettingValue_1_3.Text = SkillExamOnlineConfig[0].ExamPath;
                }

                // 程式設計，師生網路線上評分
                cmbSettingValue_2.Items.Clear();
                // Read only for privilege 99. SaveSetting writes this list back only when it is
                // not null.
                scoreOnlineConfig = GetSkillScoreOnlineConfig(sTempFile);
                foreach (var item in scoreOnlineConfig)
                {
                    cmbSettingValue_2.Items.Add(item.DisplayName);
                }
                if (cmbSettingValue_2.Items.Count > 0)
                {
                    // cmbSettingValue_2 handles SelectedIndexChanged, which this assignment does
                    // raise, so its handler has already filled these fields; the lines below set
                    // the same values again.
                    cmbSettingValue_2.SelectedIndex = 0;
                    labSettingValue_2_1.Text = scoreOnlineConfig[0].ItemClassNo;
                    txtSettingValue_2_2.Text = scoreOnlineConfig[0].PaperNo;
                    txtSettingValue_2_3.Text = scoreOnlineConfig[0].ScoreOnlinePath;
                    txtSettingValue_2_4.Text = scoreOnlineConfig[0].ScoreResult;
                    txtSettingValue_2_5.Text = scoreOnlineConfig[0].ScoreClear;
                }
            }

            // 移除暫存檔
            if (File.Exists(sTempFile))
            {
                // The plain-text copy is deleted only after every read above has used it.
                File.Delete(sTempFile);
            }
        }

        /// <summary>
        /// 12/5/2019, 取得術科測驗及評分網址
        /// </summary>
        /// <param name="sTempFile"></param>
        /// <returns></returns>
        private static List<ExamOnlineConfig> GetSkillExamOnlineConfig(string sTempFile)
        {
            // Count is read from the unnumbered SkillExamOnline section, and entries from
            // SkillExamOnline1 to SkillExamOnlineN. Example: Count=2 reads SkillExamOnline1 and
            // SkillExamOnline2. A missing Count gives "0" and an empty list. A non-numeric Count
            // makes Convert.ToInt32 throw FormatException.
            var Result = new List<ExamOnlineConfig>();
            var sKey = "SkillExamOnline";
            var iCount = Convert.ToInt32(Common.GetExamSetting(key: sKey, settingName: "Count", defaultValue: "0", settingFileName: sTempFile));
            for (int i = 1, loopTo = iCount; i <= loopTo; i++)
            {
                var oItem = new ExamOnlineConfig();
                oItem.ItemClassNo = Common.GetExamSetting(key: sKey + i.ToString(), settingName: "ItemClassNo", defaultValue: "", settingFileName: sTempFile);
                oItem.SubjectNo = Common.GetExamSetting(key: sKey + i.ToString(), settingName: "SubjectNo", defaultValue: "", settingFileName: sTempFile);
                oItem.ButtonImage = Common.GetExamSetting(key: sKey + i.ToString(), settingName: "ButtonImage", defaultValue: "", settingFileName: sTempFile);
                oItem.ExamPath = Common.GetExamSetting(key: sKey + i.ToString(), settingName: "ExamPath", defaultValue: "", settingFileName: sTempFile);
                oItem.HMACKey = Common.GetExamSetting(key: sKey + i.ToString(), settingName: "HMACKey", defaultValue: "", settingFileName: sTempFile);
                oItem.UseStatus = Common.GetExamSetting(key: sKey + i.ToString(), settingName: "UseStatus", defaultValue: "NO", settingFileName: sTempFile);
                oItem.DisplayName = Common.GetExamSetting(key: sKey + i.ToString(), settingName: "DisplayName", defaultValue: "", settingFileName: sTempFile);
                // UseStatus defaults to "NO"; every other missing field defaults to an empty
                // string.
                Result.Add(oItem);
            }

            return Result;
        }

        /// <summary>
        /// 12/5/2019, 儲存術科網路連線測驗的使用狀態
        /// </summary>
        /// <param name="mIndex"></param>
        /// <param name="oValue"></param>
        /// <param name="sTempFile"></param>
        private static void SaveSkillExamOnlineConfig(int mIndex, ExamOnlineConfig oValue, string sTempFile)
        {
            // Turns the zero-based list index into the one-based section name, so index 0 writes
            // to SkillExamOnline1. Only UseStatus is written here; SubjectNo and ExamPath are
            // written in SaveSetting's admin block.
            Common.SetExamSetting(key: "SkillExamOnline" + (mIndex + 1).ToString(), settingName: "UseStatus",
                                  settingValue: oValue.UseStatus, settingFileName: sTempFile);
        }

        /// <summary>
        /// 12/29/2019, 取得伺服器上評分連線資訊
        /// </summary>
        /// <param name="sTempFile"></param>
        /// <returns></returns>
        private static List<ScoreOnlineConfig> GetSkillScoreOnlineConfig(string sTempFile)
        {
            // Uses the same numbered layout as GetSkillExamOnlineConfig under SkillScoreOnline.
            // Count=3 reads SkillScoreOnline1 through SkillScoreOnline3, and a missing Count gives
            // an empty list.
            var Result = new List<ScoreOnlineConfig>();
            var sKey = "SkillScoreOnline";
            var iCount = Convert.ToInt32(Common.GetExamSetting(key: sKey, settingName: "Count", defaultValue: "0", settingFileName: sTempFile));
            for (int i = 1, loopTo = iCount; i <= loopTo; i++)
            {
                var oItem = new ScoreOnlineConfig();
                oItem.ItemClassNo = Common.GetExamSetting(key: sKey + i.ToString(), settingName: "ItemClassNo", defaultValue: "", settingFileName: sTempFile);
                oItem.PaperNo = Common.GetExamSetting(key: sKey + i.ToString(), settingName: "PaperNo", defaultValue: "", settingFileName: sTempFile);
                oItem.ScoreOnlinePath = Common.GetExamSetting(key: sKey + i.ToString(), settingName: "ScoreOnlinePath", defaultValue: "", settingFileName: sTempFile);
                oItem.ScoreResult = Common.GetExamSetting(key: sKey + i.ToString(), settingName: "ScoreResult", defaultValue: "", settingFileName: sTempFile);
                oItem.ScoreClear = Common.GetExamSetting(key: sKey + i.ToString(), settingName: "ScoreClear", defaultValue: "", settingFileName: sTempFile);
                oItem.DisplayName = Common.GetExamSetting(key: sKey + i.ToString(), settingName: "DisplayName", defaultValue: "", settingFileName: sTempFile);
                Result.Add(oItem);
            }

            return Result;
        }

        /// <summary>
        /// 修改MainURLPort
        /// </summary>
        /// <param name="sFilePath"></param>
        /// <param name="sLocalPort"></param>
        private void SaveExamServiceSettings(string sFilePath, string sLocalPort)
        {
            // 改CSFExamOSvc.exe.config
            var configMap = new ExeConfigurationFileMap();
            // Opens the file at the given path as an executable's configuration, overwrites the
            // appSettings "Port" value and saves it in place. btnOK_Click passes the port parsed
            // from MainURL. If the file has no "Port" entry, the indexer returns null and the
            // assignment throws.
            configMap.ExeConfigFilename = sFilePath;
            var configFile = ConfigurationManager.OpenMappedExeConfiguration(configMap, ConfigurationUserLevel.None);

            // 連接埠起始值
            configFile.AppSettings.Settings["Port"].Value = sLocalPort;
            configFile.Save();
        }

        private void SaveSetting(typeConfig myConfig)
        {
            // Runs on a worker thread started by btnOK_Click. It reads only myConfig, the
            // in-memory lists and modSystem, never a control.
            modSystem.myLog.WriteLog("Save BELVIFENExam.ini");

            // 取得BELVIFENExam.ini位置
            var sConfigurationFilePath = AppDomain.CurrentDomain.BaseDirectory + "BELVIFENExam.ini";

            // 讀取BELVIFENExam.ini內容
            var txtConfigFile = File.ReadAllText(sConfigurationFilePath, Encoding.ASCII); // (無BOM)

            // 2016/09/01 - Configration file encryptor
            var sTempFile = Path.GetTempFileName();
            // Uses the same decrypt-to-temp cycle as LoadSetting. Keys are set in the plain copy,
            // which is then read back and encrypted over the original.
            File.WriteAllText(sTempFile, Common.StringDecrypt(txtConfigFile), Encoding.ASCII); // (無BOM)

            // 存入BELVIFENExam.ini相關設定
            Common.SetExamSetting("Initialize", "UILanguage", myConfig.UILanguage, sTempFile);
            // Data and SCRCenter paths are written exactly as typed, minus surrounding spaces. The
            // folder picker adds a trailing backslash, but typed text may lack one.
            Common.SetExamSetting("ExamMang", "DataFolder", myConfig.DataPath, sTempFile);
            Common.SetExamSetting("ExamMang", "SCRCenterFolder", myConfig.SCRCenterPath, sTempFile);
            Common.SetExamSetting("WebAPI", "MainURL", myConfig.MainURL, sTempFile);
            Common.SetExamSetting("ExamClient", "LocalPort", myConfig.LocalPort, sTempFile);
            Common.SetExamSetting("ExamClient", "DefaultLogo", myConfig.DefaultLogo, sTempFile);
            Common.SetExamSetting("ExamClient", "SpecifiedBackgrondImage", myConfig.SpecifiedBackgrondImage, sTempFile);
            Common.SetExamSetting("ExamClient", "SpecifiedSysNameImage", myConfig.SpecifiedSysNameImage, sTempFile);
            Common.SetExamSetting("ExamClient", "CheckEnvironment", myConfig.CheckEnvironment, sTempFile);
            Common.SetExamSetting("ExamClient", "RunProtect", myConfig.RunProtect, sTempFile);
            Common.SetExamSetting("ExamClient", "RunSecurityProxy", myConfig.RunSecurityProxy, sTempFile);
            // The combo index is stored as text, so item 1 becomes "1". LoadSetting uses that
            // number as an index again.
            Common.SetExamSetting("ExamClient", "UploadMethod", myConfig.mUploadMethod.ToString(), sTempFile);

            // 認證組態
            foreach (var item in _UpdatedItemClass)
            {
                // Each entry writes to the section named by its class key, which creates the
                // section if the key was newly added to the class list.
                var sKey = item.ItemClassName;
                Common.SetExamSetting(sKey, "PrintScorePaper", item.PrintScorePaper, sTempFile);
                Common.SetExamSetting(sKey, "ScoreByRounding", item.ScoreByRounding, sTempFile);
                Common.SetExamSetting(sKey, "ViewScoreOnEndUI", item.ViewScoreOnEndUI, sTempFile);
                Common.SetExamSetting(sKey, "ViewScoreDetail", item.ViewScoreDetail, sTempFile);
                Common.SetExamSetting(sKey, "ShowScoreSummary", item.ShowScoreSummary, sTempFile);
                Common.SetExamSetting(sKey, "ShowScore", item.ShowScore, sTempFile);

                // 術科測驗及評分連線資訊
                if (sKey == "TQC" && item.myExamOnlineConfig != null)
                {
                    // Only the hard-coded class writes UseStatus, and always to SkillExamOnline1,
                    // matching the element 0 it was given in LoadSetting.
                    SaveSkillExamOnlineConfig(0, item.myExamOnlineConfig, sTempFile);
                }
            }

            // 系統管理者，修改術科測驗及評分連線資訊
            if (modSystem.UserInfo.mPrivilege == 99)
            {
                // 術科測驗及評分連線資訊
                if (SkillExamOnlineConfig != null)
                {
                    // i is one-based to match the section names, and element i-1 supplies the
                    // values. Only SubjectNo and ExamPath are written; ItemClassNo, ButtonImage,
                    // HMACKey and DisplayName are only read on this form.
                    var sKey = "SkillExamOnline";
                    for (int i = 1, loopTo = SkillExamOnlineConfig.Count; i <= loopTo; i++)
                    {
                        Common.SetExamSetting(key: sKey + i.ToString(), settingName: "SubjectNo", settingValue: SkillExamOnlineConfig[i - 1].SubjectNo, settingFileName: sTempFile);
                        Common.SetExamSetting(key: sKey + i.ToString(), settingName: "ExamPath", settingValue: SkillExamOnlineConfig[i - 1].ExamPath, settingFileName: sTempFile);
                    }
                }

                // 12/29/2019, 程式設計，師生網路線上評分 
                if (scoreOnlineConfig != null)
                {
                    // Same pattern as the block above. ItemClassNo and DisplayName are not written
                    // back.
                    var sKey = "SkillScoreOnline";
                    for (int i = 1, loopTo1 = scoreOnlineConfig.Count; i <= loopTo1; i++)
                    {
                        Common.SetExamSetting(key: sKey + i.ToString(), settingName: "PaperNo", settingValue: scoreOnlineConfig[i - 1].PaperNo, settingFileName: sTempFile);
                        Common.SetExamSetting(key: sKey + i.ToString(), settingName: "ScoreOnlinePath", settingValue: scoreOnlineConfig[i - 1].ScoreOnlinePath, settingFileName: sTempFile);
                        Common.SetExamSetting(key: sKey + i.ToString(), settingName: "ScoreResult", settingValue: scoreOnlineConfig[i - 1].ScoreResult, settingFileName: sTempFile);
                        Common.SetExamSetting(key: sKey + i.ToString(), settingName: "ScoreClear", settingValue: scoreOnlineConfig[i - 1].ScoreClear, settingFileName: sTempFile);
                    }
                }
            }

            // 寫入BELVIFENExam.ini
            // 2016/09/01 - Configration file encryptor
            txtConfigFile = File.ReadAllText(sTempFile, Encoding.ASCII); // (無BOM)
            // Writes the edited text back encrypted over the original file, with the same encoding
            // used to read it.
            File.WriteAllText(sConfigurationFilePath, Common.StringEncrypt(txtConfigFile), Encoding.ASCII); // (無BOM)

            // 移除暫存檔
            if (File.Exists(sTempFile))
            {
                File.Delete(sTempFile);
            }

            // 複製一份到ExamOSvc.exe以及到ScoreService資料夾
            var sSourceFilePath = AppDomain.CurrentDomain.BaseDirectory + "BELVIFENExam.ini";
            // The paths are joined by plain concatenation, so sExamServicePath and
            // sScoreServicePath must end with a path separator. Each copy overwrites the file
            // already in that folder.
            var sDestinationFilePath = modSystem.myConfig.sExamServicePath + "BELVIFENExam.ini";
            File.Copy(sSourceFilePath, sDestinationFilePath, true);
            sDestinationFilePath = modSystem.myConfig.sScoreServicePath + "BELVIFENExam.ini";
            File.Copy(sSourceFilePath, sDestinationFilePath, true);
        }

        /// <summary>
        /// 發佈EXE更新及BMP更新
        /// </summary>
        private void DeploySetting(typeConfig tempConfig)
        {
            // 確認發佈路徑是否存在
            var sDeployPath = modSystem.myConfig.sDataDir + @"UPDATE\";
            // sDataDir is joined by concatenation, so it must end with a backslash. When the data
            // path changed, btnOK_Click has already set sDataDir to the new value, so the deploy
            // goes into the new folder.
            if (!Directory.Exists(sDeployPath))
            {
                Directory.CreateDirectory(sDeployPath);
            }

            // 確認log更新紀錄路徑
            if (!Directory.Exists(modSystem.myConfig.sDataDir + @"UpdateLog\"))
            {
                // Only the UpdateLog folder is created here; nothing in this method writes to it.
                Directory.CreateDirectory(modSystem.myConfig.sDataDir + @"UpdateLog\");
            }

            // 複製ini到指定位置
            File.Copy(AppDomain.CurrentDomain.BaseDirectory + "BELVIFENExam.ini", sDeployPath + "BELVIFENExam.ini", true);

            // 檢查上傳背景圖片及系統名稱
            sDeployPath += @"BMP\UserDefined\";
            // Reused for both image copies. Each image keeps its file name under
            // UPDATE\BMP\UserDefined\, so two images with the same file name end up as one file,
            // the second copy winning.
            var sDeployFilePath = "";
            // Copies an image only when a path is set and the file exists. btnOK_Click has already
            // rejected a set path that does not exist.
            if (tempConfig.SpecifiedBackgrondImage != "" && File.Exists(tempConfig.SpecifiedBackgrondImage))
            {
                if (!Directory.Exists(sDeployPath))
                {
                    Directory.CreateDirectory(sDeployPath);
                }

                sDeployFilePath = sDeployPath + Path.GetFileName(tempConfig.SpecifiedBackgrondImage);
                File.Copy(tempConfig.SpecifiedBackgrondImage, sDeployFilePath, true);
            }

            if (tempConfig.SpecifiedSysNameImage != "" && File.Exists(tempConfig.SpecifiedSysNameImage))
            {
                if (!Directory.Exists(sDeployPath))
                {
                    Directory.CreateDirectory(sDeployPath);
                }

                sDeployFilePath = sDeployPath + Path.GetFileName(tempConfig.SpecifiedSysNameImage);
                File.Copy(tempConfig.SpecifiedSysNameImage, sDeployFilePath, true);
            }

            // 刪除原有UPDATE.7z
            sDeployPath = modSystem.myConfig.sDataDir + "UPDATE.7z";
            // Removes an existing UPDATE.7z from the data folder.
            if (File.Exists(sDeployPath))
            {
                File.Delete(sDeployPath);
            }
        }

        /// <summary>
        /// 儲存設定
        /// </summary>
        /// <returns></returns>
        private typeConfig SaveTempSetting()
        {
            // Runs on the UI thread before any Task.Run, copying control values into a plain
            // object that SaveSetting and DeploySetting can read from worker threads.
            var myConfig = new typeConfig();

            // 一般設定
            myConfig.UILanguage = cmbUILanguage.Text;
            myConfig.DataPath = txtData.Text.Trim();
            myConfig.SCRCenterPath = txtSCRCenter.Text.Trim();
            myConfig.MainURL = SaveServerName(txtServerName.Text.Trim());
            var sHostPort = myConfig.MainURL.Replace("http://", "");
            if (sHostPort.LastIndexOf(":") > 0)
            {
                myConfig.MainURLPort = sHostPort.Substring(sHostPort.LastIndexOf(":") + 1);
                myConfig.MainURLPort = myConfig.MainURLPort.Replace("/", "");
            }
            else
            {
                myConfig.MainURLPort = "80";
            }

            myConfig.LocalPort = txtPort.Text.Trim();
            myConfig.DefaultLogo = cmbDefaultLogo.Text;
            myConfig.SpecifiedBackgrondImage = txtSpecifiedBackgrond.Text;
            myConfig.SpecifiedSysNameImage = txtSpecifiedSysName.Text;
            // Index 0 saves "YES". NO, or no selection at -1, saves "NO".
            myConfig.CheckEnvironment = cmbCheckEnv.SelectedIndex == 0 ? "YES" : "NO";
            myConfig.RunProtect = cmbRunProtect.SelectedIndex == 0 ? "YES" : "NO";
            myConfig.RunSecurityProxy = cmbRunSecurityProxy.SelectedIndex == 0 ? "YES" : "NO";

            // 09/01/2021, 作答檔上傳方式
            myConfig.mUploadMethod = cmbUploadMethod.SelectedIndex;
            return myConfig;
        }

        /// <summary>
        /// Turns the displayed host into the stored URL form that ShowServerName reverses.
        /// </summary>
        private string SaveServerName(string sInput)
        {
            var Result = sInput;
            if (Result == "")
            {
                return "";
            }

            if (!Result.ToLower().StartsWith("http://"))
            {
                Result = "http://" + Result;
            }

            if (!Result.EndsWith("/"))
            {
                Result = Result + "/";
            }

            return Result;
        }

        /// <summary>
        /// Turns the stored URL into the short form shown in txtServerName.
        /// </summary>
        private string ShowServerName(string sInput)
        {
            var Result = sInput;
            if (Result == "")
            {
                return "";
            }

            if (Result.ToLower().StartsWith("http://"))
            {
                Result = Result.Substring(7);
            }

            if (Result.EndsWith(":80/"))
            {
                Result = Result.Replace(":80/", "");
            }

            if (Result.EndsWith("/"))
            {
                Result = Result.Replace("/", "");
            }

            return Result;
        }

        private void cmbItemClass_SelectionChangeCommitted(object sender, EventArgs e)
        {
            // Raised only by a user selection, never by code. It loads the chosen entry's stored
            // strings into the detail combos, and the other handlers write changes back.
            var sSection = cmbItemClass.Text;
            if (sSection == "")
                return;

            // grp顯示 - TQC, TQC+
            var sDisplay = sSection;
            // Keys that start with either of the two checked prefixes share a caption naming both
            // related classes. Any other key is shown as it is.
            if (sDisplay.StartsWith("TQC"))
            {
                sDisplay = "TQC, TQC+";
            }
            else if (sDisplay.StartsWith("ITE"))
            {
                sDisplay = "ITE, EEC";
            }

            grpItemClass.Text = string.Format(modSystem.myResource.GetString("FORM_SystemSettings", "GRP_ItemClass"), "[" + sDisplay + "]");
            // The name comes from the same combo that built _UpdatedItemClass, so a match exists
            // for every item.
            var ItemClass = _UpdatedItemClass.Where(x => x.ItemClassName == sSection).FirstOrDefault();
            // The stored string is used directly as the combo index: "2" selects the third item. A
            // value outside 0 to 2 makes the SelectedIndex setter throw
            // ArgumentOutOfRangeException.
            var mIndex = Convert.ToInt32(ItemClass.PrintScorePaper);
            cmbScorePaper.SelectedIndex = mIndex;
            // Here only "NO" selects NO. For the two view flags below, only "YES" selects YES.
            if (ItemClass.ScoreByRounding == "NO")
            {
                cmbScoreByRounding.SelectedIndex = 1;
            }
            else
            {
                cmbScoreByRounding.SelectedIndex = 0;
            }

            if (ItemClass.ViewScoreOnEndUI == "YES")
            {
                cmbViewScoreOnEndUI.SelectedIndex = 0;
            }
            else
            {
                cmbViewScoreOnEndUI.SelectedIndex = 1;
            }

            // When both ShowScoreSummary and ShowScore are "YES", the summary wins with index 2.
            // With detail off, the summary combo is cleared and disabled, matching the rule in
            // cmbViewScoreDetail_SelectionChangeCommitted.
            if (ItemClass.ViewScoreDetail == "YES")
            {
                cmbViewScoreDetail.SelectedIndex = 0;
                cmbShowScoreSummary.Enabled = true;
                if (ItemClass.ShowScoreSummary == "YES")
                {
                    cmbShowScoreSummary.SelectedIndex = 2;
                }
                else if (ItemClass.ShowScore == "YES")
                {
                    cmbShowScoreSummary.SelectedIndex = 1;
                }
                else
                {
                    cmbShowScoreSummary.SelectedIndex = 0;
                }
            }
            else
            {
                cmbViewScoreDetail.SelectedIndex = 1;
                cmbShowScoreSummary.SelectedIndex = -1;
                cmbShowScoreSummary.Enabled = false;
            }

            // TQC是否要連線
            if (ItemClass.ItemClassName == "TQC" && ItemClass.myExamOnlineConfig != null)
            {
                // The online group appears only for the hard-coded class with a non-null config.
                // Its label puts the entry's DisplayName in front of the base caption.
                grbSkillExamOnline.Visible = true;
                labSkillExamOnline.Text = ItemClass.myExamOnlineConfig.DisplayName + modSystem.myResource.GetString("FORM_SystemSettings", "CMB_SkillExamOnline");
                if (ItemClass.myExamOnlineConfig.UseStatus == "YES")
                {
                    cmbSkillExamOnline.SelectedIndex = 0;
                }
                else
                {
                    cmbSkillExamOnline.SelectedIndex = 1;
                }
            }
            else
            {
                grbSkillExamOnline.Visible = false;
                cmbSkillExamOnline.SelectedIndex = -1;
            }
        }

        private void cmbScorePaper_SelectionChangeCommitted(object sender, EventArgs e)
        {
            var sSection = cmbItemClass.Text;
            if (sSection == "")
                return;
            // The edit goes straight into the in-memory entry. Nothing is written to disk until a
            // save button is pressed.
            var ItemClass = _UpdatedItemClass.Where(x => x.ItemClassName == sSection).FirstOrDefault();
            if (cmbScorePaper.SelectedIndex != -1)
            {
                ItemClass.PrintScorePaper = cmbScorePaper.SelectedIndex.ToString();
            }
        }

        private void cmbScoreByRounding_SelectionChangeCommitted(object sender, EventArgs e)
        {
            var sSection = cmbItemClass.Text;
            if (sSection == "")
                return;
            var ItemClass = _UpdatedItemClass.Where(x => x.ItemClassName == sSection).FirstOrDefault();
            // Index 1 stores "NO"; index 0 stores "YES".
            if (cmbScoreByRounding.SelectedIndex == 1)
            {
                ItemClass.ScoreByRounding = "NO";
            }
            else
            {
                // 0=是
                ItemClass.ScoreByRounding = "YES";
            }
        }

        private void cmbViewScoreOnEndUI_SelectionChangeCommitted(object sender, EventArgs e)
        {
            var sSection = cmbItemClass.Text;
            if (sSection == "")
                return;
            var ItemClass = _UpdatedItemClass.Where(x => x.ItemClassName == sSection).FirstOrDefault();
            if (cmbViewScoreOnEndUI.SelectedIndex == 0)
            {
                ItemClass.ViewScoreOnEndUI = "YES";
            }
            else
            {
                ItemClass.ViewScoreOnEndUI = "NO";
            }
        }

        private void cmbViewScoreDetail_SelectionChangeCommitted(object sender, EventArgs e)
        {
            var sSection = cmbItemClass.Text;
            if (sSection == "")
                return;
            var ItemClass = _UpdatedItemClass.Where(x => x.ItemClassName == sSection).FirstOrDefault();
            // Turning detail on or off resets both sub-flags to "NO" and shows index 0.
            // Re-enabling detail therefore always starts from showing no score.
            if (cmbViewScoreDetail.SelectedIndex == 0)
            {
                ItemClass.ViewScoreDetail = "YES";
                ItemClass.ShowScoreSummary = "NO"; // 切換時，要隱藏
                ItemClass.ShowScore = "NO";

                cmbShowScoreSummary.SelectedIndex = 0;
                cmbShowScoreSummary.Enabled = true;
            }
            else
            {
                ItemClass.ViewScoreDetail = "NO";
                ItemClass.ShowScoreSummary = "NO";
                ItemClass.ShowScore = "NO";
                cmbShowScoreSummary.SelectedIndex = 0;
                cmbShowScoreSummary.Enabled = false;
            }
        }

        private void cmbShowScoreSummary_SelectionChangeCommitted(object sender, EventArgs e)
        {
            var sSection = cmbItemClass.Text;
            if (sSection == "")
                return;
            var ItemClass = _UpdatedItemClass.Where(x => x.ItemClassName == sSection).FirstOrDefault();
            // Every choice here also sets ViewScoreDetail to "YES", since this combo is enabled
            // only then. At most one of ShowScoreSummary and ShowScore becomes "YES".
            if (cmbShowScoreSummary.SelectedIndex == 2)
            {
                ItemClass.ViewScoreDetail = "YES";
                ItemClass.ShowScoreSummary = "YES";
                ItemClass.ShowScore = "NO";
            }
            else if (cmbShowScoreSummary.SelectedIndex == 1)
            {
                ItemClass.ViewScoreDetail = "YES";
                ItemClass.ShowScoreSummary = "NO";
                ItemClass.ShowScore = "YES";
            }
            else
            {
                ItemClass.ViewScoreDetail = "YES";
                ItemClass.ShowScoreSummary = "NO";
                ItemClass.ShowScore = "NO";
            }
        }

        private void cmbSkillExamOnline_SelectionChangeCommitted(object sender, EventArgs e)
        {
            // The lookup also requires a config, so for any other class it finds nothing and
            // returns. UseStatus is set on the object shared with SkillExamOnlineConfig[0].
            var ItemClass = _UpdatedItemClass.Where(x => x.ItemClassName == cmbItemClass.Text &&
                                                                             x.myExamOnlineConfig != null).FirstOrDefault();
            if (ItemClass == null)
                return;
            if (cmbSkillExamOnline.SelectedIndex == 0)
            {
                ItemClass.myExamOnlineConfig.UseStatus = "YES";
            }
            else
            {
                ItemClass.myExamOnlineConfig.UseStatus = "NO";
            }
        }

        /// <summary>
        /// async void lets the UI stay responsive while file and service work runs. Exceptions are
        /// caught inside, because an async void method has no caller to receive them.
        /// </summary>
        private async void btnOK_Click(object sender, EventArgs e)
        {
            // Both buttons share this handler, and the control Name tells a plain save from save
            // and deploy.
            var objBtn = (Button)sender;

            // 檢查是否要發佈
            if (objBtn.Name == "btnDeploy")
            {
                // The dialog defaults to No, so pressing Enter does not start a deploy.
                if (MessageBox.Show(modSystem.myResource.GetString("FORM_SystemSettings", "MSG_AskIfDeploy"), modSystem.myResource.GetString("APPLICATION", "AppName"), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.No)
                {
                    return;
                }
            }

            // 檢查路徑
            if (txtData.Text == "" || !Directory.Exists(txtData.Text))
            {
                // Checks run in order: data folder, SCRCenter folder, the two images, then the
                // server name. The first failure shows a message, focuses that field and returns
                // before anything is written.
                MessageBox.Show(string.Format(modSystem.myResource.GetString("FORM_SystemSettings", "MSG_PathNotExist"), "DATA"), modSystem.myResource.GetString("APPLICATION", "AppName"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                txtData.Focus();
                return;
            }

            if (txtSCRCenter.Text == "" || !Directory.Exists(txtSCRCenter.Text))
            {
                MessageBox.Show(string.Format(modSystem.myResource.GetString("FORM_SystemSettings", "MSG_PathNotExist"), "SCRCenter"), modSystem.myResource.GetString("APPLICATION", "AppName"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                txtSCRCenter.Focus();
                return;
            }

            // 檢查圖片檔是否存在
            if (txtSpecifiedBackgrond.Text != "" && !File.Exists(txtSpecifiedBackgrond.Text))
            {
                MessageBox.Show(string.Format(modSystem.myResource.GetString("FORM_SystemSettings", "MSG_FileNotExist"), txtSpecifiedBackgrond.Text), modSystem.myResource.GetString("APPLICATION", "AppName"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                txtSpecifiedBackgrond.Focus();
                return;
            }

            if (txtSpecifiedSysName.Text != "" && !File.Exists(txtSpecifiedSysName.Text))
            {
                MessageBox.Show(string.Format(modSystem.myResource.GetString("FORM_SystemSettings", "MSG_FileNotExist"), txtSpecifiedSysName.Text), modSystem.myResource.GetString("APPLICATION", "AppName"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                txtSpecifiedSysName.Focus();
                return;
            }

            // 2015/12/12，檢查IP位置是否相同
            if (txtServerName.Text != "" && !txtServerName.Text.ToLower().Contains(modSystem.myConfig.sLocalIP) && !txtServerName.Text.ToLower().Contains(System.Environment.MachineName.ToLower()))
            {
                // The check is a case-insensitive substring match against the local IP or the
                // machine name. When neither matches, the user can still confirm and continue.
                if (MessageBox.Show(string.Format(modSystem.myResource.GetString("FORM_SystemSettings", "MSG_ServerNameUnmatch"), txtServerName.Text, modSystem.myConfig.sLocalIP), modSystem.myResource.GetString("APPLICATION", "AppName"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.No)
                {
                    txtServerName.Focus();
                    return;
                }
            }

            toolStripStatusLabel1.Text = "";
            Cursor = Cursors.WaitCursor;
            // Input stays disabled during the save. The finally block re-enables it on every path,
            // and each branch and the catch reset the cursor.
            tabControl1.Enabled = false;
            panel2.Enabled = false;
            try
            {
                // Each status text is set on the UI thread, because await resumes on the form's
                // synchronization context.
                toolStripStatusLabel1.Text = modSystem.myResource.GetString("FORM_SystemSettings", "MSG_Saving");

                // 取的暫存的Config
                var myConfig = SaveTempSetting();

                // 5/19/2016, 儲存BELVIFENExam.ini設定
                await Task.Run(new Action(() =>
                {
                    // myConfig was built before this call, so the worker thread never touches a
                    // control.
                    SaveSetting(myConfig);
                }));

                // 12/29/2019, 當網路Port或是DATA目錄有改變時
                if (_MainURLPortOld != myConfig.MainURLPort || myConfig.DataPath != modSystem.myConfig.sDataDir || myConfig.SCRCenterPath != modSystem.myConfig.sSCRDir)
                {
                    // Updates the in-memory paths and the port, so later checks in this session
                    // compare against the values just saved.
                    modSystem.myConfig.sDataDir = myConfig.DataPath;
                    modSystem.myConfig.sSCRDir = myConfig.SCRCenterPath;
                    _MainURLPortOld = myConfig.MainURLPort;

                    // 改ExamOSvc.exe.config
                    modSystem.myLog.WriteLog("Save " + modSystem.myConfig.sServiceConfigFile);
                    // Puts MainURLPort, not txtPort, into the service config's Port setting.
                    SaveExamServiceSettings(modSystem.myConfig.sServiceConfigFile, myConfig.MainURLPort);

                    // 重新啟動CSFExamOSvc服務
                    toolStripStatusLabel1.Text = modSystem.myResource.GetString("FORM_SystemSettings", "MSG_Restarting");
                    modSystem.myLog.WriteLog("frmConfig.SaveSetting(): Restart " + modSystem.myConfig.sOWinServiceName);
                    // Stops the service only if it is running, then starts it either way, so a
                    // stopped service also comes up with the new settings. Both services restart
                    // whenever the port, data path or SCRCenter path changed.
                    if (WSFunctions.IsServiceRunning(modSystem.myConfig.sOWinServiceName))
                    {
                        // 網路連線測驗服務
                        WSFunctions.StopService(modSystem.myConfig.sOWinServiceName);
                    }

                    WSFunctions.StartService(modSystem.myConfig.sOWinServiceName);

                    // 程式設計，師生網路線上評分

                    // 重新啟動CSFExamScoreOnline服務
                    modSystem.myLog.WriteLog("frmConfig.SaveSetting(): Restart " + modSystem.myConfig.sScoreServiceName);
                    // Same stop-then-start pattern for the scoring service, which reads the copy
                    // SaveSetting placed in its folder.
                    if (WSFunctions.IsServiceRunning(modSystem.myConfig.sScoreServiceName))
                    {
                        WSFunctions.StopService(modSystem.myConfig.sScoreServiceName);
                    }

                    WSFunctions.StartService(modSystem.myConfig.sScoreServiceName);
                }

                modSystem.myLog.WriteLog("frmConfig.SaveSetting(): Done.");
                toolStripStatusLabel1.Text = modSystem.myResource.GetString("FORM_SystemSettings", "MSG_Saved");

                // 5/18/2016, 檢查是否要發佈
                if (objBtn.Name == "btnDeploy")
                {
                    // 5/19/2016, 執行發佈
                    toolStripStatusLabel1.Text = modSystem.myResource.GetString("FORM_SystemSettings", "MSG_Deploy");
                    // Runs after SaveSetting has finished, so the file copied into UPDATE\ is the
                    // newly encrypted one.
                    await Task.Run(new Action(() =>
                    {
                        DeploySetting(myConfig);
                    }));
                    modSystem.myLog.WriteLog("frmConfig.DeploySetting(): Done.");
                    Cursor = Cursors.Default;
                    toolStripStatusLabel1.Text = modSystem.myResource.GetString("FORM_SystemSettings", "MSG_Deployed");
                    MessageBox.Show(modSystem.myResource.GetString("FORM_SystemSettings", "MSG_Deployed"), modSystem.myResource.GetString("APPLICATION", "AppName"), MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                else
                {
                    Cursor = Cursors.Default;
                    MessageBox.Show(modSystem.myResource.GetString("FORM_SystemSettings", "MSG_Saved"), modSystem.myResource.GetString("APPLICATION", "AppName"), MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            catch (Exception ex)
            {
                // Anything already written before the failure, such as the INI file or its copies,
                // stays on disk. The message is logged and shown.
                toolStripStatusLabel1.Text = "";
                Cursor = Cursors.Default;
                modSystem.myLog.WriteLog("frmConfig.btnOK_Click() : " + ex.Message);
                MessageBox.Show(ex.Message, modSystem.myResource.GetString("APPLICATION", "AppName"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            finally
            {
                // Runs after success, an error or an early failure inside try, so the form never
                // stays locked.
                tabControl1.Enabled = true;
                panel2.Enabled = true;
            }
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // Nothing is written here, so in-memory edits are discarded.
            DialogResult = DialogResult.Cancel;
            Close();
        }

        private void btnSelectFile_Click(object sender, EventArgs e)
        {
            // Browse Button
            var sFileName = "";
            // Reset clears settings left from an earlier use of the shared dialog before the
            // filter and title are set again.
            openFileDialog1.Reset();
            openFileDialog1.Filter = "Image Files(*.BMP;*.JPG;*.PNG)|*.BMP;*.JPG;*.PNG";
            openFileDialog1.Title = modSystem.myResource.GetString("FORM_SystemSettings", "MSG_SelectFile");
            openFileDialog1.InitialDirectory = Application.StartupPath;
            // When the dialog is cancelled, sFileName stays "" and the target text box is cleared,
            // so cancelling removes an image path.
            if (openFileDialog1.ShowDialog(this) != DialogResult.Cancel)
            {
                if (openFileDialog1.FileName != "")
                {
                    sFileName = openFileDialog1.FileName;
                }
            }

            // Both browse buttons share this handler, and the sender's Name picks the text box. An
            // unknown name changes nothing.
            switch (((Button)sender).Name ?? "")
            {
                case "btnSelectFile1":
                    {
                        txtSpecifiedBackgrond.Text = sFileName;
                        break;
                    }

                case "btnSelectFile2":
                    {
                        txtSpecifiedSysName.Text = sFileName;
                        break;
                    }
            }
        }

        private void btnSelectFolder_Click(object sender, EventArgs e)
        {
            // 設定相關選項屬性
            folderBrowserDialog1.Description = modSystem.myResource.GetString("FORM_SystemSettings", "MSG_SelectFolder");
            // Unlike the file picker, cancelling here returns early and leaves the text box
            // unchanged.
            folderBrowserDialog1.RootFolder = Environment.SpecialFolder.MyComputer;

            // 開啟目錄選擇對話視窗
            if (folderBrowserDialog1.ShowDialog(this) == DialogResult.Cancel)
            {
                return;
            }

            // 取得選擇的目錄名稱
            var sFolder = folderBrowserDialog1.SelectedPath;
            // Adds the trailing backslash that the path concatenations depend on: "D:\Exam\Data"
            // becomes "D:\Exam\Data\". A drive root such as "C:\" already ends with one.
            if (sFolder != "" && !sFolder.EndsWith(@"\"))
            {
                sFolder = sFolder + @"\";
            }

            // The sender's Name picks the target box, the same way as in btnSelectFile_Click.
            switch (((Button)sender).Name ?? "")
            {
                case "btnSelFolder1":
                    {
                        txtData.Text = sFolder;
                        break;
                    }

                case "btnSelFolder2":
                    {
                        txtSCRCenter.Text = sFolder;
                        break;
                    }
            }
        }

        private void btnSetIP_Click(object sender, EventArgs e)
        {
            // 取得IP
            if (txtServerName.Text == "")
            {
                // An empty box gets sLocalIP. Text containing the machine name, in any case, is
                // kept. Any other text, including another IP, is replaced with sLocalIP.
                txtServerName.Text = modSystem.myConfig.sLocalIP;
                return;
            }
            else if (txtServerName.Text.ToLower().Contains(Environment.MachineName.ToLower()))
            {
                return;
            }

            txtServerName.Text = modSystem.myConfig.sLocalIP;
        }

        private void txtServerName_Leave(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// TQC的網路連線測驗
        /// </summary>
        private void cmbSettingValue_1_SelectionChangeCommitted(object sender, EventArgs e)
        {
            // The index works for the list because LoadSetting added combo items in list order.
            // Only the user can change this selection, since LoadSetting fills the first entry by
            // hand.
            if (cmbSettingValue_1.SelectedIndex < 0)
                return;
            labSettingValue_1_1.Text = SkillExamOnlineConfig[cmbSettingValue_1.SelectedIndex].ItemClassNo;
            txtSettingValue_1_2.Text = SkillExamOnlineConfig[cmbSettingValue_1.SelectedIndex].SubjectNo;
            txtSettingValue_1_3.Text = SkillExamOnlineConfig[cmbSettingValue_1.SelectedIndex].ExamPath;
        }

        /// <summary>
        /// 12/29/2019, 程式設計，師生網路線上評分
        /// </summary>
        private void cmbSettingValue_2_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Also raised when LoadSetting sets SelectedIndex to 0, which fills the fields for the
            // first entry.
            if (cmbSettingValue_2.SelectedIndex < 0)
                return;
            labSettingValue_2_1.Text = scoreOnlineConfig[cmbSettingValue_2.SelectedIndex].ItemClassNo;
            txtSettingValue_2_2.Text = scoreOnlineConfig[cmbSettingValue_2.SelectedIndex].PaperNo;
            txtSettingValue_2_3.Text = scoreOnlineConfig[cmbSettingValue_2.SelectedIndex].ScoreOnlinePath;
            txtSettingValue_2_4.Text = scoreOnlineConfig[cmbSettingValue_2.SelectedIndex].ScoreResult;
            txtSettingValue_2_5.Text = scoreOnlineConfig[cmbSettingValue_2.SelectedIndex].ScoreClear;
        }

        private void txtSettingValue_1_2_Leave(object sender, EventArgs e)
        {
            // The guard covers the case of no entries, since this combo is then empty.
            if (cmbSettingValue_1.SelectedIndex < 0)
                return;
            // The text box loses focus when the combo is clicked, before the new selection
            // commits, so an edit is saved under the entry that was selected while typing.
            SkillExamOnlineConfig[cmbSettingValue_1.SelectedIndex].SubjectNo = txtSettingValue_1_2.Text;
        }

        private void txtSettingValue_1_3_Leave(object sender, EventArgs e)
        {
            if (cmbSettingValue_1.SelectedIndex < 0)
                return;
            SkillExamOnlineConfig[cmbSettingValue_1.SelectedIndex].ExamPath = txtSettingValue_1_3.Text;
        }

        /// <summary>
        /// 12/29/2019, 程式設計，師生網路線上評分
        /// </summary>
        private void txtSettingValue_2_2_Leave(object sender, EventArgs e)
        {
            // Same guard as the other Leave handlers, for an empty or unselected scoring combo.
            if (cmbSettingValue_2.SelectedIndex < 0)
                return;
            // As with the exam fields, each scoring field is stored on Leave under the entry
            // selected at that moment.
            scoreOnlineConfig[cmbSettingValue_2.SelectedIndex].PaperNo = txtSettingValue_2_2.Text;
        }

        private void txtSettingValue_2_3_Leave(object sender, EventArgs e)
        {
            if (cmbSettingValue_2.SelectedIndex < 0)
                return;
            scoreOnlineConfig[cmbSettingValue_2.SelectedIndex].ScoreOnlinePath = txtSettingValue_2_3.Text;
        }

        private void txtSettingValue_2_4_Leave(object sender, EventArgs e)
        {
            if (cmbSettingValue_2.SelectedIndex < 0)
                return;
            scoreOnlineConfig[cmbSettingValue_2.SelectedIndex].ScoreResult = txtSettingValue_2_4.Text;
        }

        private void txtSettingValue_2_5_Leave(object sender, EventArgs e)
        {
            if (cmbSettingValue_2.SelectedIndex < 0)
                return;
            scoreOnlineConfig[cmbSettingValue_2.SelectedIndex].ScoreClear = txtSettingValue_2_5.Text;
        }

        /// <summary>
        /// Per-class flags kept as the strings stored in the file: "YES" or "NO" for the flags, and
        /// "0" to "2" for PrintScorePaper. myExamOnlineConfig is set only for the hard-coded class
        /// and points into SkillExamOnlineConfig.
        /// </summary>
        private class typeItemClass
        {
            public string ItemClassName { get; set; }

            public string PrintScorePaper { get; set; }

            public string ScoreByRounding { get; set; }

            public string ViewScoreOnEndUI { get; set; }

            public string ViewScoreDetail { get; set; }

            public string ShowScoreSummary { get; set; }

            public string ShowScore { get; set; }

            public ExamOnlineConfig myExamOnlineConfig { get; set; }
        }

        /// <summary>
        /// Snapshot of the general controls taken on the UI thread for use on worker threads.
        /// </summary>
        private class typeConfig
        {
            // 一般設定
            public string DataPath { get; set; }

            public string SCRCenterPath { get; set; }

            public string UILanguage { get; set; }

            public string MainURL { get; set; }

            /// <summary>
            /// Derived from MainURL by SaveTempSetting. It is written to the service config, not
            /// the INI file, and compared with _MainURLPortOld.
            /// </summary>
            public string MainURLPort { get; set; }

            public string LocalPort { get; set; }

            public string DefaultLogo { get; set; }

            public string SpecifiedBackgrondImage { get; set; }

            public string SpecifiedSysNameImage { get; set; }

            public string CheckEnvironment { get; set; }

            public string RunProtect { get; set; }

            public string RunSecurityProxy { get; set; }

            /// <summary>
            /// 作答檔上傳方式
            /// </summary>
            public int mUploadMethod { get; set; }
        }

        /// <summary>
        /// TQC術科連線設定
        /// </summary>
        private class ExamOnlineConfig
        {
            /// <summary>
            /// Only UseStatus, SubjectNo and ExamPath are ever written back. The other fields are
            /// only read or shown.
            /// </summary>
            public string ItemClassNo { get; set; }
            public string SubjectNo { get; set; }
            public string ButtonImage { get; set; }
            public string ExamPath { get; set; }
            public string HMACKey { get; set; }
            public string UseStatus { get; set; }
            public string DisplayName { get; set; }
        }

        /// <summary>
        /// 12/29/2019, 程式設計，師生網路線上評分
        /// </summary>
        private class ScoreOnlineConfig
        {
            /// <summary>
            /// PaperNo, ScoreOnlinePath, ScoreResult and ScoreClear are written back. ItemClassNo
            /// and DisplayName are only shown.
            /// </summary>
            public string ItemClassNo { get; set; }
            public string PaperNo { get; set; }
            public string ScoreOnlinePath { get; set; }
            public string ScoreResult { get; set; }
            public string ScoreClear { get; set; }
            public string DisplayName { get; set; }
        }
    }
}
