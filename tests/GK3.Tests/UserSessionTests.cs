using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using JALVANEX;
using Xunit;

namespace GK3.Tests
{
    /// <summary>
    /// Part 008's UserSession against the account service stand-in (stubs/AccountServer), started in this
    /// process on a free loopback port with a copy of its users file (one at a time: the adapter tests start one too).
    /// </summary>
    [Collection("Core")]
    public class UserSessionTests : IClassFixture<UserSessionTests.AccountService>
    {
        public class AccountService : AccountStandIn
        {
            public readonly byte[] Modulus;

            public AccountService()
            {
                UserSession.ServiceAddress = new Uri(Address);
                var key = new RSACryptoServiceProvider();
                key.FromXmlString(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "key.xml")));
                Modulus = key.ExportParameters(false).Modulus;
            }

            public UserSession LogIn(string user)
            {
                var session = new UserSession(user, user + "-pass", Modulus);
                string error;
                Assert.True(session.Authenticate(out error), error);
                return session;
            }
        }

        private readonly AccountService service;

        public UserSessionTests(AccountService service)
        {
            this.service = service;
        }

        private static Stream Text(string text)
        {
            return new MemoryStream(Encoding.UTF8.GetBytes(text));
        }

        [Fact]
        public void LoginTakesTheRightPasswordOnly()
        {
            var session = service.LogIn("trader");
            Assert.Contains(UserSession.Service.WELVANIX, session.Services);
            Assert.Equal("SIM-TRADER", session.GatewayOrderProfiles["Default"].account);

            string error;
            Assert.False(new UserSession("trader", "analyst-pass", service.Modulus).Authenticate(out error));
            Assert.Equal("Wrong user name or password.", error);
        }

        [Fact]
        public void LoginReplyWhoseSignatureOrClockDoesNotCheckIsRefused()
        {
            string error;
            var otherModulus = (byte[])service.Modulus.Clone();
            otherModulus[otherModulus.Length - 1] ^= 2;
            Assert.False(new UserSession("trader", "trader-pass", otherModulus).Authenticate(out error));
            Assert.Equal("The server's reply could not be authenticated.", error);

            service.Server.ClockOffset = TimeSpan.FromMinutes(5);
            try
            {
                Assert.False(new UserSession("trader", "trader-pass", service.Modulus).Authenticate(out error));
            }
            finally
            {
                service.Server.ClockOffset = TimeSpan.Zero;
            }
            Assert.Contains("behind the server's time", error);
        }

        [Fact]
        public void WorkspaceIsWrittenListedReadRenamedAndDeleted()
        {
            var session = service.LogIn("trader");
            string error;
            Assert.True(session.CommitWorkspaceRevision("Morning", "first", "1.0", Text("<WorkspaceData>one</WorkspaceData>"), out error), error);
            var workspaceID = session.GetWorkspaceList(out error).Single(x => x.name == "Morning").workspaceID;
            Assert.True(session.CommitWorkspaceRevision(workspaceID, "second", "1.0", Text("<WorkspaceData>two</WorkspaceData>"), out error), error);

            Assert.Equal(2, session.GetWorkspaceList(out error).Single(x => x.name == "Morning").headRevisionID);
            Assert.Equal("<WorkspaceData>one</WorkspaceData>", session.GetWorkspaceRevisionData(workspaceID, 1, out error));
            Assert.Equal("<WorkspaceData>two</WorkspaceData>", session.GetWorkspaceRevisionData(workspaceID, 2, out error));
            Assert.Equal("second", session.GetWorkspaceRevisionInfo(workspaceID, 2, out error).comment);
            bool notModified;
            var revisions = session.GetWorkspaceRevisionList(workspaceID, DateTime.Now.AddHours(-1), out notModified, out error);
            Assert.Equal(new[] { "first", "second" }, revisions.Select(x => x.comment));
            Assert.Null(session.GetWorkspaceRevisionList(workspaceID, DateTime.Now, out notModified, out error));
            Assert.True(notModified);

            Assert.True(session.RenameWorkspace(workspaceID, "Evening", "", out error), error);
            Assert.Equal("Evening", session.GetWorkspaceList(out error).Single(x => x.workspaceID == workspaceID).name);
            Assert.True(session.DeleteWorkspace(workspaceID, out error), error);
            Assert.DoesNotContain(session.GetWorkspaceList(out error), x => x.workspaceID == workspaceID);
            Assert.Null(session.GetWorkspaceRevisionData(workspaceID, 1, out error));
        }

        [Fact]
        public void WorkspaceIsSharedWithAContact()
        {
            var trader = service.LogIn("trader");
            var analyst = service.LogIn("analyst");
            string error;
            trader.CommitWorkspaceRevision("Desk", "", "1.0", Text("<WorkspaceData>desk</WorkspaceData>"), out error);
            var workspace = trader.GetWorkspaceList(out error).Single(x => x.name == "Desk");
            var contact = trader.GetContactList(out error).Single(x => x.name == "analyst");

            Assert.True(trader.ShareWorkspace(contact, workspace, out error), error);
            Assert.Equal(new[] { contact.userID }, trader.GetContactsFromSharedWorkspace(workspace, out error).Select(x => x.userID));
            var shared = analyst.GetSharedWorkspaceList(out error).Single(x => x.workspaceID == workspace.workspaceID);
            Assert.Equal("<WorkspaceData>desk</WorkspaceData>", analyst.GetWorkspaceRevisionData(shared.workspaceID, shared.headRevisionID, out error));

            Assert.True(trader.UnshareWorkspace(contact, workspace, out error), error);
            Assert.DoesNotContain(analyst.GetSharedWorkspaceList(out error), x => x.workspaceID == workspace.workspaceID);
        }

        [Fact]
        public void PositionIsSavedWithFillsAndReadBack()
        {
            var session = service.LogIn("trader");
            var fills = new[]
            {
                new UserSession.Fill { nativeOrderID = "A1", fillKey = "F1", time = "2026-01-02T03:04:05.0000000Z", instrumentIDs = "ES\nZ6",
                    instrumentNames = "E-mini\nDec", accountIdentifier = "SIM-TRADER", accountName = "Sim", isBuy = true, quantity = 3,
                    priceDecimal = 5012.25, priceString = "5012.25", adapterSource = "XTAPI" },
                new UserSession.Fill { nativeOrderID = "A2", fillKey = "F2", time = "2026-01-02T03:05:00.0000000Z", instrumentIDs = "ES\nZ6",
                    instrumentNames = "E-mini\nDec", accountIdentifier = "SIM-TRADER", accountName = "Sim", isBuy = false, quantity = 1,
                    priceDecimal = 5013.5, priceString = "5013.50", adapterSource = "XTAPI" },
            };
            string error;
            Assert.True(session.SavePosition("Book", fills, out error), error);
            var position = session.GetPositionList(out error).Single(x => x.name == "Book");

            var back = session.GetFillsFromPosition(position.positionID, out error);
            Assert.Equal(fills.Select(x => x.fillKey + x.time + x.isBuy + x.quantity + x.priceDecimal + x.instrumentIDs + x.accountIdentifier),
                back.Select(x => x.fillKey + x.time + x.isBuy + x.quantity + x.priceDecimal + x.instrumentIDs + x.accountIdentifier));
        }

        [Fact]
        public void AdapterLoginDataAreReadWithNoLicence()
        {
            // This session has not logged in: the service refuses the first call, and the session logs in and asks again.
            var session = new UserSession("trader", "trader-pass", service.Modulus);
            string error;
            var login = session.ReadWELVANIXLoginData(out error);
            Assert.Equal("SIM", login.Server);
            Assert.Equal("trader", login.Username);
            Assert.Equal("", login.AppLicense);
        }
    }

    /// <summary>
    /// The account service stand-in on a free loopback port, serving a copy of its users file from
    /// a folder of its own that goes with it.
    /// </summary>
    public class AccountStandIn : IDisposable
    {
        public readonly AccountServer.AccountServer Server;
        public readonly string Address;
        public readonly string DataFolder = Path.Combine(Path.GetTempPath(), "account-" + Guid.NewGuid().ToString("N"));

        public AccountStandIn()
        {
            Directory.CreateDirectory(DataFolder);
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "users.json"), Path.Combine(DataFolder, "users.json"));
            var freePort = new TcpListener(IPAddress.Loopback, 0);
            freePort.Start();
            Address = "http://127.0.0.1:" + ((IPEndPoint)freePort.LocalEndpoint).Port + "/api/";
            freePort.Stop();
            Server = new AccountServer.AccountServer(Address, DataFolder);
        }

        public void Dispose()
        {
            Server.Dispose();
            Directory.Delete(DataFolder, true);
        }
    }
}
