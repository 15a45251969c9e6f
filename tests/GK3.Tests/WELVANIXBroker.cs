using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading;
using System.Windows.Threading;
using System.Xml;
using BRINENOR.CALRAREN;
using T4;
using T4.API;
using T4.Connections;
using T4.Messages;
using Xunit;

namespace GK3.Tests
{
    /// <summary>
    /// The broker adapter (part 001) from behind the licence check. No licence value exists, so the
    /// adapter's constructor and 011's Host constructor both stop at that check; the test goes on
    /// with their remaining steps: the Host connects to this test, which plays the broker's host on
    /// 127.0.0.1 with part 012's listener, and the adapter runs on its own dispatcher thread and is
    /// handed to the core as a launched adapter.
    /// The broker API is not in the program's folder, where test discovery looks for what the
    /// methods of this assembly name: so no method signature here, lambdas included, names one of
    /// its types; they stand in fields and method bodies only, and test code keeps to that too.
    /// </summary>
    sealed class WELVANIXBroker : IDisposable
    {
        private const BindingFlags Flags = BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public;

        private readonly ConnectionSvr _listener;
        private Connection _server;
        private readonly ManualResetEvent _connected = new ManualResetEvent(false);
        private readonly List<Message> _received = new List<Message>();
        private readonly AutoResetEvent _gotMessage = new AutoResetEvent(false);
        private readonly int _port;
        private readonly AdapterInfo _info;
        private Dispatcher _dispatcher;

        private Host _host;

        /// <summary>
        /// The 011 Host (typed object, see above).
        /// </summary>
        public object Host { get { return _host; } }
        public IAdapter Adapter { get; private set; }

        public WELVANIXBroker(AdapterInfo info)
        {
            _info = info;
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            _port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            var settings = new Hashtable { { "Type", "SocketConnectionSvr" }, { "HostAddress", "127.0.0.1:" + _port }, { "Timer", "1000" } };
            _listener = ConnectionSvr.CreateConnectionSvr(new ConnectionSvrConfiguration.ConnectionServer(settings));
            Subscribe(_listener, "Connection", "OnServerConnection");
            Assert.True(_listener.StartListening());
        }

        public void Dispose()
        {
            if (_dispatcher != null)
            {
                _info.Disconnect();
                Send(((IDisposable)Adapter).Dispose);
                BRINENOR.DispatcherHelper.Shutdown(_dispatcher);
            }
            _listener.StopListening();
        }

        #region The server side

        private void Subscribe(object source, string eventName, string handler)
        {
            var e = source.GetType().GetEvent(eventName);
            e.AddEventHandler(source, Delegate.CreateDelegate(e.EventHandlerType, this, GetType().GetMethod(handler, Flags)));
        }

        private void OnServerConnection(object listener, object connection)
        {
            _server = (Connection)connection;
            Subscribe(connection, "Message", "OnServerMessage");
            _server.ReadyForMessages = true;
            _connected.Set();
        }

        private void OnServerMessage(object connection, object message)
        {
            lock (_received)
                _received.Add((Message)message);
            _gotMessage.Set();
        }

        /// <summary>
        /// The next message of a kind that the API has sent to the server.
        /// </summary>
        public T Sent<T>()
        {
            T message;
            for (var deadline = DateTime.Now.AddSeconds(10); !TryTake(out message); _gotMessage.WaitOne(100))
                lock (_received)
                    Assert.True(DateTime.Now < deadline, "the API sent no " + typeof(T).Name + " but " + string.Join(", ", _received.Cast<object>().Select(x => x.GetType().Name)));
            return message;
        }

        private bool TryTake<T>(out T message)
        {
            lock (_received)
            {
                message = _received.OfType<T>().FirstOrDefault();
                return _received.Remove((Message)(object)message);
            }
        }

        /// <summary>
        /// Answers each of the API's depth subscriptions with the book, as the broker's host does,
        /// until the condition holds.
        /// </summary>
        public void ServeDepth(object book, Func<bool> until)
        {
            for (var deadline = DateTime.Now.AddSeconds(15); !until(); _gotMessage.WaitOne(50))
            {
                MsgMarketDepthSubscribe subscription;
                if (TryTake(out subscription))
                    Reply(book);
                Assert.True(DateTime.Now < deadline, "Waited in vain for the book to show");
            }
        }

        public void Reply(params object[] messages)
        {
            foreach (Message message in messages)
                Assert.True(_server.SendMessage(message));
        }

        public static void WaitFor(Func<bool> condition, string what)
        {
            for (var deadline = DateTime.Now.AddSeconds(15); !condition(); Thread.Sleep(20))
                Assert.True(DateTime.Now < deadline, "Waited in vain for " + what);
        }

        #endregion

