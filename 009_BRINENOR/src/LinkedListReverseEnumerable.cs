/*
 * Enumerates a LinkedList<T> from last to first without copying it. Its enumerator reads the
 * list's private version field through delegates compiled once per T, so it can detect changes
 * made to the list during enumeration. For serialization it saves the list, version, current value
 * and position, then rebuilds its node pointer by walking back from the last node once
 * deserialization completes.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using System.Runtime.Serialization;

namespace BRINENOR
{
    [Serializable]
    internal class LinkedListReverseEnumerable<T> : IEnumerable<T>
    {
        private readonly LinkedList<T> _list;

        public LinkedListReverseEnumerable(LinkedList<T> list)
        {
            if (list == null)
            {
                throw new ArgumentNullException("list");
            }

            _list = list;
        }

        public IEnumerator<T> GetEnumerator()
        {
            return new Enumerator(_list);
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        [Serializable]
        private struct Enumerator : IEnumerator<T>, ISerializable, IDeserializationCallback
        {
            private const string LinkedListName = "LinkedList";
            private const string CurrentValueName = "Current";
            private const string VersionName = "Version";
            private const string IndexName = "Index";
            /// <summary>
            /// Compiled field readers for private LinkedList&lt;T&gt; state that has no public
            /// accessor. They are built once per closed generic type in the static constructor.
            /// </summary>
            private static readonly Func<LinkedList<T>, int> _getVersion;
            private static readonly Func<LinkedList<T>, SerializationInfo> _getSerializationInfo;
            private LinkedList<T> _list;
            private LinkedListNode<T> _node;
            private int _version;
            private T _current;
            /// <summary>
            /// Counts the elements yielded so far: 0 before the first MoveNext, and Count + 1 once
            /// enumeration has finished.
            /// </summary>
            private int _index;
            private SerializationInfo _siInfo; //A temporary variable which we need during deserialization.

            static Enumerator()
            {
                var targetType = typeof(LinkedList<T>);
                var param = Expression.Parameter(targetType);

                // If the runtime's LinkedList lacks these fields, the lookup gives null,
                // Expression.Field then throws, and the type initializer fails.
                var fiVersion = targetType.GetField("version", BindingFlags.NonPublic | BindingFlags.Instance);
                // Mono names the field _siInfo.
                var fiSI = targetType.GetField("siInfo", BindingFlags.NonPublic | BindingFlags.Instance)
                    ?? targetType.GetField("_siInfo", BindingFlags.NonPublic | BindingFlags.Instance);

                var efVersion = Expression.Field(param, fiVersion);
                _getVersion = Expression.Lambda<Func<LinkedList<T>, int>>(efVersion, param).Compile();

                var efSI = Expression.Field(param, fiSI);
                _getSerializationInfo = Expression.Lambda<Func<LinkedList<T>, SerializationInfo>>(efSI, param).Compile();
            }

            public T Current
            {
                get { return _current; }
            }

            object IEnumerator.Current
            {
                get
                {
                    // The non-generic Current throws before the first MoveNext and after the end,
                    // while the generic Current returns the default value in those cases.
                    if (_index == 0 || _index == (_list.Count + 1))
                    {
                        throw new InvalidOperationException(SystemSR.GetString("InvalidOperation_EnumOpCantHappen"));
                    }

                    return _current;
                }
            }

            internal Enumerator(LinkedList<T> list)
            {
                _list = list;
                // A snapshot of the version. Any later change to the list makes MoveNext and Reset
                // throw.
                _version = _getVersion(list);
                _node = list.Last;
                _current = default(T);
                _index = 0;
                _siInfo = null;
            }

            /// <summary>
            /// Keeps only the info at this point. The fields are restored in OnDeserialization,
            /// after the list itself has been deserialized.
            /// </summary>
            internal Enumerator(SerializationInfo info, StreamingContext context)
            {
                _siInfo = info;
                _list = null;
                _version = 0;
                _node = null;
                _current = default(T);
                _index = 0;
            }

            /// <summary>
            /// For the list [A, B, C], enumeration starts at C. Successive calls yield C, B and A
            /// with _index 1, 2 and 3. After A, Previous is null, so the next call sets _index to 4
            /// (Count + 1) and returns false.
            /// </summary>
            public bool MoveNext()
            {
                if (_version != _getVersion(_list))
                {
                    throw new InvalidOperationException(SystemSR.GetString("InvalidOperation_EnumFailedVersion"));
                }

                if (_node == null)
                {
                    _index = _list.Count + 1;
                    return false;
                }

                ++_index;
                _current = _node.Value;
                _node = _node.Previous;

                if (_node == _list.Last)
                {
                    _node = null;
                }

                return true;
            }

            /// <summary>
            /// Checks the version, then puts the enumerator back in its starting state at the last
            /// node.
            /// </summary>
            void IEnumerator.Reset()
            {
                if (_version != _getVersion(_list))
                {
                    throw new InvalidOperationException(SystemSR.GetString("InvalidOperation_EnumFailedVersion"));
                }

                _current = default(T);
                _node = _list.Last;
                _index = 0;
            }

            void IDisposable.Dispose()
            {
            }

            /// <summary>
            /// The node is not saved; it is rebuilt from _index when the object is deserialized.
            /// </summary>
            void ISerializable.GetObjectData(SerializationInfo info, StreamingContext context)
            {
                if (info == null)
                {
                    throw new ArgumentNullException("info");
                }

                info.AddValue(LinkedListName, _list);
                info.AddValue(VersionName, _version);
                info.AddValue(CurrentValueName, _current);
                info.AddValue(IndexName, _index);
            }

            void IDeserializationCallback.OnDeserialization(object sender)
            {
                if (_list != null)
                {
                    return;
                    //Somebody had a dependency on this Enumerator and fixed us up before the ObjectManager got a chance to notify us.                
                }

                if (_siInfo == null)
                {
                    throw new SerializationException(SystemSR.GetString("Serialization_InvalidOnDeser"));
                }

                _list = (LinkedList<T>)_siInfo.GetValue(LinkedListName, typeof(LinkedList<T>));
                _version = _siInfo.GetInt32(VersionName);
                _current = (T)_siInfo.GetValue(CurrentValueName, typeof(T));
                _index = _siInfo.GetInt32(IndexName);
                
                // While the list still holds pending serialization info its nodes are not rebuilt,
                // so its OnDeserialization runs first to make Last and Count valid.
                if (_getSerializationInfo(_list) != null)
                {
                    _list.OnDeserialization(sender);
                }

                // Rebuilds the position from the index. For example, with [A, B, C] and _index 2,
                // meaning C and B have been yielded, two Previous steps from C reach A, the next
                // element to return.
                if (_index == _list.Count + 1)
                {
                    //We reached end of enumeration
                    _node = null;
                }
                else
                {
                    _node = _list.Last;
                    if (_node != null)
                    {
                        if (_index != 0)
                        {
                            for (int i = 0; i < _index; i++)
                            {
                                _node = _node.Previous;
                            }

                            if (_node == _list.Last)
                            {
                                _node = null;
                            }
                        }
                    }
                }

                _siInfo = null; //We are done with this.
            }
        }
    }
}
