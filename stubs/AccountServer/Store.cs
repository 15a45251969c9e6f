using System.Collections.Generic;
using System.Runtime.Serialization;
using JALVANEX;

namespace AccountServer
{
    /// <summary>
    /// All that the account service keeps, written to store.json in its data folder; data/users.json is the
    /// same shape holding only the users. The reply shapes are UserSession's own data contracts.
    /// </summary>
    [DataContract]
    public class Store
    {
        [DataMember] public List<User> users;
        [DataMember] public List<StoredWorkspace> workspaces;
        [DataMember] public List<StoredPosition> positions;
        [DataMember] public List<UserSession.Instrument> instruments;
        /// <summary>The last ID handed out for a workspace, position, fill or instrument address.</summary>
        [DataMember] public int lastID;
    }

    [DataContract]
    public class User
    {
        [DataMember] public int userID;
        [DataMember] public string name;
        [DataMember] public string password;
        [DataMember] public List<string> services;
        [DataMember] public List<UserSession.OrderProfile> orderProfiles;
        [DataMember] public List<UserSession.Gateway> gateways;
        [DataMember] public List<int> contacts;
        [DataMember] public List<int> contactRequests;
        [DataMember] public List<UserSession.UnderlyingInstrumentMatch> underlyingMatches;
        [DataMember] public AdapterLoginData adapterLogin;
    }

    /// <summary>
    /// The broker adapter's login data. The users file leaves the application licence empty: no licence value is made.
    /// </summary>
    [DataContract]
    public class AdapterLoginData
    {
        [DataMember] public string Server;
        [DataMember] public string AppName;
        [DataMember] public string AppLicense;
        [DataMember] public string Firm;
        [DataMember] public string Username;
        [DataMember] public string Password;
    }

    [DataContract]
    public class StoredWorkspace
    {
        [DataMember] public int workspaceID;
        [DataMember] public int ownerID;
        [DataMember] public string name;
        [DataMember] public List<UserSession.WorkspaceRevision> revisions;
        [DataMember] public List<int> sharedWith;
    }

    [DataContract]
    public class StoredPosition
    {
        [DataMember] public uint positionID;
        [DataMember] public int ownerID;
        [DataMember] public string name;
        [DataMember] public List<UserSession.Fill> fills;
        [DataMember] public UserSession.PositionManagerInfo info;
    }

    /// <summary>The body of a login reply, signed together with the session token.</summary>
    [DataContract]
    public class LoginReply
    {
        [DataMember] public List<string> services;
        [DataMember] public List<UserSession.OrderProfile> orderProfiles;
        [DataMember] public List<UserSession.Gateway> gateways;
    }
}