        #region The client side, behind the licence check

        /// <summary>
        /// The adapter as the core launches it, on a thread of its own with a running dispatcher:
        /// its constructor stops at the licence check, and the steps after it are taken here with a
        /// Host behind the same check. Returns once the broker has logged the user in.
        /// </summary>
        public void LogIn(object config)
        {
            var adapterType = config.GetType().Assembly.GetType("BRINENOR.GK3.Adapters.WELVANIX_Adapter.WELVANIX");
            var ready = new ManualResetEvent(false);
            Exception failure = null;
            var thread = new Thread(() =>
            {
                try
                {
                    _dispatcher = Dispatcher.CurrentDispatcher;
                    SynchronizationContext.SetSynchronizationContext(BRINENOR.DispatcherHelper.CreateContext(_dispatcher));
                    var adapter = FormatterServices.GetUninitializedObject(adapterType);
                    var check = Assert.Throws<TargetInvocationException>(() => adapterType.GetConstructors(Flags).Single().Invoke(adapter, new[] { _info, config }));
                    Assert.Equal("License ID formatted incorrectly", check.InnerException.Message);
                    Adapter = (IAdapter)adapter;

                    _host = (Host)StartHost();
                    adapterType.GetProperty("Host").SetValue(adapter, _host);
                    _host.LoginSuccess += Handler<Host.LoginSuccessEventHandler>("Host_LoginSuccess");
                    _host.LoginFailure += Handler<Host.LoginFailureEventHandler>("Host_LoginFailure");
                    _host.Notification += Handler<Host.NotificationEventHandler>("Host_Notification");
                }
                catch (Exception x)
                {
                    failure = x;
                }
                ready.Set();
                BRINENOR.DispatcherHelper.Run();
            }) { Name = _info.Name };
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            ready.WaitOne();
            if (failure != null)
                throw failure;

            Assert.True(_connected.WaitOne(10000), "the API did not connect");
            var login = Sent<MsgLogin>();
            Assert.Equal("trader", login.Username);
            Reply(new MsgLoginResponse { UserName = login.Username, UserID = "U1", Result = LoginResult.Success, ServerName = "Local", ServerVersion = "4.0.10" });
            Sent<MsgUserSettings>();
            Reply(new MsgUserSettings { UserID = "U1", Settings = "<Settings/>" });
            WaitFor(() => Adapter.Connected, "the login");

            // The user's account and the exchange list, both asked for at login.
            Sent<MsgAccountList>();
            Reply(new MsgAccountList2 { UserID = "U1", Accounts = { new MsgAccountList2.Account { AccountID = "A1", Account = "SIM-TRADER" } } },
                  new MsgAccountListComplete { UserID = "U1" });
            Sent<MsgExchangeRequest>();
            var exchanges = new MsgExchangeDetailsMulti();
            exchanges.Add(new MsgExchangeDetails2 { ExchangeID = "CME_Eq", Description = "CME Equity", ContractType = ContractType.Future, HasPermission = true });
            Reply(exchanges);

            // The constructor's remaining steps, on the adapter's thread; then the core holds it as launched.
            Send(() =>
            {
                adapterType.GetField("_initialConnectionEvent", Flags).SetValue(Adapter, null);
                var subscriber = adapterType.Assembly.GetType("BRINENOR.GK3.Adapters.WELVANIX_Adapter.WELVANIXInstrumentSubscriber");
                adapterType.GetProperty("InstrumentSubscriber").SetValue(Adapter, Activator.CreateInstance(subscriber, Adapter));
                var runtime = typeof(AdapterInfo.AdapterRuntime).GetConstructors(Flags).Single().Invoke(new object[] { _info, Adapter, _dispatcher });
                typeof(AdapterInfo).GetProperty("Runtime").SetValue(_info, runtime);
            });

            // The adapter subscribes to the account, which the broker then loads (with no orders).
            WaitFor(() => _info.Accounts != null, "the accounts");
            Assert.Equal("A1", Sent<MsgAccountSubscribe>().Accounts[0].AccountID);
            Reply(new MsgAccountComplete { AccountIDs = { "A1" } });
            WaitFor(() => _host.Accounts["A1"].Complete, "the account");
        }

        /// <summary>
        /// Answers 011's requests for a contract and its markets: one future, E-mini Dec30, priced in
        /// hundredths with a step of 25.
        /// </summary>
        public void ServeFuture()
        {
            var contracts = new MsgContractDetailsMulti { ExchangeID = Sent<MsgContractRequest>().ExchangeID };
            contracts.Add(new MsgContractDetails2 { ExchangeID = "CME_Eq", ContractID = "ES", Description = "E-mini", ContractType = ContractType.Future, Currency = "USD" });
            Reply(contracts);
            var markets = new MsgMarketDetailsMulti { FilterID = Sent<MsgMarketFilterRequest>().FilterID };
            markets.Add(new MsgMarketDetails
            {
                MarketID = "ESZ30", ExchangeID = "CME_Eq", ContractID = "ES", Description = "E-mini Dec30", ContractType = ContractType.Future,
                ExpiryDate = 203012, LastTradingDate = new DateTime(2030, 12, 20), Numerator = 25, Denominator = 100, TickValue = 12.5, VolumeIncrement = 1
            });
            Reply(markets);
        }

