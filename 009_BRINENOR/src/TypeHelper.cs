/*
 * Builds and caches strongly typed accessors for static and instance properties and fields found
 * through reflection, and adds Type extension helpers. Each Expose* method resolves a PropertyInfo
 * or FieldInfo and looks it up in one of four concurrent dictionaries, keyed by the requested
 * value type and the member, plus the target type for instance members. On a miss, a Create*
 * method builds getter and setter generator closures over System.Linq.Expressions trees and passes
 * them, through Activator, to the internal constructor of an Exposed* wrapper. The wrappers keep
 * the generators in Lazy objects, so no expression tree is compiled until its delegate is first
 * read. The remaining methods create an instance through a compiled constructor call, and compare
 * or convert types between the reflection-only and executable load contexts.
 */
using System;
using System.Reflection;
using System.Collections.Concurrent;
using System.Linq.Expressions;
using System.Reflection.Emit;

namespace BRINENOR
{
    using ExposedProp_key = Tuple<Type, PropertyInfo>;
    using ExposedField_key = Tuple<Type, FieldInfo>;
    using ExposedInstProp_key = Tuple<Type, Type, PropertyInfo>;
    using ExposedInstField_key = Tuple<Type, Type, FieldInfo>;

    /// <summary>
    /// All shared state lives in the four static dictionaries below, which every thread uses.
    /// Nothing in this class removes an entry, so a cached accessor stays for as long as the
    /// dictionary exists.
    /// </summary>
    public static class TypeHelper
    {
        // create a concurrent dictionary for each type of reflection type we expose
        private static ConcurrentDictionary<ExposedProp_key, object> s_exposedStaticProperties = new ConcurrentDictionary<ExposedProp_key, object>();
        /// <summary>
        /// Keyed by the requested value type and the FieldInfo. The same FieldInfo requested with
        /// two different TFieldType arguments therefore yields two separate entries.
        /// </summary>
        private static ConcurrentDictionary<ExposedField_key, object> s_exposedStaticFields = new ConcurrentDictionary<ExposedField_key, object>();
        /// <summary>
        /// Instance keys put the target type first, then the value type, then the member.
        /// CreateExposedInstanceProperty reads them back in that order as Item1, Item2 and Item3.
        /// </summary>
        private static ConcurrentDictionary<ExposedInstProp_key, object> s_exposedInstanceProperties = new ConcurrentDictionary<ExposedInstProp_key, object>();
        /// <summary>
        /// Same key layout as the instance property cache, with a FieldInfo as the member.
        /// </summary>
        private static ConcurrentDictionary<ExposedInstField_key, object> s_exposedInstanceFields = new ConcurrentDictionary<ExposedInstField_key, object>();

        // ===================================================================================================
        public class ExposedStaticProperty<TPropType>
        {
            /// <summary>
            /// Stays null when the property has no get accessor. CanRead and Getter test this field
            /// directly; there is no separate flag.
            /// </summary>
            private readonly Lazy<StaticGetterDelegate<TPropType>> _getterGen;
            private readonly Lazy<StaticSetterDelegate<TPropType>> _setterGen;

            #region Constructors

            /// <summary>
            /// Each generator is wrapped in a Lazy that casts the returned Delegate to the typed
            /// delegate. Both compilation and the cast therefore happen on first use, and later
            /// reads reuse the result.
            /// </summary>
            internal ExposedStaticProperty(Func<Delegate> getterGen, Func<Delegate> setterGen)
            {
                // CreateExposedStaticProperty passes null for an accessor the property lacks. If
                // both are null the constructor throws ArgumentNullException, and it names
                // getterGen in that case.
                if (getterGen != null || setterGen != null) {
                    if (getterGen != null)
                        _getterGen = new Lazy<StaticGetterDelegate<TPropType>>(() => (StaticGetterDelegate<TPropType>)getterGen());
                    if (setterGen != null)
                        _setterGen = new Lazy<StaticSetterDelegate<TPropType>>(() => (StaticSetterDelegate<TPropType>)setterGen());
                } else {
                    throw new ArgumentNullException("getterGen");
                }
            }

            #endregion

            #region Properties

            public bool CanRead
            {
                get { return _getterGen != null; }
            }

