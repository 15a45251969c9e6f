// Stand-in for the remote account web service that part 008's UserSession calls: login with a signed reply
// and a session cookie, workspaces and their revisions, contacts and sharing, saved positions with their
// fills, position manager info, instruments and underlying matches, and the broker adapter's login data
// (which hold no application licence value). It serves on this machine through HttpListener. Users come from
// data/users.json; what it keeps goes to store.json and workspaces/ in the same data folder. It signs login
// replies with its own key pair, key.xml beside it; the program's setting holds the public half.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using JALVANEX;

namespace AccountServer
{
    public class AccountServer : IDisposable
    {
        /// <summary>
        /// Arguments: the base address to serve (default http://127.0.0.1:8642/api/) and the data folder
        /// (default data beside the program). It serves until the process is stopped.
        /// </summary>
        public static void Main(string[] args)
        {
            var baseAddress = args.Length > 0 ? args[0] : "http://127.0.0.1:8642/api/";
            var dataFolder = args.Length > 1 ? args[1] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data");
            using (new AccountServer(baseAddress, dataFolder))
            {
                Console.WriteLine("Account service at {0}, data in {1}", baseAddress, dataFolder);
                Thread.Sleep(Timeout.Infinite);
            }
        }

        private class Refusal : Exception
        {
            public readonly int Status;

            public Refusal(int status, string message) : base(message)
            {
                Status = status;
            }
        }

        private const string TimeFormat = "yyyy-MM-dd HH:mm:ss";

        private readonly HttpListener listener = new HttpListener();
        private readonly RSACryptoServiceProvider key = new RSACryptoServiceProvider { PersistKeyInCsp = false };
        private readonly Dictionary<string, User> sessions = new Dictionary<string, User>();
        private readonly string dataFolder;
        private readonly Store store;

        /// <summary>How far this server's clock is off; the Date of its replies and its revision times show it.</summary>
        public TimeSpan ClockOffset { get; set; }

        private DateTime Now { get { return DateTime.UtcNow + ClockOffset; } }

