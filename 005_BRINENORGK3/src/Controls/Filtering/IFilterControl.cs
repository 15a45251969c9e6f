using System;

namespace BRINENOR.GK3.Controls.Filtering
{
    /// <summary>
    /// A filter menu item that edits one criterion and tells when the user changed it.
    /// </summary>
    internal interface IFilterControl
    {
        IFilterCriterion Criterion { get; set; }
        event EventHandler CriterionChanged;
    }
}