            public bool CanWrite
            {
                get { return _setterGen != null; }
            }

            public StaticGetterDelegate<TPropType> Getter
            {
                // The first read forces the Lazy to compile the expression tree. Later reads
                // return the same delegate.
                get { return (_getterGen != null) ? _getterGen.Value : null; }
            }

            public StaticSetterDelegate<TPropType> Setter
            {
                get { return (_setterGen != null) ? _setterGen.Value : null; }
            }

            public TPropType Value
            {
                get
                {
                    // CanRead is tested first because _getterGen is null for a write-only
                    // property. Without the test, the next line would throw NullReferenceException
                    // instead of this message.
                    if (!CanRead)
                        throw new InvalidOperationException("Cannot read from property");
                    return _getterGen.Value();
                }
                set
                {
                    if (!CanWrite)
                        throw new InvalidOperationException("Cannot write to property");
                    _setterGen.Value(value);
                }
            }

            #endregion
        }

        // -----
        public class ExposedStaticField<TFieldType>
        {
            /// <summary>
            /// The constructor rejects null generators, so after construction both Lazy fields are
            /// always set.
            /// </summary>
            private readonly Lazy<StaticGetterDelegate<TFieldType>> _getterGen;
            private readonly Lazy<StaticSetterDelegate<TFieldType>> _setterGen;

            #region Constructors

            internal ExposedStaticField(Func<Delegate> getterGen, Func<Delegate> setterGen)
            {
                // CreateExposedStaticField always builds both generators, so these checks fire
                // only if another internal caller passes null.
                if (getterGen == null)
                    throw new ArgumentNullException("getterGen");
                else if (setterGen == null)
                    throw new ArgumentNullException("setterGen");

                _getterGen = new Lazy<StaticGetterDelegate<TFieldType>>(() => (StaticGetterDelegate<TFieldType>)getterGen());
                _setterGen = new Lazy<StaticSetterDelegate<TFieldType>>(() => (StaticSetterDelegate<TFieldType>)setterGen());
            }

            #endregion

            #region Properties

            public StaticGetterDelegate<TFieldType> Getter
            {
                get { return (_getterGen != null) ? _getterGen.Value : null; }
            }

            public StaticSetterDelegate<TFieldType> Setter
            {
                get { return (_setterGen != null) ? _setterGen.Value : null; }
            }

            public TFieldType Value
            {
                // No CanRead or CanWrite guard is needed here, because the constructor guarantees
                // that both Lazy fields exist.
                get { return _getterGen.Value(); }
                set { _setterGen.Value(value); }
            }

            #endregion
        }

        // -----
        public class ExposedInstanceProperty<T, TPropType>
        {
            private readonly Lazy<InstGetterDelegate<T, TPropType>> _getterGen;
            private readonly Lazy<InstSetterDelegate<T, TPropType>> _setterGen;

            #region Constructors

            internal ExposedInstanceProperty(Func<Delegate> getterGen, Func<Delegate> setterGen)
            {
                // Same rule as in the static property wrapper: a null generator means that
                // accessor is absent, and a call with both absent is rejected.
                if (getterGen != null || setterGen != null) {
                    if (getterGen != null)
                        _getterGen = new Lazy<InstGetterDelegate<T, TPropType>>(() => (InstGetterDelegate<T, TPropType>)getterGen());
                    if (setterGen != null)
                        _setterGen = new Lazy<InstSetterDelegate<T, TPropType>>(() => (InstSetterDelegate<T, TPropType>)setterGen());
                } else {
                    throw new ArgumentNullException("getterGen");
                }
            }

            #endregion

            #region Properties

            public bool CanRead
            {
                get { return (_getterGen != null); }
            }

            public bool CanWrite
            {
                get { return (_setterGen != null); }
            }

            public InstGetterDelegate<T, TPropType> Getter
            {
                get { return (_getterGen != null) ? _getterGen.Value : null; }
            }
            
            public InstSetterDelegate<T, TPropType> Setter
            {
                get { return (_setterGen != null) ? _setterGen.Value : null; }
            }