        public AccountServer(string baseAddress, string dataFolder)
        {
            this.dataFolder = dataFolder;
            key.FromXmlString(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "key.xml")));
            var storeFile = Path.Combine(dataFolder, "store.json");
            store = Read<Store>(File.ReadAllBytes(File.Exists(storeFile) ? storeFile : Path.Combine(dataFolder, "users.json")));
            Directory.CreateDirectory(Path.Combine(dataFolder, "workspaces"));
            listener.Prefixes.Add(baseAddress);
            listener.Start();
            new Thread(Serve) { IsBackground = true, Name = "AccountServer" }.Start();
        }

        public void Dispose()
        {
            listener.Close();
        }

        private void Serve()
        {
            while (true)
            {
                HttpListenerContext context;
                try
                {
                    context = listener.GetContext();
                }
                catch (Exception)
                {
                    return; // the listener was closed
                }
                Handle(context);
            }
        }

        private void Handle(HttpListenerContext context)
        {
            var request = context.Request;
            var response = context.Response;
            var proc = Path.GetFileNameWithoutExtension(request.Url.AbsolutePath);
            int status = 200;
            byte[] body;
            response.Headers.Set("Date", Now.ToString("r", CultureInfo.InvariantCulture));
            try
            {
                var reply = proc == "secure_auth" ? Login(request.QueryString, response) : Call(proc, request, response);
                body = reply as byte[] ?? (reply == null ? new byte[0] : Json(reply));
                if (proc != "secure_auth" && !proc.StartsWith("get") && !proc.StartsWith("read"))
                {
                    File.WriteAllBytes(Path.Combine(dataFolder, "store.json"), Json(store));
                }
            }
            catch (Exception e)
            {
                status = e is Refusal ? ((Refusal)e).Status : e is InvalidDataException || e is SerializationException ? 400 : 500;
                body = Encoding.UTF8.GetBytes(e.Message);
            }
            try
            {
                response.StatusCode = status;
                response.ContentLength64 = body.Length;
                response.OutputStream.Write(body, 0, body.Length);
                response.Close();
            }
            catch (Exception e) when (e is HttpListenerException || e is IOException)
            {
                // the client has gone
            }
        }

        private byte[] Login(NameValueCollection query, HttpListenerResponse response)
        {
            var user = store.users.FirstOrDefault(x => x.name == query["username"] && x.password == query["password"]);
            if (user == null)
            {
                throw new Refusal(403, "Wrong user name or password.");
            }
            var token = Guid.NewGuid().ToString("N");
            sessions[token] = user;
            var body = Json(new LoginReply { services = user.services, orderProfiles = user.orderProfiles, gateways = user.gateways });
            response.SetCookie(new Cookie("session", token, "/"));
            response.Headers.Set("X-AuthToken", token);
            var signature = key.SignData(Encoding.ASCII.GetBytes(token).Concat(body).ToArray(), new SHA1CryptoServiceProvider());
            response.Headers.Set("X-Signature", Convert.ToBase64String(signature));
            return body;
        }

        private object Call(string proc, HttpListenerRequest request, HttpListenerResponse response)
        {
            var cookie = request.Cookies["session"];
            User user;
            if (cookie == null || !sessions.TryGetValue(cookie.Value, out user))
            {
                throw new Refusal(401, "Not logged in.");
            }
            var query = request.QueryString;
            switch (proc)
            {
                case "readWorkspace":
                    return ReadWorkspace(user, query, request, response);
                case "writeWorkspace":
                    return WriteWorkspace(user, query, ReadBody(request));
                case "getSharedWorkspaceList":
                    return Listed(store.workspaces.Where(x => x.sharedWith.Contains(user.userID)));
                case "renameWorkspace":
                    Owned(user, query).name = Required(query, "name");
                    return null;
                case "deleteWorkspace":
                    var deleted = Owned(user, query);
                    store.workspaces.Remove(deleted);
                    deleted.revisions.ForEach(x => File.Delete(RevisionFile(deleted, x.revisionID)));
                    return null;
                case "getContactList":
                    return Contacts(user.contacts);
                case "getContactRequestList":
                    return Contacts(user.contactRequests);
                case "getContactsFromSharedWorkspace":
                    return Contacts(Owned(user, query).sharedWith);
                case "acceptContactRequest":
                    var asking = Contact(user.contactRequests, query);
                    user.contactRequests.Remove(asking.userID);
                    user.contacts.Add(asking.userID);
                    asking.contacts.Add(user.userID);
                    return null;
                case "removeContact":
                    var removed = Contact(user.contacts, query);
                    user.contacts.Remove(removed.userID);
                    removed.contacts.Remove(user.userID);
                    foreach (var workspace in store.workspaces)
                    {
                        if (workspace.ownerID == user.userID || workspace.ownerID == removed.userID)
                        {
                            workspace.sharedWith.Remove(workspace.ownerID == user.userID ? removed.userID : user.userID);
                        }
                    }
                    return null;
                case "shareWorkspace":
                    var shared = Owned(user, query);
                    var contactID = Contact(user.contacts, query).userID;
                    if (!shared.sharedWith.Contains(contactID))
                    {
                        shared.sharedWith.Add(contactID);
                    }
                    return null;
                case "unshareWorkspace":
                    Owned(user, query).sharedWith.Remove(Number(query, "contactID"));
                    return null;
                case "getPositionList":
                    return store.positions.Where(x => x.ownerID == user.userID)
                        .Select(x => new UserSession.Position { positionID = x.positionID, name = x.name }).ToArray();
                case "savePosition":
                    return SavePosition(user, Required(query, "name"), Read<UserSession.Fill[]>(ReadBody(request)));
                case "getFillsFromPosition":
                    return OwnedPosition(user, Number(query, "positionID")).fills;
                case "deletePosition":
                    store.positions.Remove(OwnedPosition(user, Number(query, "positionID")));
                    return null;
                case "getPositionManagerInfo":
                    return OwnedPosition(user, Number(query, "positionID")).info ?? throw new Refusal(404, "No position manager info is saved for this position.");
                case "savePositionManagerInfo":
                    var info = Read<UserSession.PositionManagerInfo>(ReadBody(request));
                    OwnedPosition(user, info.positionID).info = info;
                    return null;
                case "getInstruments":
                    return Read<UserSession.InstrumentAddress[]>(ReadBody(request)).Select(FindInstrument).Where(x => x != null).ToArray();
                case "saveInstruments":
                    return SaveInstruments(Read<UserSession.Instrument[]>(ReadBody(request)));
                case "getUnderlyingInstrumentMatchList":
                    return user.underlyingMatches;
                case "saveUnderlyingInstrumentMatchList":
                    foreach (var match in Read<UserSession.UnderlyingInstrumentMatch[]>(ReadBody(request)))
                    {
                        user.underlyingMatches.RemoveAll(x => x.InstrumentAddress.Equals(match.InstrumentAddress));
                        user.underlyingMatches.Add(match);
                    }
                    return null;
                case "readWELVANIXLoginData":
                    return user.adapterLogin ?? throw new Refusal(404, "No adapter login data for this user.");
                default:
                    throw new Refusal(404, "Unknown procedure " + proc + ".");
            }
        }

        private object ReadWorkspace(User user, NameValueCollection query, HttpListenerRequest request, HttpListenerResponse response)
        {
            if (query["workspaceID"] == null)
            {
                return Listed(store.workspaces.Where(x => x.ownerID == user.userID));
            }
            var workspaceID = Number(query, "workspaceID");
            var workspace = store.workspaces.FirstOrDefault(x => x.workspaceID == workspaceID && (x.ownerID == user.userID || x.sharedWith.Contains(user.userID)))
                ?? throw new Refusal(404, "No such workspace.");
            if (query["revisionID"] == null)
            {
                var changed = DateTime.ParseExact(workspace.revisions.Last().time, TimeFormat, CultureInfo.InvariantCulture);
                DateTime since;
                if (DateTime.TryParseExact(request.Headers["If-Modified-Since"], "r", CultureInfo.InvariantCulture, DateTimeStyles.None, out since)
                    && changed <= since)
                {
                    throw new Refusal(304, "");
                }
                response.Headers.Set("Last-Modified", changed.ToString("r", CultureInfo.InvariantCulture));
                return workspace.revisions;
            }
            var revisionID = Number(query, "revisionID");
            var revision = workspace.revisions.FirstOrDefault(x => x.revisionID == revisionID) ?? throw new Refusal(404, "No such revision.");
            if (query["info"] != null)
            {
                return revision;
            }
            var data = File.ReadAllBytes(RevisionFile(workspace, revisionID));
            if ((request.Headers["Accept-Encoding"] ?? "").Contains("gzip"))
            {
                response.Headers.Set("Content-Encoding", "gzip");
                return data;
            }
            return Gunzip(data);
        }

        private object WriteWorkspace(User user, NameValueCollection query, byte[] gzData)
        {
            Gunzip(gzData);
            var workspace = query["workspaceID"] != null ? Owned(user, query) :
                store.workspaces.FirstOrDefault(x => x.ownerID == user.userID && x.name == Required(query, "name"));
            if (workspace == null)
            {
                workspace = new StoredWorkspace
                {
                    workspaceID = ++store.lastID, ownerID = user.userID, name = query["name"],
                    revisions = new List<UserSession.WorkspaceRevision>(), sharedWith = new List<int>()
                };
                store.workspaces.Add(workspace);
            }
            var revision = new UserSession.WorkspaceRevision
            {
                revisionID = workspace.revisions.Count + 1,
                time = Now.ToString(TimeFormat, CultureInfo.InvariantCulture),
                comment = query["comment"],
                version = query["version"]
            };
            File.WriteAllBytes(RevisionFile(workspace, revision.revisionID), gzData);
            workspace.revisions.Add(revision);
            return null;
        }

        private object SavePosition(User user, string name, UserSession.Fill[] fills)
        {
            var position = store.positions.FirstOrDefault(x => x.ownerID == user.userID && x.name == name);
            if (position == null)
            {
                position = new StoredPosition { positionID = (uint)++store.lastID, ownerID = user.userID, name = name };
                store.positions.Add(position);
            }
            foreach (var fill in fills)
            {
                fill.fillID = ++store.lastID;
            }
            position.fills = fills.ToList();
            return null;
        }

        private object SaveInstruments(UserSession.Instrument[] instruments)
        {
            foreach (var instrument in instruments)
            {
                var known = FindInstrument(instrument.address);
                instrument.address.instrumentAddressID = known != null ? known.address.instrumentAddressID : ++store.lastID;
                store.instruments.Remove(known);
                store.instruments.Add(instrument);
            }
            return null;
        }

        private UserSession.Instrument FindInstrument(UserSession.InstrumentAddress address)
        {
            return store.instruments.FirstOrDefault(x => x.address.adapterSource == address.adapterSource && x.address.instrumentIDs == address.instrumentIDs);
        }

        private static UserSession.UserWorkspace[] Listed(IEnumerable<StoredWorkspace> workspaces)
        {
            return workspaces.Select(x => new UserSession.UserWorkspace { workspaceID = x.workspaceID, headRevisionID = x.revisions.Last().revisionID, name = x.name }).ToArray();
        }

        private UserSession.Contact[] Contacts(IEnumerable<int> userIDs)
        {
            return userIDs.Select(id => new UserSession.Contact { userID = id, name = store.users.First(x => x.userID == id).name }).ToArray();
        }

        /// <summary>The user named by the query's contactID, who must be among the given user IDs.</summary>
        private User Contact(List<int> among, NameValueCollection query)
        {
            var contactID = Number(query, "contactID");
            return among.Contains(contactID) ? store.users.First(x => x.userID == contactID) : throw new Refusal(404, "No such contact.");
        }

        private StoredWorkspace Owned(User user, NameValueCollection query)
        {
            var workspaceID = Number(query, "workspaceID");
            return store.workspaces.FirstOrDefault(x => x.workspaceID == workspaceID && x.ownerID == user.userID) ?? throw new Refusal(404, "No such workspace of yours.");
        }

        private StoredPosition OwnedPosition(User user, long positionID)
        {
            return store.positions.FirstOrDefault(x => x.positionID == positionID && x.ownerID == user.userID) ?? throw new Refusal(404, "No such position.");
        }

        private string RevisionFile(StoredWorkspace workspace, int revisionID)
        {
            return Path.Combine(dataFolder, "workspaces", workspace.workspaceID + "-" + revisionID + ".xml.gz");
        }

        private static string Required(NameValueCollection query, string name)
        {
            var value = query[name];
            return string.IsNullOrEmpty(value) ? throw new Refusal(400, "The request lacks " + name + ".") : value;
        }

        private static int Number(NameValueCollection query, string name)
        {
            int value;
            return int.TryParse(Required(query, name), out value) ? value : throw new Refusal(400, "The request's " + name + " is not a number.");
        }

        private static byte[] ReadBody(HttpListenerRequest request)
        {
            using (var buffer = new MemoryStream())
            {
                request.InputStream.CopyTo(buffer);
                return buffer.ToArray();
            }
        }

        private static byte[] Gunzip(byte[] data)
        {
            using (var buffer = new MemoryStream())
            {
                using (var gzip = new GZipStream(new MemoryStream(data), CompressionMode.Decompress))
                {
                    gzip.CopyTo(buffer);
                }
                return buffer.ToArray();
            }
        }

        private static byte[] Json(object value)
        {
            using (var buffer = new MemoryStream())
            {
                new DataContractJsonSerializer(value.GetType()).WriteObject(buffer, value);
                return buffer.ToArray();
            }
        }

        private static T Read<T>(byte[] data)
        {
            return (T)new DataContractJsonSerializer(typeof(T)).ReadObject(new MemoryStream(data));
        }
    }
}
