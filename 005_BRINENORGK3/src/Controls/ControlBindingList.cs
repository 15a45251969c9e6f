/*
 * Wraps an IBindingList so that its change notifications reach subscribers on a control's thread.
 * The constructor subscribes to the backing list's ListChanged and, if the list implements
 * IBindingListWithRemoving, to its BeforeRemove. Each handler re-raises its event through
 * SynchroneInvokeHelper.PostOrExecute with this wrapper as sender, and notifications are dropped
 * while the control has no handle. The list, collection and binding members forward to
 * BackingList, and Dispose unsubscribes both handlers.
 */
using System.ComponentModel;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using BRINENOR.GK3.Interface;

namespace BRINENOR.GK3.Controls
{
    [System.Security.SuppressUnmanagedCodeSecurity]
    public class ControlBindingList : IBindingList, System.IDisposable
    {
        public IBindingList BackingList { get; private set; }

        /// <summary>
        /// Both arguments are required; the control only decides whether a handle exists and where
        /// the re-raised events are marshaled.
        /// </summary>
        public ControlBindingList(IBindingList backingList, Control control)
        {
            if (backingList == null) throw new System.ArgumentNullException("backingList");
            if (control == null) throw new System.ArgumentNullException("control");

            BackingList = backingList;
            BackingList.ListChanged += _underlying_ListChanged;
            var removingBindinglList = BackingList as IBindingListWithRemoving;
            if (removingBindinglList != null)
            {
                removingBindinglList.BeforeRemove += _underlying_BeforeRemove;
            }
            _control = control;
        }

        /// <summary>
        /// Returns an array snapshot copied from the backing list, so later changes to the list do
        /// not show up in it.
        /// </summary>
        public IList<object> ToList()
        {
            object[] array = new object[BackingList.Count];
            BackingList.CopyTo(array, 0);
            return array;
        }

        /// <summary>
        /// Unsubscribes so that the backing list no longer holds this wrapper through its handlers;
        /// a second call returns at the null check. BackingList is null afterwards, and every
        /// forwarding member dereferences it.
        /// </summary>
        public void Dispose()
        {
            if (BackingList == null) return;
            BackingList.ListChanged -= _underlying_ListChanged;
            var removingBindinglList = BackingList as IBindingListWithRemoving;
            if (removingBindinglList != null)
            {
                removingBindinglList.BeforeRemove -= _underlying_BeforeRemove;
            }
            BackingList = null;
            _control = null;
            System.GC.SuppressFinalize(this);
        }

        private Control _control;

        public event ListChangedEventHandler ListChanged;
        /// <summary>
        /// Runs on whatever thread changed the backing list. The args object is passed on
        /// unchanged, and the subscriber list is read inside the delegate, when it runs.
        /// </summary>
        private void _underlying_ListChanged(object sender, ListChangedEventArgs e)
        {
            if (!_control.IsHandleCreated) return;
            SynchroneInvokeHelper.PostOrExecute(_control, delegate
            {
                ListChangedEventHandler listChanged = ListChanged;
                if (listChanged != null) listChanged(this, e);
            });
        }

        public event ListChangedEventHandler BeforeRemove;
        /// <summary>
        /// Uses the same marshaling as ListChanged, for the removal event that only lists
        /// implementing IBindingListWithRemoving provide.
        /// </summary>
        private void _underlying_BeforeRemove(object sender, ListChangedEventArgs e)
        {
            if (!_control.IsHandleCreated) return;
            SynchroneInvokeHelper.PostOrExecute(_control, delegate
            {
                ListChangedEventHandler beforeRemove = BeforeRemove;
                if (beforeRemove != null) beforeRemove(this, e);
            });
        }

        #region IBindingList Members

        /// <summary>
        /// Capability and sort state come from the backing list, so the wrapper edits, sorts and
        /// searches exactly as that list does.
        /// </summary>
        public bool AllowEdit { get { return BackingList.AllowEdit; } }
        public bool AllowNew { get { return BackingList.AllowNew; } }
        public bool AllowRemove { get { return BackingList.AllowRemove; } }
        public ListSortDirection SortDirection { get { return BackingList.SortDirection; } }
        public PropertyDescriptor SortProperty { get { return BackingList.SortProperty; } }
        public bool SupportsChangeNotification { get { return BackingList.SupportsChangeNotification; } }
        public bool SupportsSearching { get { return BackingList.SupportsSearching; } }
        public bool SupportsSorting { get { return BackingList.SupportsSorting; } }

        #endregion

        #region IBindingList Members

        public void AddIndex(PropertyDescriptor property) { BackingList.AddIndex(property); }
        public object AddNew() { return BackingList.AddNew(); }
        public void ApplySort(PropertyDescriptor property, ListSortDirection direction) { BackingList.ApplySort(property, direction); }
        public int Find(PropertyDescriptor property, object key) { return BackingList.Find(property, key); }
        public bool IsSorted { get { return BackingList.IsSorted; } }
        public void RemoveIndex(PropertyDescriptor property) { BackingList.RemoveIndex(property); }
        public void RemoveSort() { BackingList.RemoveSort(); }

        #endregion

        #region IList Members

        /// <summary>
        /// Changes go straight to the backing list; the notifications they cause come back through
        /// _underlying_ListChanged and are not raised here.
        /// </summary>
        public int Add(object value) { return BackingList.Add(value); }
        public void Clear() { BackingList.Clear(); }
        public bool Contains(object value) { return BackingList.Contains(value); }
        public int IndexOf(object value) { return BackingList.IndexOf(value); }
        public void Insert(int index, object value) { BackingList.Insert(index, value); }
        public bool IsFixedSize { get { return BackingList.IsFixedSize; } }
        public bool IsReadOnly { get { return BackingList.IsReadOnly; } }
        public void Remove(object value) { BackingList.Remove(value); }
        public void RemoveAt(int index) { BackingList.RemoveAt(index); }

        public object this[int index]
        {
            get { return BackingList[index]; }
            set { BackingList[index] = value; }
        }

        #endregion

        #region ICollection Members

        public int Count { get { return BackingList.Count; } }
        public bool IsSynchronized { get { return BackingList.IsSynchronized; } }
        public object SyncRoot { get { return BackingList.SyncRoot; } }
        public void CopyTo(System.Array array, int index) { BackingList.CopyTo(array, index); }

        #endregion

        #region IEnumerable Members

        public IEnumerator GetEnumerator() { return BackingList.GetEnumerator(); }

        #endregion
    }
}