            /// <summary>
            /// The indexer takes the target object, so accessor[obj] reads the property on obj and
            /// accessor[obj] = v writes it.
            /// </summary>
            public TPropType this[T obj]
            {
                get
                {
                    if (!CanRead)
                        throw new InvalidOperationException("Cannot read from property");
                    // A null target is rejected before the compiled delegate receives it. For a
                    // value-type T this comparison is always false.
                    if (obj == null)
                        throw new ArgumentNullException("obj");
                    return Getter(obj);
                }
                set
                {
                    if (!CanWrite)
                        throw new InvalidOperationException("Cannot write to property");
                    if (obj == null)
                        throw new ArgumentNullException("obj");
                    Setter(obj, value);
                }
            }

            #endregion
        }

        // -----
        public class ExposedInstanceField<T, TFieldType>
        {
            private readonly Lazy<InstGetterDelegate<T, TFieldType>> _getterGen;
            private readonly Lazy<InstSetterDelegate<T, TFieldType>> _setterGen;

            #region Constructors

            internal ExposedInstanceField(Func<Delegate> getterGen, Func<Delegate> setterGen)
            {
                if (getterGen == null)
                    throw new ArgumentNullException("getterGen");
                else if (setterGen == null)
                    throw new ArgumentNullException("setterGen");

                _getterGen = new Lazy<InstGetterDelegate<T, TFieldType>>(() => (InstGetterDelegate<T, TFieldType>)getterGen());
                _setterGen = new Lazy<InstSetterDelegate<T, TFieldType>>(() => (InstSetterDelegate<T, TFieldType>)setterGen());
            }

            #endregion

            #region Properties

            public InstGetterDelegate<T, TFieldType> Getter
            {
                // Reads _getterGen.Value with no null test, relying on the constructor's guarantee
                // that both generators exist.
                get { return _getterGen.Value; }
            }

            public InstSetterDelegate<T, TFieldType> Setter
            {
                get { return _setterGen.Value; }
            }

            public TFieldType this[T obj]
            {
                get
                {
                    if (obj == null)
                        throw new ArgumentNullException("obj");
                    return _getterGen.Value(obj);
                }
                set
                {
                    if (obj == null)
                        throw new ArgumentNullException("obj");
                    _setterGen.Value(obj, value);
                }
            }

            #endregion
        }

        // ===================================================================================================
        // Create the default constructor of a type
        public static object Instantiate(this Type @this)
        {
            // Extension methods can be called on a null receiver, so this explicit throw gives the
            // same exception an instance method call would. The same check opens the other
            // extension methods below.
            if (@this == null)
                throw new NullReferenceException();

            // validate the type has a default constructor
            ConstructorInfo ctorInfo = @this.GetConstructor(Type.EmptyTypes);
            // GetConstructor(Type.EmptyTypes) with default binding finds only a public
            // parameterless instance constructor. A struct without a declared one gets null here,
            // so typeof(int).Instantiate() returns null rather than 0.
            if (ctorInfo == null)
                return null;
            
            // A fresh lambda is built and compiled on every call and is then invoked once; nothing
            // is cached.
            var lambda = Expression.Lambda<Func<object>>(Expression.New(@this));
            return lambda.Compile()();
        }

        #region check Reflection-Only methods
        
        /// <summary>
        /// Detection relies on the runtime class name of the Type object, because reflection-only
        /// types are represented by a distinct internal Type subclass. Mono has no such subclass,
        /// so there the type's assembly tells.
        /// </summary>
        public static bool IsReflectionOnly(this Type @this)
        {
            if (@this == null)
                throw new NullReferenceException();

            // The || short-circuits, so Assembly.ReflectionOnly is read only when the class name
            // test fails.
            return (@this.GetType().FullName == "System.ReflectionOnlyType") || @this.Assembly.ReflectionOnly;
        }

        /// <summary>
        /// A type not already reflection-only is reloaded by its assembly-qualified name into the
        /// reflection-only context. Because throwIfNotFound is false, a type that cannot be found
        /// there yields null rather than an exception.
        /// </summary>
        public static Type AsReflectionOnly(this Type @this)
        {
            if (@this == null)
                throw new NullReferenceException();
            if (IsReflectionOnly(@this))
                return @this;
            else
                return Type.ReflectionOnlyGetType(@this.AssemblyQualifiedName, false, false);
        }

