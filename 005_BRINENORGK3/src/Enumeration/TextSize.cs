namespace BRINENOR.GK3.Enumeration
{
    /// <summary>
    /// The text size of the depth ladder and the market grid.
    /// </summary>
    public enum TextSize
    {
        Small,
        Regular,
        Large
    }
}
