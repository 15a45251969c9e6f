namespace BRINENOR
{
    /// <summary>
    /// Makes a <see cref="SingleElement{T}"/> with the element's type inferred from the item.
    /// </summary>
    public static class SingleElement
    {
        public static SingleElement<T> For<T>(T item)
        {
            return new SingleElement<T>(item);
        }
    }
}
