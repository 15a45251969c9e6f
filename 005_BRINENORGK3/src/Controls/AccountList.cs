using System;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using BRINENOR.CALRAREN;

namespace BRINENOR.GK3.Controls
{
    /// <summary>
    /// A drop-down of the accounts that an account provider (an adapter) offers. It follows the
    /// provider's changes; with nothing chosen yet it selects the provider's default account, else
    /// the first one.
    /// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
    internal class AccountList : ComboBox
    {
        private IAccountProvider _accountProvider;

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public IAccountProvider AccountProvider
        {
            get { return _accountProvider; }
            set
            {
                if (_accountProvider == value) return;
                if (_accountProvider != null) _accountProvider.AccountsChanged -= AccountProvider_AccountsChanged;
                _accountProvider = value;
                if (_accountProvider != null) _accountProvider.AccountsChanged += AccountProvider_AccountsChanged;
                FillAccounts();
            }
        }

        /// <summary>The chosen account, or the default (invalid) account when there is none.</summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Account SelectedAccount
        {
            get { return SelectedItem is Account ? (Account)SelectedItem : default(Account); }
            set
            {
                int index = Items.IndexOf(value);
                if (index < 0 && value.IsValid) index = Items.Add(value);
                SelectedIndex = index;
            }
        }

        private void AccountProvider_AccountsChanged(object sender, EventArgs e)
        {
            if (InvokeRequired)
                BeginInvoke(new Action(FillAccounts));
            else
                FillAccounts();
        }

        private void FillAccounts()
        {
            Account selected = SelectedAccount;
            BeginUpdate();
            Items.Clear();
            if (_accountProvider != null)
                foreach (Account account in _accountProvider.Accounts ?? Enumerable.Empty<Account>())
                    Items.Add(account);
            EndUpdate();
            if (Items.Contains(selected))
                SelectedAccount = selected;
            else if (_accountProvider != null && Items.Contains(_accountProvider.DefaultAccount))
                SelectedAccount = _accountProvider.DefaultAccount;
            else if (Items.Count > 0)
                SelectedIndex = 0;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) AccountProvider = null;
            base.Dispose(disposing);
        }
    }
}
