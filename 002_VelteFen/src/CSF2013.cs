namespace VelteFen
{
    // The Office 2013 scorers of Excel, Word and Access are BrameTo's Office 2016 ones, under the names
    // 020_BELSARIO uses.
    public class CSFEXCEL2013 : BrameTo.CSFEXCEL2016 { }

    public class CSFWORD2013 : BrameTo.CSFWORD2016
    {
        public string ISBatchScore = "";    // the exam type (Y or N) 020 hands on; no rule reads it
    }

    public class CSFACCESS2013 : BrameTo.CSFACCESS2016 { }
}
