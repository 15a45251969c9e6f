namespace BRINENOR.GK3.Controls.Filtering
{
    /// <summary>
    /// One condition of a column filter: whether a row's value in that column passes.
    /// </summary>
    internal interface IFilterCriterion
    {
        bool Accepts(object value);
    }
}
