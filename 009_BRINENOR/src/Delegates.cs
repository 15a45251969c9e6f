using System;

namespace BRINENOR
{
    public delegate void ThreadSafeObservableCollectionChangedEventHandler(object sender, ThreadSafeObservableCollectionChangedEventArgs e);

    public delegate void ItemsAddedEventHandler<T>(object sender, ItemsAddedEventArgs<T> e);

    public delegate void ItemsChangedEventHandler<T>(object sender, ItemsChangedEventArgs<T> e);

    public delegate void ItemsRemovedEventHandler<T>(object sender, ItemsRemovedEventArgs<T> e);

    public delegate void ItemsResetEventHandler(object sender, EventArgs e);

    public delegate T StaticGetterDelegate<T>();

    public delegate void StaticSetterDelegate<T>(T value);

    public delegate TProp InstGetterDelegate<TObj, TProp>(TObj obj);

    public delegate void InstSetterDelegate<TObj, TProp>(TObj obj, TProp value);
}
