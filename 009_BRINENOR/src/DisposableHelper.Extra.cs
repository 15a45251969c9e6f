using System;

namespace BRINENOR
{
    public static class DisposableHelper
    {
        /// <summary>
        /// Disposes the object when it is disposable; does nothing for null or any other object.
        /// </summary>
        public static void DisposeIfDisposable(this object @this)
        {
            var disposable = @this as IDisposable;
            if (disposable != null) disposable.Dispose();
        }
    }
}
