using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using BRINENOR;
using BRINENOR.CALRAREN.Leasing;
using BRINENOR.GK3;
using Xunit;

namespace GK3.Tests
{
    public class UtilityTests
    {
        [Fact]
        public void ObservableCollectionHandsAddsAndRemovesToItsConsumer()
        {
            var collection = new ThreadSafeObservableCollection<string> { "a" };
            var seen = new List<string>();
            var events = new List<NotifyCollectionChangedAction>();
            IDisposable subscription = collection.ConsumerManager.SubscribeWith(
                items => seen.AddRange(items),
                (sender, e) =>
                {
                    events.Add(e.Action);
                    seen.Clear();
                    seen.AddRange(e.View.Cast<string>());
                });

            Assert.Equal(new[] { "a" }, seen);
            collection.Add("b");
            Assert.Equal(new[] { "a", "b" }, seen);
            collection.Remove("a");
            Assert.Equal(new[] { "b" }, seen);
            Assert.Equal(new[] { NotifyCollectionChangedAction.Add, NotifyCollectionChangedAction.Remove }, events.ToArray());

            subscription.Dispose();
            collection.Add("c");
            Assert.Equal(2, events.Count);
            Assert.Equal(new[] { "b", "c" }, collection.ConsumerManager.GetSnapshot());
        }