        /// <summary>
        /// The inverse of AsReflectionOnly. It returns the input unchanged unless it is
        /// reflection-only, and only then loads the executable type by name.
        /// </summary>
        public static Type AsExecutable(this Type @this)
        {
            if (@this == null)
                throw new NullReferenceException();
            if (!IsReflectionOnly(@this))    // we don't want to attempt to load the assembly if not needed
                return @this;
            
            // try to load the type
            @this = Type.GetType(@this.AssemblyQualifiedName);
            // Type.GetType returns null if loading fails, and in that case null is returned.
            return (@this == null || IsReflectionOnly(@this)) ? null : @this;
        }

        #endregion

        #region reflection-only equivalents of native Type methods

        /// <summary>
        /// Both sides are converted to the reflection-only context, so a reflection-only type and
        /// its executable counterpart compare equal. A null other throws NullReferenceException
        /// inside AsReflectionOnly. If neither type can be found reflection-only, both sides are
        /// null and the result is true.
        /// </summary>
        public static bool ReflectionEquals(this Type @this, Type other)
        {
            if (@this == null)
                throw new NullReferenceException();
            return (AsReflectionOnly(@this) == AsReflectionOnly(other));
        }

        public static bool ReflectionIsSubclassOf(this Type @this, Type c)
        {
            if (@this == null)
                throw new NullReferenceException();
            return AsReflectionOnly(@this).IsSubclassOf(AsReflectionOnly(c));
        }
        /// <summary>
        /// Same conversion as above. IsAssignableFrom returns false when the converted c is null.
        /// </summary>
        public static bool ReflectionIsAssignableFrom(this Type @this, Type c)
        {
            if (@this == null)
                throw new NullReferenceException();
            return AsReflectionOnly(@this).IsAssignableFrom(AsReflectionOnly(c));
        }

        #endregion
        
        #region Exposed reflection types
        
        /// <summary>
        /// Forwards typeof(T) to the Type overload. T only names the declaring type and does not
        /// become part of the cache key.
        /// </summary>
        public static ExposedStaticProperty<TPropType> ExposeStaticProperty<T, TPropType>(string propName)
        {
            return TypeHelper.ExposeStaticProperty<TPropType>(typeof(T), propName);
        }
        public static ExposedStaticProperty<TPropType> ExposeStaticProperty<TPropType>(Type type, string propName)
        {
            if (type == null)
                throw new ArgumentNullException("type");
            if (propName == null)
                throw new ArgumentNullException("propName");
            // These binding flags limit the lookup to static, non-public properties. A property
            // they do not match leaves propInfo null, which leads to the ArgumentException below.
            PropertyInfo propInfo = type.GetProperty(propName, BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.FlattenHierarchy);
            if (propInfo == null)
                throw new ArgumentException("No such property was found in " + type.FullName, "propName");
            return TypeHelper.ExposeStaticProperty<TPropType>(propInfo);
        }	        
        /// Exposes a PropertyInfo instance as a strongly-typed static property
        public static ExposedStaticProperty<TPropType> ExposeStaticProperty<TPropType>(PropertyInfo propInfo)
        {
            if (propInfo == null)
                throw new ArgumentNullException("propInfo");

            // first try to find existing instance
            ExposedProp_key key = new ExposedProp_key(typeof(TPropType), propInfo);
            object staticAccessor;
            // A hit returns from TryGetValue without reaching GetOrAdd. On a miss, GetOrAdd may
            // run the factory on several racing threads but stores and returns only one result.
            // The extra runs are cheap, because the factory only builds closures and a wrapper and
            // compiles nothing.
            if (!s_exposedStaticProperties.TryGetValue(key, out staticAccessor)) {
                staticAccessor = s_exposedStaticProperties.GetOrAdd(key, CreateExposedStaticProperty);
            }
            // The cast holds because the factory built ExposedStaticProperty<key.Item1>, and Item1
            // is typeof(TPropType). For example, the key (typeof(int), P) always maps to an
            // ExposedStaticProperty<int>.
            return (ExposedStaticProperty<TPropType>)staticAccessor;
        }
        private static object CreateExposedStaticProperty(ExposedProp_key key)
        {
            // Unpacks the tuple key for the typed overload: Item1 is the value type and Item2 is
            // the member.
            return TypeHelper.CreateExposedStaticProperty(key.Item1, key.Item2);
        }
        private static object CreateExposedStaticProperty(Type propType, PropertyInfo propInfo)
        {
            // A generator stays null when the property lacks that accessor. The wrapper then
            // reports CanRead or CanWrite as false.
            Func<Delegate> getterGen = null;
            Func<Delegate> setterGen = null;

