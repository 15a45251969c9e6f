using System.ComponentModel;
using BRINENOR.GK3.Interface;

namespace BRINENOR.GK3
{
    /// <summary>
    /// A BindingList that raises BeforeRemove (ItemDeleted, with the item's index) before an item
    /// is removed.
    /// </summary>
    public class BindingListWithRemoving<T> : BindingList<T>, IBindingListWithRemoving
    {
        public event ListChangedEventHandler BeforeRemove;

        protected override void RemoveItem(int index)
        {
            ListChangedEventHandler beforeRemove = BeforeRemove;
            if (beforeRemove != null) beforeRemove(this, new ListChangedEventArgs(ListChangedType.ItemDeleted, index));
            base.RemoveItem(index);
        }
    }
}
