/*
 * Wraps a reference-type object in a SponsoredRef<T> using extension-method syntax.
 */
namespace BRINENOR
{
    public static class SponsoredRefHelper
    {
        public static SponsoredRef<T> Sponsor<T>(this T @this) where T : class
        {
            return new SponsoredRef<T>(@this);
        }
    }
}
