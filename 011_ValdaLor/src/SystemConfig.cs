/*
 * Loads the exam client's settings once, at construction, from an encrypted INI file beside the
 * executable and exposes them as properties. The constructor decrypts that file to a temporary
 * file, reads each setting with its default from there through GetExamSetting, builds the list of
 * automatic skill scoring tools, and deletes the temporary file at the end. SaveExamServicePort
 * separately updates the port in a .NET configuration file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Configuration;

namespace ValdaLor
{
    class SystemConfig
    {
        public string sUILanguage { get; set; }
        public int mTestVersion { get; set; }
        public string sLOGOFile { get; set; }

        public string sLogPath { get; set; }
        public string sLocalIP { get; set; }
        public string sVersionNo { get; set; }
        public string sDataDir { get; set; }
        public string sSCRDir { get; set; }
        public string sSubjectShowBrowser { get; set; }
        public string sPaperShowScoreOnline { get; set; }
        public string sSubjectSkillAutoScore { get; set; }
        public string sOWinServiceName { get; set; }
        public string sExamServicePath { get; set; }
        public string sServiceConfigFile { get; set; }
        public string sScoreServiceName { get; set; }
        public string sScoreServicePath { get; set; }
        public string sWebAPIGetExamDate { get; set; }
        public List<ScoreConfig> SkillScoreConfig;

        [DllImport("kernel32", EntryPoint = "GetPrivateProfileString")]
        private static extern int GetPrivateProfileString(string section, string key, string def, StringBuilder retVal, int size, string filePath);

        public SystemConfig()
        {
            sLogPath = AppDomain.CurrentDomain.BaseDirectory + @"\ValdaLor_Log\";
            // The INI is read and written back as ASCII; the decrypted text stays on disk only
            // until the deletion at the end of this constructor.
            string sCipherText = File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory + "BELVIFENExam.ini", Encoding.ASCII);
            string sTempFile = Path.GetTempFileName();
            File.WriteAllText(sTempFile, ObraBex.Common.StringDecrypt(sCipherText), Encoding.ASCII);
            sUILanguage = ObraBex.Common.GetExamSetting("Initialize", "UILanguage", "zh-tw", sTempFile);
            // Any language other than "zh-tw" gets the English logo.
            if (sUILanguage != "zh-tw")
            {
                sLOGOFile = AppDomain.CurrentDomain.BaseDirectory + @"BMP\SystemName-en.jpg";
            }
            else
            {
                sLOGOFile = AppDomain.CurrentDomain.BaseDirectory + @"BMP\SystemName.jpg";
            }
            sLocalIP = ObraBex.Common.GetLocalIP();
            sDataDir = ObraBex.Common.GetExamSetting("ExamMang", "DataFolder", @"C:\ExamMang.belvifen\DATA\", sTempFile);
            // Folder settings get a trailing backslash so callers can append names directly; for
            // example, "D:\DATA" becomes "D:\DATA\".
            if (!sDataDir.EndsWith("\\"))
            {
                sDataDir = sDataDir + "\\";
            }
            sSCRDir = ObraBex.Common.GetExamSetting("ExamMang", "SCRCenterFolder", @"C:\SCRCenter\", sTempFile);
            if (!sSCRDir.EndsWith("\\"))
            {
                sSCRDir = sSCRDir + "\\";
            }
            // A non-numeric TestVersion setting throws and stops construction.
            mTestVersion = Convert.ToInt32(ObraBex.Common.GetExamSetting("ExamClient", "TestVersion", "1", sTempFile));

            sVersionNo = GetVersion();

            sOWinServiceName = ObraBex.Common.GetExamSetting("Initialize", "ExamServiceName", "BELVIFENExamService", sTempFile);
            sExamServicePath = ObraBex.Common.GetExamSetting("Initialize", "ExamServicePath", @"C:\BELVIFEN\BELVIFENExamService\", sTempFile);
            sServiceConfigFile = sExamServicePath;
            if (!sServiceConfigFile.EndsWith("\\"))
            {
                sServiceConfigFile = sServiceConfigFile + "\\";
            }
            // With the defaults, this gives the service folder followed by
            // "BELVIFENExamService.exe.config".
            sServiceConfigFile = sServiceConfigFile + sOWinServiceName + ".exe.config";

            sScoreServiceName = ObraBex.Common.GetExamSetting("Initialize", "ScoreServiceName", "RalnoVexProcessService", sTempFile);
            sScoreServicePath = ObraBex.Common.GetExamSetting("Initialize", "ScoreServicePath", @"C:\BELVIFEN\RalnoVexProcessService\", sTempFile);

            int UpperBound;
            sSubjectShowBrowser = "";
            // Builds a list wrapped in pipes. Count 2 with SubjectNo "A" in section
            // SkillExamOnline1 and "B" in SkillExamOnline2 gives "|A|B|", while Count 0 gives "".
            UpperBound = Convert.ToInt32(ObraBex.Common.GetExamSetting("SkillExamOnline", "Count", "0", sTempFile));
            for (int i = 1; i <= UpperBound ; i++)
            {
                sSubjectShowBrowser = sSubjectShowBrowser + "|" + ObraBex.Common.GetExamSetting("SkillExamOnline" + i.ToString(), "SubjectNo", "", sTempFile);
            }
            if (sSubjectShowBrowser != "")
            {
                sSubjectShowBrowser = sSubjectShowBrowser + "|";
            }

            sPaperShowScoreOnline = "";
            UpperBound = Convert.ToInt32(ObraBex.Common.GetExamSetting("SkillScoreOnline", "Count", "0", sTempFile));
            for (int i = 1; i <= UpperBound; i++)
            {
                sPaperShowScoreOnline = sPaperShowScoreOnline + "|" + ObraBex.Common.GetExamSetting("SkillScoreOnline" + i.ToString(), "PaperNo", "", sTempFile);
            }
            if (sPaperShowScoreOnline != "")
            {
                sPaperShowScoreOnline = sPaperShowScoreOnline + "|";
            }

            sWebAPIGetExamDate = ObraBex.Common.GetExamSetting("ExamMang", "ScoreServiceName", "http://service1.examdata.example/ExamDataWebApi/api/ExamData/LatestExamDate", sTempFile);

            SkillScoreConfig = GetSkillScoreConfig(sTempFile);
            if (File.Exists(sTempFile))
            {
                File.Delete(sTempFile);
            }
        }

        /// <summary>
        /// 取得技能判分工具完整組態
        /// </summary>
        /// <param name="sTempFile"></param>
        /// <returns></returns>
        private static List<ScoreConfig> GetSkillScoreConfig(string sTempFile)
        {
            // Creates one entry for each section from SkillAutoScore1 to SkillAutoScoreN, where N
            // is the root Count; every entry shares the ScoreFiles value from the root section.
            List<ScoreConfig> cfg = new List<ScoreConfig>();
            string sKeyRoot;
            int UpperBound;

            sKeyRoot = "SkillAutoScore";
            UpperBound = Convert.ToInt32(ObraBex.Common.GetExamSetting(sKeyRoot, "Count", "0", sTempFile));

            string sFilenames;
            sFilenames = ObraBex.Common.GetExamSetting(sKeyRoot, "ScoreFiles", "", sTempFile);

            for (int i = 1; i <= UpperBound; i++)
            {
                ScoreConfig skillcfg = new ScoreConfig();
                skillcfg.ItemClassNo = ObraBex.Common.GetExamSetting(sKeyRoot + i.ToString(), "ItemClassNo", "", sTempFile);
                skillcfg.SubjectNo = ObraBex.Common.GetExamSetting(sKeyRoot + i.ToString(), "SubjectNo", "", sTempFile);
                skillcfg.PaperNo = ObraBex.Common.GetExamSetting(sKeyRoot + i.ToString(), "PaperNo", "", sTempFile);
                skillcfg.DirNo = ObraBex.Common.GetExamSetting(sKeyRoot + i.ToString(), "DirNo", "", sTempFile);
                skillcfg.ScoreEXE = ObraBex.Common.GetExamSetting(sKeyRoot + i.ToString(), "ScoreEXE", "", sTempFile);
                skillcfg.ScoreFiles = sFilenames;
                cfg.Add(skillcfg);
            }
            return cfg;
        }

        public void SaveExamServicePort(string sFilePath, string sLocalPort)
        {
            ExeConfigurationFileMap fileMap = new ExeConfigurationFileMap();
            fileMap.ExeConfigFilename = sFilePath;
            Configuration configuration = ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None);
            // The Port key must already exist under appSettings, because the indexer returns null
            // otherwise; Save writes the change back to the mapped file.
            configuration.AppSettings.Settings["Port"].Value = sLocalPort;
            configuration.Save();
        }

        private static string GetVersion()
        {
            //版號固定在程式碼己定義，SYSTEMINFO是依專案屬性設定
            //升版時反安裝再安裝

            string sVersion = "";
            try
            {
                System.Reflection.Assembly assem = System.Reflection.Assembly.GetExecutingAssembly();
                System.Reflection.AssemblyName assemName = assem.GetName();
                Version ver = assemName.Version;
                sVersion = ver.ToString();
                sVersion = sVersion.Substring(0, sVersion.LastIndexOf("."));
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return sVersion;
        }
    }
}
