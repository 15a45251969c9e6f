/*
 * Handles clicks and double clicks on a status check box cell by enabling or disabling the
 * strategy bound to the cell's row, without calling the base cell's click handlers.
 */
using BRINENOR.GK3.Enumeration;
using BRINENOR.GK3.Strategies;
using System.Security;
using System.Windows.Forms;

namespace BRINENOR.GK3.Forms
{
    /// <summary>
    /// Custom DataGridViewCell for the StatusCheckBoxColumn.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal sealed class StatusCheckBoxCell : DataGridViewCheckBoxCell
    {
        /// <summary>
        /// threeState lets the cell show an indeterminate state besides checked and unchecked.
        /// </summary>
        public StatusCheckBoxCell() :
            base(threeState: true)
        {
        }

        protected override void OnContentClick(DataGridViewCellEventArgs e)
        {
            ToggleStrategy();
        }

        /// <summary>
        /// A double click toggles the same way as a single click.
        /// </summary>
        protected override void OnContentDoubleClick(DataGridViewCellEventArgs e)
        {
            ToggleStrategy();
        }

        /// <summary>
        /// The row must be bound to a StrategyListFormItem; statuses other than Enabled and
        /// Disabled are left unchanged.
        /// </summary>
        private void ToggleStrategy()
        {
            //get strategy
            StrategyBase myStrat = ((StrategyListFormItem)this.OwningRow.DataBoundItem).Strategy;
            
            //bail out if instrument availability is undefined or false
            if (!myStrat.InstrumentAvailability ?? true)
                return;

            switch (myStrat.Status)
            {
                case StrategyStatus.Enabled:
                    myStrat.Disable("User action");
                    break;
                case StrategyStatus.Disabled:
                    // A disabled strategy that is being edited stays disabled.
                    if (!myStrat.Editing)
                        myStrat.Enable();
                    break;
            }
        }
    }
}
