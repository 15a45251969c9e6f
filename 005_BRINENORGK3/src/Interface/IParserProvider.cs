namespace BRINENOR.GK3.Interface
{
    /// <summary>
    /// Hands out the formula parser that a formula box colours and checks its text with.
    /// </summary>
    public interface IParserProvider
    {
        BRINENOR.FormulaMaster.Parser Parser { get; }
    }
}
