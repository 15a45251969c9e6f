using System.ComponentModel;

namespace BRINENOR.GK3.Interface
{
    /// <summary>
    /// A binding list that tells its listeners of a removal before the item leaves the list, so
    /// e.NewIndex still points at it.
    /// </summary>
    public interface IBindingListWithRemoving
    {
        event ListChangedEventHandler BeforeRemove;
    }
}
