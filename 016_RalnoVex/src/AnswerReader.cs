namespace belvifen_rsa
{
    /// <summary>RalnoVex's name for the answer-key reader BELVIFEN_rsa.anw: an empty record past the last one.</summary>
    public class AnswerReader : BELVIFEN_rsa.anw
    {
        public string GetAnsData(int i)
        {
            return get_ans_data(i) ?? "";
        }

        public string GetFiles()
        {
            return files;
        }
    }
}
