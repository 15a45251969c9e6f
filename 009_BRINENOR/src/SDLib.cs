/*
 * Gathers small WinForms and collection helpers. Extension methods pause and resume a control's
 * redrawing by calling non-public Control members found by reflection, and fall back to layout
 * suspension when those members are absent. Event argument classes carry sets of added, changed or
 * removed items. The file also holds a typed weak reference and a comparer that reverses another
 * comparer's order. Each update delegate is built once, on first use, through Lazy, so the
 * reflection and compilation cost is paid only once per process.
 */
namespace BRINENOR {

using System;
using System.Linq.Expressions;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;
using System.Collections.Generic;
using System.Windows.Forms;
using BRINENOR;

public static class ControlUpdateHelper
{
    private delegate void BeginUpdateDelegate(Control control);
    private delegate bool EndUpdateDelegate(Control control, bool invalidate);

    /// <summary>
    /// Compiling an expression tree gives a delegate that calls the private method directly,
    /// instead of going through MethodInfo.Invoke on every call.
    /// </summary>
    private static Lazy<BeginUpdateDelegate> _beginUpdateMethod = 
      new Lazy<BeginUpdateDelegate>(() =>
      {
          BindingFlags bindingFlags = BindingFlags.Instance | BindingFlags.NonPublic;
          MethodInfo method = typeof(Control).GetMethod("BeginUpdateInternal", bindingFlags);
          // Mono's Control has no BeginUpdateInternal: suspending layout is the nearest it offers.
          if (method == null)
              return c => c.SuspendLayout();
          ParameterExpression control = Expression.Parameter(typeof(Control));
          MethodCallExpression body = Expression.Call(control, method);
          return Expression.Lambda<BeginUpdateDelegate>(body, control).Compile();
      });

    private static Lazy<EndUpdateDelegate> _endUpdateMethod =
        new Lazy<EndUpdateDelegate>(() =>
        {
            BindingFlags bindingFlags = BindingFlags.Instance | BindingFlags.NonPublic;
            // Passing the parameter types selects only the overload taking a single bool.
            MethodInfo method = typeof(Control).GetMethod("EndUpdateInternal", bindingFlags, 
                Type.DefaultBinder, new Type[] { typeof(Boolean) }, null);
            // In the fallback, ResumeLayout runs first, and when invalidate is true the control
            // and its children are repainted; the delegate returns true in every case.
            if (method == null)
                return (c, inv) =>
                {
                    c.ResumeLayout(inv);
                    if (inv) c.Invalidate(true);
                    return true;
                };
            ParameterExpression control = Expression.Parameter(typeof(Control));
            ParameterExpression invalidate = Expression.Parameter(typeof(Boolean));
            MethodCallExpression body = Expression.Call(control, method, invalidate);
            return Expression.Lambda<EndUpdateDelegate>(body, control, invalidate).Compile();
        });

    /// <summary>
    /// Each call is meant to be matched by a later EndUpdate, since the fallback's SuspendLayout
    /// counts nesting.
    /// </summary>
    public static void BeginUpdate(this Control control)
    {
        _beginUpdateMethod.Value(control);
    }

    /// <summary>
    /// The invalidate parameter defaults to true, so the control repaints unless the caller opts
    /// out.
    /// </summary>
    public static void EndUpdate(this Control control, bool invalidate = true)
    {
        _endUpdateMethod.Value(control, invalidate);
    }
}

public class ItemsAddedEventArgs<T> : EventArgs
{
    public ISet<T> Items { get; set; }

    public ItemsAddedEventArgs() : base() { }
}

public class ItemsChangedEventArgs<T> : EventArgs
{
    /// <summary>
    /// Maps each changed item to its own set of strings.
    /// </summary>
    public IDictionary<T, ISet<string>> Changes { get; set; }

    public ItemsChangedEventArgs() : base() { }
}

public class ItemsRemovedEventArgs<T> : EventArgs
{
    public ISet<T> Items { get; set; }

    public ItemsRemovedEventArgs() : base() { }
}

[Serializable]
public class WeakReference<T> : WeakReference where T : class
{
    public WeakReference(T target = null) : this(target, trackResurrection: false) { }

    public WeakReference(T target, bool trackResurrection) : base(target, trackResurrection) { }

    /// <summary>
    /// Reads back the stored target and throws when it is non-null but not a T, so the cast in
    /// Target cannot then fail on type.
    /// </summary>
    protected WeakReference(SerializationInfo info, StreamingContext context) : base(info, context)
    {
        object serializedTarget = info.GetValue("TrackedObject", typeof(object));
        T target = serializedTarget as T;
        if ((serializedTarget != null) && (target == null)) {
            throw new SerializationException("Encountered incorrect type in serialization information");
        }
    }

    public new T Target
    {
        // Yields null once the target has been collected.
        get { return (T)base.Target; }
        set { base.Target = value; }
    }

    public static implicit operator T(WeakReference<T> reference)
    {
        // A null reference converts to null instead of throwing, and a collected target also gives
        // null.
        return (reference == null) ? null : reference.Target;
    }
}

public sealed class NegateComparer<T> : IComparer<T>
{
    private IComparer<T> underlyingComparer;

    public NegateComparer() { underlyingComparer = Comparer<T>.Default; }

    public NegateComparer(IComparer<T> underlyingComparer) { this.underlyingComparer = underlyingComparer; }

    /// <summary>
    /// Negation flips the order: if the underlying comparer returns 1 for (5, 3), this returns -1,
    /// so 5 sorts first.
    /// </summary>
    public int Compare(T obj1, T obj2) { return -underlyingComparer.Compare(obj1, obj2); }
}

}
