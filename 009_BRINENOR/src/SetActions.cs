using System.Collections.Generic;

namespace BRINENOR
{
    /// <summary>
    /// The changes that can be made to a set of items.
    /// </summary>
    public interface ISetActions<T>
    {
        void AddItem(T item);

        void ChangeItem(T item, ISet<string> changedProperties = null);

        void RemoveItem(T item);

        void RemoveAllItems();

        void ResetItems();
    }

    /// <summary>
    /// The batched notifications of a set of items. ItemsRemoved with null Items means all were removed.
    /// </summary>
    public interface ISetEvents<T>
    {
        event ItemsAddedEventHandler<T> ItemsAdded;

        event ItemsChangedEventHandler<T> ItemsChanged;

        event ItemsRemovedEventHandler<T> ItemsRemoved;

        event ItemsResetEventHandler ItemsReset;
    }

    /// <summary>
    /// Forwards the events of a set to the actions of another until disposed.
    /// </summary>
    public class SetViewPipe<T> : System.IDisposable
    {
        private readonly ISetEvents<T> _source;
        private readonly ISetActions<T> _target;

        public SetViewPipe(ISetEvents<T> source, ISetActions<T> target)
        {
            _source = source;
            _target = target;
            _source.ItemsAdded += Source_ItemsAdded;
            _source.ItemsChanged += Source_ItemsChanged;
            _source.ItemsRemoved += Source_ItemsRemoved;
            _source.ItemsReset += Source_ItemsReset;
        }

        public void Dispose()
        {
            _source.ItemsAdded -= Source_ItemsAdded;
            _source.ItemsChanged -= Source_ItemsChanged;
            _source.ItemsRemoved -= Source_ItemsRemoved;
            _source.ItemsReset -= Source_ItemsReset;
        }

        private void Source_ItemsAdded(object sender, ItemsAddedEventArgs<T> e)
        {
            foreach (T item in e.Items)
                _target.AddItem(item);
        }

        private void Source_ItemsChanged(object sender, ItemsChangedEventArgs<T> e)
        {
            foreach (KeyValuePair<T, ISet<string>> change in e.Changes)
                _target.ChangeItem(change.Key, change.Value);
        }

        private void Source_ItemsRemoved(object sender, ItemsRemovedEventArgs<T> e)
        {
            if (e.Items == null)
            {
                _target.RemoveAllItems();
                return;
            }

            foreach (T item in e.Items)
                _target.RemoveItem(item);
        }

        private void Source_ItemsReset(object sender, System.EventArgs e)
        {
            _target.ResetItems();
        }
    }
}
