/*
 * Wraps one value in a reference object, so every holder of it sees each change.
 */
namespace BRINENOR
{
    public sealed class Boxed<T> {
        T _value;
        public T Value { get { return _value; }
                         set { _value = value; } }
        public Boxed(T value = default(T)) { _value = value; }
    }
}
