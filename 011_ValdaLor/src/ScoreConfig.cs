/*
 * A plain settable holder for one skill auto-scoring tool entry; it carries values and does
 * nothing with them.
 */
namespace ValdaLor
{
    /// <summary>
    /// 技能判分工具組態(設定檔 [SkillAutoScore#])
    /// </summary>
    public class ScoreConfig
    {
        public string ItemClassNo { get; set; }
        public string SubjectNo { get; set; }
        public string PaperNo { get; set; }
        public string DirNo { get; set; }
        public string ScoreEXE { get; set; }
        public string ScoreFiles { get; set; }
    }
}
