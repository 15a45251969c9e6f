namespace BRINENOR.GK3.Event
{
    internal delegate void ComparerEventHandler(object sender, ComparerEventArgs e);

    internal delegate void FilteredItemsChangedEventHandler(object sender, FilteredItemsChangedEventArgs e);
}
