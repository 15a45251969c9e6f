/*
 * Column whose cell template is a StatusCheckBoxCell, so cells created for this column change a
 * strategy's status when clicked.
 */
using BRINENOR.GK3.Enumeration;
using System.Security;
using System.Windows.Forms;

namespace BRINENOR.GK3.Forms
{
    /// <summary>
    /// Custom DataGridViewColumn for a Strategy's status.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal sealed class StatusCheckBoxColumn : DataGridViewCheckBoxColumn
    {
        public StatusCheckBoxColumn()
        {
            this.CellTemplate = new StatusCheckBoxCell();
        }
    }
}
