/*
 * Carries every value printed on a score sheet, all as strings: image paths for the background,
 * logo, footer and QR code, title and notice text, examinee and place details, course counts and
 * scores, twelve numbered skill pairs with skill totals, and fill-in-blank results. Since even
 * counts and scores are strings, the class does no arithmetic. Totals such as TotalScore and
 * CourseSumScore must be set already computed.
 */
namespace ObraBex.Model
{
    public class ScoreReport
    {

        //20190912增加成績單背景路徑參數
        public string BackgroundImagePath { get; set; }//背景檔路徑
        public string LOGOTitlePath { get; set; } //LOGO檔路徑

        //20191002增加成績單標頭與腳註使用圖形檔，10.5.8版以上用
        public string FooterImagePath { get; set; } //腳註圖檔路徑

        public string ReportTitle { get; set; }//標題
        public string FooterText { get; set; }//腳註原內容
        public string CourseName { get; set; } //學科名稱
        public string SKillName { get; set; }  //術科名稱
        public string NoticeText { get; set;  } //注意事項

        public string ExamplaceName { get; set; } //考區名稱

        public string ExamDateTime { get; set; } //考試時間

        public string ClassroomName { get; set; } //試場名稱

        public string SeatNo { get; set;  } //座位號碼

        public string ItemName { get; set;  } //場地名稱

        public string SubjectName { get; set; } //考試科目
        public string ExamineeName { get; set; }
        public string ExamineeID { get; set; }

        public string TotalScore { get; set; } //總分

        /// <summary>
        /// CourseTitle heads the block of course count and score fields that follow.
        /// </summary>
        public string CourseTitle { get;set; }

        public string CourseGotNum { get; set; } //學科正確數

        public string CourseLostNum { get; set; }//學科錯誤數

        public string CourseNoneNum { get; set; }//學科未答數

        public string CourseGotScore { get; set; }//學科正確配分

        public string CourseLostScore { get; set; }//學科錯誤配分

        public string CourseSumNum { get; set; }//學科答題數

        public string CourseSumScore { get; set; }//學科總配分

        public string SkillTitle { get; set; }//術科細項標題
        /// <summary>
        /// Twelve fixed Score/Got pairs, numbered 1 to 12, follow; through these properties a
        /// report can show at most twelve skill rows.
        /// </summary>
        public string Skill1Score { get; set; }
        public string Skill1Got { get; set; }
        public string Skill2Score { get; set; }
        public string Skill2Got { get; set; }
        public string Skill3Score { get; set; }
        public string Skill3Got { get; set; }
        public string Skill4Score { get; set; }
        public string Skill4Got { get; set; }
        public string Skill5Score { get; set; }
        public string Skill5Got { get; set; }
        public string Skill6Score { get; set; }
        public string Skill6Got { get; set; }
        public string Skill7Score { get; set; }
        public string Skill7Got { get; set; }
        public string Skill8Score { get; set; }
        public string Skill8Got { get; set; }
        public string Skill9Score { get; set; }
        public string Skill9Got { get; set; }
        public string Skill10Score { get; set; }
        public string Skill10Got { get; set; }
        public string Skill11Score { get; set; }
        public string Skill11Got { get; set; }
        public string Skill12Score { get; set; }
        public string Skill12Got { get; set; }
        /// <summary>
        /// Skill-level totals, kept apart from the twelve numbered pairs above.
        /// </summary>
        public string SkillScore { get; set; }
        public string SkillGot { get; set; }

        //20191123增加填充題得分情形
        public string FillBlankTitle { get; set; }
        public string FillBlankGotNum { get; set; }
        public string FillBlankGotScore { get; set; }
        public string FillBlankLostNum { get; set; }
        public string FillBlankLostScore { get; set; }
        public string FillBlankNoneNum { get; set; }
        public string FillBlankSumNum { get; set; }
        public string FillBlankSumScore { get; set; }

        public string QRCodeFile { get; set;  } //QRCode圖檔路徑
    }
}