        [Fact]
        public void DispatcherThreadRunsAllWorkSentFromManyThreadsWhileItRunsPostedWorkAndEndsSendsAtShutdown()
        {
            using (var handle = ThreadDispatcher.Create("Dispatcher test", true))
            {
                var dispatcher = handle.Dispatcher;
                int sent = 0, posted = 0;
                var senders = Enumerable.Range(0, 4).Select(_ => System.Threading.Tasks.Task.Run(() =>
                {
                    for (int i = 0; i < 3000; i++) DispatcherHelper.Send(dispatcher, () => sent++);
                })).ToArray();
                // Work is posted at two priorities for as long as the senders send.
                int queued = 0;
                var watch = System.Diagnostics.Stopwatch.StartNew();
                while (senders.Any(s => !s.IsCompleted) && watch.Elapsed < TimeSpan.FromSeconds(60))
                {
                    dispatcher.BeginInvoke(queued++ % 2 == 0 ? System.Windows.Threading.DispatcherPriority.Normal : System.Windows.Threading.DispatcherPriority.Background, new Action(() => posted++));
                    if (queued - Volatile.Read(ref posted) > 50) Thread.Sleep(0);
                }
                Assert.True(senders.All(s => s.IsCompleted), "sent work left waiting");
                var done = new ManualResetEventSlim();
                dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, new Action(done.Set));
                Assert.True(done.Wait(60000), "posted work left waiting");
                Assert.Equal(12000, sent);
                Assert.Equal(queued, posted);

                // Work sent while the dispatcher shuts down is not run, and the sender goes on.
                var release = new ManualResetEventSlim();
                dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal, new Action(release.Wait));
                handle.Dispose();
                var late = new Thread(() => DispatcherHelper.Send(dispatcher, () => sent++)) { IsBackground = true };
                late.Start();
                Assert.True(SpinWait.SpinUntil(() => (late.ThreadState & ThreadState.WaitSleepJoin) != 0, 60000));
                release.Set();
                Assert.True(late.Join(60000), "a send to a dispatcher that shut down left waiting");
                Assert.Equal(12000, sent);
                // Work posted after the shutdown (a timer's last tick) is dropped without an error.
                Assert.True(dispatcher.Thread.Join(60000));
                dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() => sent++));
                Assert.Equal(12000, sent);
            }
        }

        [Fact]
        public void CoalescerCombinesActionsPerItemAndPipesThemOn()
        {
            using (var coalescer = new SetActionCoalescer<int>(TimeSpan.FromSeconds(1)))
            {
                var target = new RecordingActions();
                coalescer.PipeTo(target);
                coalescer.AddItem(1);
                coalescer.RemoveItem(1);                       // add then remove cancels out
                coalescer.RemoveItem(2);
                coalescer.AddItem(2);                          // remove then add is a change
                coalescer.AddItem(3);
                coalescer.ChangeItem(4, new HashSet<string> { "Bid" });
                coalescer.ChangeItem(4, new HashSet<string> { "Ask" });
                Assert.True(SpinWait.SpinUntil(() => target.Log.Count >= 3, 5000));
                Thread.Sleep(100);
                Assert.Equal(new[] { "change 2 *", "change 4 Ask,Bid", "add 3" }, target.Log);

                coalescer.RemoveAllItems();
                Assert.True(SpinWait.SpinUntil(() => target.Log.Count == 4, 5000));
                Assert.Equal("remove all", target.Log[3]);
            }
        }

        private class RecordingActions : ISetActions<int>
        {
            public readonly List<string> Log = new List<string>();

            public void AddItem(int item) { Log.Add("add " + item); }

            public void ChangeItem(int item, ISet<string> changedProperties = null)
            {
                Log.Add("change " + item + " " + (changedProperties == null ? "*" : string.Join(",", changedProperties.OrderBy(p => p))));
            }

            public void RemoveItem(int item) { Log.Add("remove " + item); }

            public void RemoveAllItems() { Log.Add("remove all"); }

            public void ResetItems() { Log.Add("reset"); }
        }

        [Fact]
        public void LinkedListEnumeratesInReverseAndNoticesChanges()
        {
            var list = new LinkedList<int>(new[] { 1, 2, 3 });
            Assert.Equal(new[] { 3, 2, 1 }, list.Reverse());
            IEnumerator<int> enumerator = list.Reverse().GetEnumerator();
            enumerator.MoveNext();
            list.AddLast(4);
            Assert.Throws<InvalidOperationException>(() => enumerator.MoveNext());
        }

        [Fact]
        public void ControlUpdatePausesAndResumesLayout()
        {
            using (var panel = new Panel())
            {
                var child = new Button { Dock = DockStyle.Fill };
                panel.Controls.Add(child);
                panel.BeginUpdate();
                panel.Size = new System.Drawing.Size(200, 100);
                panel.EndUpdate();
                Assert.Equal(panel.ClientSize, child.Size);
            }
        }

        [Fact]
        public void HelpersCompareAndHashByValue()
        {
            Assert.True(EquatableHelper.AreEqual("x", (object)"x"));
            Assert.False(EquatableHelper.AreEqual("x", (object)1));
            Assert.True(EquatableHelper.AreEqual<string>(null, null));
            Assert.Equal(HashCodeHelper.GetHashCodeShallow("a", 1), HashCodeHelper.GetHashCodeShallowMany(new object[] { "a", 1 }));
            Assert.NotEqual(HashCodeHelper.CombineHashCodes(1, 2), HashCodeHelper.CombineHashCodes(2, 1));

            var dictionary = new Dictionary<string, int>();
            Assert.Equal(1, dictionary.GetOrAdd("k", _ => 1));
            Assert.Equal(1, dictionary.GetOrAdd("k", 2));
            Assert.Equal(5, dictionary.AddOrUpdate("k", _ => 0, (_, old) => old + 4));
            ReadOnlyDictionary<string, int> view = dictionary.AsReadOnly();
            dictionary["j"] = 3;
            Assert.Equal(2, view.Count);
        }

        [Fact]
        public void LeaseFreerLeftToTheFinalizerDoesNotThrow()
        {
            using (var freer = new Tenant().LeaseStore.BuildFreer())
            {
                // The finalizer runs on a thread of its own, which does not hold the freer's locks.
                Exception thrown = null;
                var finalizer = new Thread(() =>
                {
                    try { typeof(LeaseFreer).GetMethod("Finalize", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(freer, null); }
                    catch (TargetInvocationException x) { thrown = x.InnerException; }
                });
                finalizer.Start();
                finalizer.Join();
                Assert.Null(thrown);
            }
        }

        private class Tenant : IReferenceTenant
        {
            public Tenant() { LeaseStore = new LeaseStore(this); }
            public LeaseStore LeaseStore { get; private set; }
        }
    }
}
