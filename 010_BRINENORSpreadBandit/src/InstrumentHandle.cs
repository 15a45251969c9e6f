using BRINENOR.SpreadBandit.Native;

namespace BRINENOR.SpreadBandit
{
    /// <summary>
    /// Wraps a pointer to a native instrument.
    /// </summary>
    internal struct InstrumentHandle
    {
        private unsafe IInstrument* _ptr;

        /// <summary>
        /// Stores the pointer without owning it; nothing in this struct frees or validates it, so
        /// the native instrument must outlive every copy of the handle.
        /// </summary>
        public unsafe InstrumentHandle(IInstrument* ptr)
        {
            _ptr = ptr;
        }

        public unsafe IInstrument* Ptr
        {
            get { return _ptr; }
        }
    }
}