            if (propInfo.CanRead) {
                // [static] read accessor
                Type getterDelegateType = typeof(StaticGetterDelegate<>).MakeGenericType(propType);
                // The closure defers Expression.Lambda and Compile until the wrapper's Lazy asks
                // for them. Any exception from building the tree, such as one caused by a
                // TPropType that does not match the property, therefore appears on first access,
                // not here.
                getterGen = () =>
                {
                    // A null instance expression makes Expression.Property read a static property,
                    // and the lambda takes no parameters.
                    return Expression.Lambda(getterDelegateType,
                        Expression.Property(null, propInfo), null
                    ).Compile();
                };
            }
            if (propInfo.CanWrite) {
                // [static] write accessor
                ParameterExpression valueParam = Expression.Parameter(propType);
                // valueParam is created once outside the closure and captured. The setter lambda
                // takes that single parameter and assigns it to the property.
                Type setterDelegateType = typeof(StaticSetterDelegate<>).MakeGenericType(propType);
                setterGen = () =>
                {
                    return Expression.Lambda(setterDelegateType,
                        Expression.Assign(Expression.Property(null, propInfo), valueParam),
                        new ParameterExpression[] { valueParam }
					).Compile();
                };
            }

            // create new instance, that will expose 'get' and/or 'set' accessors
            Type exposedPropGenType = typeof(ExposedStaticProperty<>).MakeGenericType(propType);
            // The Exposed* constructors are internal, hence the NonPublic | Instance flags. The
            // argument array follows the (getterGen, setterGen) parameter order.
            return Activator.CreateInstance(exposedPropGenType,
                BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.CreateInstance,
                null,
                new object[] { getterGen, setterGen },
                null, null
            );
        }

        // -----
        public static ExposedStaticField<TFieldType> ExposeStaticField<T, TFieldType>(string fieldName)
        {
            // Forwards typeof(T) to the Type overload, the same way ExposeStaticProperty does.
            return ExposeStaticField<TFieldType>(typeof(T), fieldName);
        }
        public static ExposedStaticField<TFieldType> ExposeStaticField<TFieldType>(Type type, string fieldName)
        {
            if (type == null)
                throw new ArgumentNullException("type");
            if (fieldName == null)
                throw new ArgumentNullException("fieldName");
            // Same flag rule as for properties: only static, non-public fields match.
            FieldInfo fieldInfo = type.GetField(fieldName, BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.FlattenHierarchy);
            if (fieldInfo == null)
                throw new ArgumentException("No such field was found in " + type.FullName, "fieldName");
            return TypeHelper.ExposeStaticField<TFieldType>(fieldInfo);
        }
        /// Exposes a FieldInfo instance as a strongly-typed static field
        public static ExposedStaticField<TFieldType> ExposeStaticField<TFieldType>(FieldInfo fieldInfo)
        {
            if (fieldInfo == null)
                throw new ArgumentNullException("fieldInfo");

            // first try to find existing instance
            ExposedField_key key = new ExposedField_key(typeof(TFieldType), fieldInfo);
            object staticAccessor;
            // Same lookup-then-GetOrAdd pattern as ExposeStaticProperty, against the static field
            // dictionary.
            if (!s_exposedStaticFields.TryGetValue(key, out staticAccessor))
                staticAccessor = s_exposedStaticFields.GetOrAdd(key, CreateExposedStaticField);

            return (ExposedStaticField<TFieldType>)staticAccessor;
        }
        private static object CreateExposedStaticField(ExposedField_key key)
        {
            return TypeHelper.CreateExposedStaticField(key.Item1, key.Item2);
        }
        private static object CreateExposedStaticField(Type fieldType, FieldInfo fieldInfo)
        {
            // Unlike the property version, this checks no accessor flags and always builds both
            // generators. The delegate type is also resolved inside each closure, so even
            // MakeGenericType waits until first access.
            Func<Delegate> getterGen = () =>
            {
                // static read accessor
                Type getterDelegateType = typeof(StaticGetterDelegate<>).MakeGenericType(fieldType);
                // Expression.Field with a null instance expression reads a static field.
                return Expression.Lambda(getterDelegateType,
                    Expression.Field(null, fieldInfo), null
                ).Compile();
            };
            Func<Delegate> setterGen = () =>
            {
                // static write accessor
                ParameterExpression valueParam = Expression.Parameter(fieldType);
                Type setterDelegateType = typeof(StaticSetterDelegate<>).MakeGenericType(fieldType);
                return Expression.Lambda(setterDelegateType,
                    Expression.Assign(Expression.Field(null, fieldInfo), valueParam),
                    new ParameterExpression[] { valueParam }
                ).Compile();
            };

