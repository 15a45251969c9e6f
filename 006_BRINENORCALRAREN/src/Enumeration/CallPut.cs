namespace BRINENOR.CALRAREN.Enumeration
{
    /// <summary>
    /// Call/put indicator.
    /// </summary>
    public enum CallPut : int
    {
        /// <summary>
        /// Neither a call nor a put.
        /// </summary>
        None = 0,

        /// <summary>
        /// Call option {'C'}.
        /// </summary>
        Call = 67,

        /// <summary>
        /// Put option {'P'}.
        /// </summary>
        Put = 80,

        Unknown = None,
        Undefined = None
    }
}
