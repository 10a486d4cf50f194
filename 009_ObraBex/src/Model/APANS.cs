namespace ObraBex.Model
{
    /// <summary>An answer of the marked-card (APANS) table: the same columns as SELANS.</summary>
    public class APANS : SELANS
    {
    }
}