            // create new instance, that will expose static 'get' and/or 'set' accessors
            Type exposedFieldGenType = typeof(ExposedStaticField<>).MakeGenericType(fieldType);
            return Activator.CreateInstance(exposedFieldGenType,
                BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.CreateInstance,
                null,
                new object[] { getterGen, setterGen },
                null, null
            );
        }

        // -----
        public static ExposedInstanceProperty<T, TPropType> ExposeInstanceProperty<T, TPropType>(string propName)
        {
            if (propName == null)
                throw new ArgumentNullException("propName");
            // typeof(T) serves as the declaring type, and the search is limited to non-public
            // instance properties.
            PropertyInfo propInfo = typeof(T).GetProperty(propName, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.FlattenHierarchy);
            if (propInfo == null)
                throw new ArgumentException("No such property was found in " + typeof(T).FullName, "propName");
            return ExposeInstanceProperty<T, TPropType>(propInfo);
        }
        /// Exposes a PropertyInfo instance as a strongly-typed property
        public static ExposedInstanceProperty<T, TPropType> ExposeInstanceProperty<T, TPropType>(PropertyInfo propInfo)
        {
            if (propInfo == null)
                throw new ArgumentNullException("propInfo");

            // first try to find existing instance
            ExposedInstProp_key key = new ExposedInstProp_key(typeof(T), typeof(TPropType), propInfo);
            object instAccessor;
            // Same cache pattern as the static wrappers. Because the key starts with typeof(T),
            // one property requested through a base T and through a derived T yields two separate
            // wrappers.
            if (!s_exposedInstanceProperties.TryGetValue(key, out instAccessor))
                instAccessor = s_exposedInstanceProperties.GetOrAdd(key, CreateExposedInstanceProperty);

            return (ExposedInstanceProperty<T, TPropType>)instAccessor;
        }
        private static object CreateExposedInstanceProperty(ExposedInstProp_key key)
        {
            return TypeHelper.CreateExposedInstanceProperty(key.Item1, key.Item2, key.Item3);
        }
        /// <summary>
        /// targetParam is built once and shared by the getter and setter trees, so both compiled
        /// delegates take the target as their first argument.
        /// </summary>
        private static object CreateExposedInstanceProperty(Type targetType, Type propType, PropertyInfo propInfo)
        {
            // [instance] target param
            ParameterExpression targetParam = Expression.Parameter(targetType);

            // access to the [unprepared] property
            Func<Delegate> getterGen = null;
            Func<Delegate> setterGen = null;

            if (propInfo.CanRead) {
                // [instance] read accessor
                Type getterDelegateType = typeof(InstGetterDelegate<,>).MakeGenericType(targetType, propType);
                getterGen = () =>
                {
                    return Expression.Lambda(getterDelegateType,
                        Expression.Property(targetParam, propInfo),
                        new ParameterExpression[] { targetParam }
                    ).Compile();
                };
            }
            if (propInfo.CanWrite) {
                // [instance] write accessor
                ParameterExpression valueParam = Expression.Parameter(propType);
                Type setterDelegateType = typeof(InstSetterDelegate<,>).MakeGenericType(targetType, propType);
                setterGen = () =>
                {
                    // The parameter list puts targetParam before valueParam, matching the
                    // Setter(obj, value) call in the wrapper's indexer.
                    return Expression.Lambda(setterDelegateType,
                        Expression.Assign(Expression.Property(targetParam, propInfo), valueParam),
                        new ParameterExpression[] { targetParam, valueParam }
                    ).Compile();
                };
            }
            // create new instance, that will expose 'get' and/or 'set' accessors
            Type exposedPropGenType = typeof(ExposedInstanceProperty<,>).MakeGenericType(targetType, propType);
            return Activator.CreateInstance(exposedPropGenType,
                BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.CreateInstance,
                null,
                new object[] { getterGen, setterGen },
                null, null
            );
        }

