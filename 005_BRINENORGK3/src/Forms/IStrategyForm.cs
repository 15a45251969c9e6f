using System.Windows.Forms;
using BRINENOR.GK3.Strategies;

namespace BRINENOR.GK3.Forms
{
    /// <summary>
    /// A form that builds or edits a strategy (book stacker or formula strategy). On OK its
    /// Strategy goes to the strategy manager, or is copied into OriginalStrategy when editing.
    /// </summary>
    internal interface IStrategyForm
    {
        StrategyBase Strategy { get; }
        StrategyBase OriginalStrategy { get; }
        bool DisposeStrategy { get; set; }
        DialogResult DialogResult { get; }
        void SetReadOnly();
        void Show();
        event FormClosingEventHandler FormClosing;
    }
}