        /// <summary>
        /// The broker's update of an order of account A1 on the future (enums as System.Enum, see above).
        /// </summary>
        public object OrderUpdate(string uniqueId, Enum change, Enum status, int volume, int working, int limitTicks, int filled = 0)
        {
            var update = new MsgOrderUpdateMulti { AccountID = "A1", MarketID = "ESZ30" };
            update.Add(new MsgOrderUpdate
            {
                UniqueID = uniqueId, AccountID = "A1", MarketID = "ESZ30", ExchangeID = "CME_Eq", BuySell = BuySell.Buy, PriceType = PriceType.Limit,
                TimeType = TimeType.Normal, CurrentVolume = volume, NewVolume = volume, WorkingVolume = working, TotalFillVolume = filled,
                CurrentLimitTicks = limitTicks, NewLimitTicks = limitTicks, Status = (OrderStatus)status, Change = (OrderChange)change,
                SubmitTime = DateTime.Now, Time = DateTime.Now
            });
            return update;
        }

        /// <summary>
        /// The broker's report of a trade of that order.
        /// </summary>
        public object Trade(string uniqueId, int volume, int ticks, int working, int filled)
        {
            var update = new MsgOrderUpdateMulti { AccountID = "A1", MarketID = "ESZ30" };
            update.Add(new MsgOrderUpdateTrade
            {
                UniqueID = uniqueId, Volume = volume, Ticks = ticks, ResidualVolume = working, WorkingVolume = working, TotalFillVolume = filled,
                Status = working == 0 ? OrderStatus.Finished : OrderStatus.Working, Change = OrderChange.Trade, ExchangeTradeID = "T" + filled,
                Time = DateTime.Now, TradeDate = DateTime.Today
            });
            return update;
        }

        private T Handler<T>(string name)
        {
            return (T)(object)Delegate.CreateDelegate(typeof(T), Adapter, name);
        }

        /// <summary>
        /// Runs the action on the adapter's thread and waits for it.
        /// </summary>
        public void Send(Action action)
        {
            BRINENOR.DispatcherHelper.Send(_dispatcher, action);
        }

        /// <summary>
        /// A Host whose constructor has run up to the licence check and stopped there; its
        /// remaining steps follow, with the server list that the configuration service would give
        /// pointing at this machine and no receive queue.
        /// </summary>
        private object StartHost()
        {
            var host = (Host)FormatterServices.GetUninitializedObject(typeof(Host));
            var constructor = typeof(Host).GetConstructors().Single(x => x.GetParameters().Length == 7);
            var check = Assert.Throws<TargetInvocationException>(() => constructor.Invoke(host, new object[] { APIServerType.Simulator, "GK3", "", "SIMFIRM", "trader", "trader-pass", "" }));
            Assert.IsType<FormatException>(check.InnerException);

            SetField(host, "msAppName", "GK3");
            SetField(host, "msSpecificServer", "");
            var config = new XmlDocument();
            config.LoadXml(string.Format("<T4API URL='http://localhost'><Connections><Local Type='SocketConnection' HostAddress='127.0.0.1:{0}' Description='Local' Timer='1000'/></Connections></T4API>", _port));
            SetField(host, "moConfig", new APIConfigurationSectionHandler().Create(null, null, config.DocumentElement));
            SetField(host, "moPerformance", Make("Performance"));
            SetField(host, "moMarketData", Make("MarketData", host));
            SetField(host, "moAccountList", Make("AccountList", host, null));
            var users = Make("UserList", host);
            SetField(host, "moUserList", users);
            typeof(Host).GetProperty("moMasterUser", Flags).SetValue(host, users.GetType().GetMethod("CreateMasterUser", Flags).Invoke(users, new object[] { "trader", "trader-pass", "" }));
            typeof(Host).GetMethod("SetupConnections", Flags).Invoke(host, null);
            return host;
        }

        private static object Make(string type, params object[] args)
        {
            return Activator.CreateInstance(typeof(Host).Assembly.GetType("T4.API." + type), Flags, null, args, null);
        }

        private static void SetField(object target, string name, object value)
        {
            target.GetType().GetField(name, Flags).SetValue(target, value);
        }

        #endregion
    }
}