        // -----
        public static ExposedInstanceField<T, TFieldType> ExposeInstanceField<T, TFieldType>(string fieldName)
        {
            if (fieldName == null)
                throw new ArgumentNullException("fieldName");
            // Looks up non-public instance fields declared on typeof(T). A miss throws an
            // ArgumentException naming fieldName.
            FieldInfo fieldInfo = typeof(T).GetField(fieldName, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.FlattenHierarchy);
            if (fieldInfo == null)
                throw new ArgumentException("No such field was found in " + typeof(T).FullName, "fieldName");
            return TypeHelper.ExposeInstanceField<T, TFieldType>(fieldInfo);
        }
        /// Exposes a FieldInfo instance as a strongly-typed field
        public static ExposedInstanceField<T, TFieldType> ExposeInstanceField<T, TFieldType>(FieldInfo fieldInfo)
        {
            if (fieldInfo == null)
                throw new ArgumentNullException("fieldInfo");

            // first try to find existing instance
            ExposedInstField_key key = new ExposedInstField_key(typeof(T), typeof(TFieldType), fieldInfo);
            object instAccessor;
            if (!s_exposedInstanceFields.TryGetValue(key, out instAccessor))
                instAccessor = s_exposedInstanceFields.GetOrAdd(key, CreateExposedInstanceField);

            return (ExposedInstanceField<T, TFieldType>)instAccessor;
        }
        private static object CreateExposedInstanceField(ExposedInstField_key key)
        {
            return TypeHelper.CreateExposedInstanceField(key.Item1, key.Item2, key.Item3);
        }
        /// <summary>
        /// As in the static field version, both generators are always built, whatever the field is.
        /// </summary>
        private static object CreateExposedInstanceField(Type targetType, Type fieldType, FieldInfo fieldInfo)
        {
            // [instance] target param
            ParameterExpression targetParam = Expression.Parameter(targetType);

            // [instance] read accessor
            Func<Delegate> getterGen = () =>
            {
                // MakeGenericType runs inside the closure, so no delegate type is constructed
                // until first access.
                Type getterDelegateType = typeof(InstGetterDelegate<,>).MakeGenericType(targetType, fieldType);
                return Expression.Lambda(getterDelegateType,
                    Expression.Field(targetParam, fieldInfo),
                    new ParameterExpression[] { targetParam }
                ).Compile();
            };
            // [instance] write accessor
            Func<Delegate> setterGen = () =>
            {
                // valueParam is created inside the closure, so each compilation gets its own
                // parameter. The property setter, by contrast, captures one made in advance.
                ParameterExpression valueParam = Expression.Parameter(fieldType);
                Type setterDelegateType = typeof(InstSetterDelegate<,>).MakeGenericType(targetType, fieldType);
                return Expression.Lambda(setterDelegateType,
                    Expression.Assign(Expression.Field(targetParam, fieldInfo), valueParam),
                    new ParameterExpression[] { targetParam, valueParam }
                ).Compile();
            };
            
            // create new instance, that will expose 'get' and/or 'set' accessors
            Type exposedFieldGenType = typeof(ExposedInstanceField<,>).MakeGenericType(targetType, fieldType);
            return Activator.CreateInstance(exposedFieldGenType,
                BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.CreateInstance,
                null,
                new object[] { getterGen, setterGen },
                null, null
            );
        }
        #endregion

        // -------
        private static DynamicMethod GetDynamicMethod(MethodInfo mi)
        {
            // Reads the non-public m_owner field from the runtime class of mi and casts its value
            // to DynamicMethod. GetField returns null if that class has no such field, and the
            // GetValue call on it then throws NullReferenceException.
            return (DynamicMethod)mi.GetType().GetField("m_owner", BindingFlags.NonPublic|BindingFlags.Instance).GetValue(mi);
        }
    }
}
