/*
 * Wraps an account web service: each public method turns a call into a request to a named ".php"
 * procedure, sends it and decodes the JSON reply into the nested data-contract types. Authenticate
 * sends the stored credentials, checks the reply's RSA signature over the token header plus body
 * and rejects a clock gap of a minute or more. Only then does it fill the session's services,
 * order profiles and gateways. Every other call goes through AuthenticatedRequest, which
 * re-authenticates once and replays the request when the first reply has an unaccepted status. All
 * requests share one cookie container, and each network call runs between paired StartTrusting and
 * StopTrusting calls.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Configuration;
using System.IO;
using System.IO.Compression;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;

namespace JALVANEX
{
    public class UserSession
    {
        /// <summary>
        /// Accepts a server certificate only when the platform's own checks report no policy errors
        /// at all; any chain, name or availability problem rejects it.
        /// </summary>
        private static RemoteCertificateValidationCallback requireValidCertificate = (sender, certificate, chain, sslPolicyErrors) => { return sslPolicyErrors == SslPolicyErrors.None; };

        /// <summary>
        /// Registers the callback on the process-wide ServicePointManager, so it affects every
        /// HttpWebRequest in the process for as long as it stays registered. Each call must be
        /// paired with a StopTrusting call, as the try/finally blocks in Authenticate and
        /// GetResponse do.
        /// </summary>
        private static void StartTrusting()
        {
            ServicePointManager.ServerCertificateValidationCallback+= requireValidCertificate;
            // Replaces the process-wide protocol set rather than adding to it, and it is not
            // restored by StopTrusting.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls12;
        }

        /// <summary>
        /// Removing a delegate takes off one registered copy. Nested pairs stay balanced:
        /// GetResponse registers once, Authenticate inside its retry registers a second copy, and
        /// each finally removes one.
        /// </summary>
        private static void StopTrusting()
        {
            ServicePointManager.ServerCertificateValidationCallback -= requireValidCertificate;
        }

        /// <summary>
        /// Workspace entry as returned by readWorkspace; the serializer maps each DataMember field
        /// to a JSON key of the same name.
        /// </summary>
        [DataContract]
        public class UserWorkspace
        {
            [DataMember]
            public int workspaceID;
            [DataMember]
            public int headRevisionID;
            [DataMember]
            public string name;
        }

        [DataContract]
        public class Position
        {
            [DataMember]
            public uint positionID;
            [DataMember]
            public string name;
        }

        /// <summary>
        /// One strike/side entry inside PositionManagerInfo, read from and written back to the
        /// service as JSON.
        /// </summary>
        [DataContract]
        public class StrikeVolatilityData
        {
            [DataMember]
            public int positionID;
            [DataMember]
            public float strike;
            [DataMember]
            public bool isCall;
            [DataMember]
            public float volatility;
        }

        /// <summary>
        /// Settings for one position, fetched by GetPositionManagerInfo and posted back unchanged
        /// in shape by SavePositionManagerInfo.
        /// </summary>
        [DataContract]
        public class PositionManagerInfo
        {
            [DataMember]
            public StrikeVolatilityData[] strikeVolatilityData;
            [DataMember]
            public int positionID;
            [DataMember]
            public float highRange;
            [DataMember]
            public float lowRange;
            [DataMember]
            public float interval;
            [DataMember]
            public float baseVolatility;
        }

        /// <summary>
        /// Identifies an instrument by four fields. It has value equality so that instances decoded
        /// from separate replies compare and hash alike, for example as dictionary keys.
        /// </summary>
        [DataContract]
        public class InstrumentAddress : IEquatable<InstrumentAddress>
        {
            [DataMember]
            public int instrumentAddressID;
            [DataMember]
            public string instrumentIDs;
            [DataMember]
            public string instrumentNames;
            [DataMember]
            public string adapterSource;

            public override bool Equals(object obj)
            {
                // Any non-InstrumentAddress, including null, yields false before the typed
                // overload is reached.
                var that = obj as InstrumentAddress;
                return that != null && Equals(that);
            }

            /// <summary>
            /// Called directly, other must not be null. Strings compare by value, so two separately
            /// decoded copies with the same text are equal.
            /// </summary>
            public bool Equals(InstrumentAddress other)
            {
                return instrumentAddressID == other.instrumentAddressID
                    && instrumentIDs == other.instrumentIDs
                    && instrumentNames == other.instrumentNames
                    && adapterSource == other.adapterSource;
            }

            /// <summary>
            /// Hashes the same four fields that Equals compares, which keeps equal instances at
            /// equal hash codes.
            /// </summary>
            public override int GetHashCode()
            {
                return GetHashCodeShallow(instrumentAddressID, instrumentIDs, instrumentNames, adapterSource);
            }

            /// <summary>
            /// Multiplies h1 by 33 through a shift and an add, then XORs h2. Example: h1 = 1, h2 =
            /// 2 gives 33 ^ 2 = 35. High bits shifted out of h1 are lost.
            /// </summary>
            private static int CombineHashCodes(int h1, int h2)
            {
                return ((h1 << 5) + h1) ^ h2;
            }

            private static int CombineHashCodes(int h1, int h2, int h3)
            {
                return CombineHashCodes(CombineHashCodes(h1, h2), h3);
            }

            /// <summary>
            /// Combines the pairs (h1,h2) and (h3,h4) first, then merges the two results, so field
            /// order changes the hash.
            /// </summary>
            private static int CombineHashCodes(int h1, int h2, int h3, int h4)
            {
                return CombineHashCodes(CombineHashCodes(h1, h2), CombineHashCodes(h3, h4));
            }

            private static int GetHashCodeShallow<T1, T2, T3, T4>(T1 o1, T2 o2, T3 o3, T4 o4)
            {
                return CombineHashCodes(GetHashCodeShallow(o1), GetHashCodeShallow(o2), GetHashCodeShallow(o3), GetHashCodeShallow(o4));
            }

            /// <summary>
            /// A null field contributes 0 instead of throwing, so addresses with missing strings
            /// can still be hashed.
            /// </summary>
            private static int GetHashCodeShallow<T1>(T1 o1)
            {
                return o1 == null ? 0 : o1.GetHashCode();
            }
        }

        /// <summary>
        /// Instrument details keyed by its address; sent to the service as an array by
        /// SaveInstruments and read back by GetInstruments.
        /// </summary>
        [DataContract]
        public class Instrument
        {
            [DataMember]
            public InstrumentAddress address;
            [DataMember]
            public string type;
            [DataMember]
            public decimal strike;
            [DataMember]
            public bool isCall;
            [DataMember]
            public string expiry;
            [DataMember]
            public decimal contractMultiplier;
        }

        /// <summary>
        /// Links an instrument's address to the address of its underlying; whole lists are saved
        /// and loaded in one call.
        /// </summary>
        [DataContract]
        public class UnderlyingInstrumentMatch
        {
            [DataMember]
            public InstrumentAddress InstrumentAddress;
            [DataMember]
            public InstrumentAddress UnderlyingInstrumentAddress;
        }

        /// <summary>
        /// One execution record. The price is carried both as a number and as text, and the
        /// instrument fields mirror those of InstrumentAddress.
        /// </summary>
        [DataContract]
        public class Fill
        {
            [DataMember]
            public int fillID;
            [DataMember]
            public string nativeOrderID;
            [DataMember]
            public string fillKey;
            [DataMember]
            public string time;
            [DataMember]
            public string instrumentIDs;
            [DataMember]
            public string instrumentNames;
            [DataMember]
            public string accountIdentifier;
            [DataMember]
            public string accountName;
            [DataMember]
            public bool isBuy;
            [DataMember]
            public uint quantity;
            [DataMember]
            public double priceDecimal;
            [DataMember]
            public string priceString;
            [DataMember]
            public string adapterSource;
        }

        /// <summary>
        /// Adds no members, so it reads the same JSON keys as UserWorkspace; the separate type only
        /// marks which list method produced it.
        /// </summary>
        [DataContract]
        public class SharedWorkspace : UserWorkspace
        {
        }

        [DataContract]
        public class Contact
        {
            [DataMember]
            public int userID;
            [DataMember]
            public string name;
        }

        [DataContract]
        public class WorkspaceRevision
        {
            [DataMember]
            public int revisionID;
            [DataMember]
            public string time;
            [DataMember]
            public string comment;
            [DataMember]
            public string version;
        }

        [DataContract]
        public class OrderProfile
        {
            [DataMember]
            public int id;
            [DataMember]
            public string name;
            [DataMember]
            public string account;
        }

        [DataContract]
        public class Gateway
        {
            [DataMember]
            public string id;
            [DataMember]
            public string ip;
            [DataMember]
            public short port;
        }

        /// <summary>
        /// Shape of the signed JSON body that Authenticate parses after the signature and clock
        /// checks pass. Any list may be absent and is then treated as empty.
        /// </summary>
        [DataContract]
        private class Authentication
        {
            [DataMember]
            public List<string> services;
            [DataMember]
            public List<OrderProfile> orderProfiles;
            [DataMember]
            public List<Gateway> gateways;
        }

        /// <summary>
        /// One logical service call that can be replayed. It holds a factory rather than a request
        /// because an HttpWebRequest can only be sent once, and a POST body has to be written again
        /// for the second attempt.
        /// </summary>
        private class AuthenticatedRequest
        {
            private string name;
            /// <summary>
            /// Called once per attempt; each call must build a new request, including any request
            /// body.
            /// </summary>
            private Func<HttpWebRequest> requestGenerator;
            private UserSession userSession;
            /// <summary>
            /// Statuses handed to the response transformer. Any other status counts as a failure,
            /// and a first failure triggers one re-authentication.
            /// </summary>
            private ISet<HttpStatusCode> acceptStatusCodes;

            public AuthenticatedRequest(UserSession userSession, string name, Func<HttpWebRequest> requestGenerator, ISet<HttpStatusCode> acceptStatusCodes)
            {
                this.userSession = userSession;
                this.name = name;
                this.requestGenerator = requestGenerator;
                this.acceptStatusCodes = acceptStatusCodes;
            }

            public AuthenticatedRequest(UserSession userSession, string name, string procName, NameValueCollection queryParameters, ISet<HttpStatusCode> acceptStatusCodes)
            {
                this.userSession = userSession;
                this.name = name;

                // The URL is resolved once, here, so Sandbox and ServiceAddress are read at
                // construction, not when the request is sent.
                var builtUri = BuildUri(GetProcedureUri(procName), queryParameters);
                this.requestGenerator = () => userSession.CreateRequest(builtUri);

                this.acceptStatusCodes = acceptStatusCodes;
            }

            public AuthenticatedRequest(UserSession userSession, string name, string procName, ISet<HttpStatusCode> acceptStatusCodes)
            {
                this.userSession = userSession;
                this.name = name;

                var builtUri = GetProcedureUri(procName);
                this.requestGenerator = () => userSession.CreateRequest(builtUri);

                this.acceptStatusCodes = acceptStatusCodes;
            }

            /// <summary>
            /// The shorter constructors treat only 200 OK as success.
            /// </summary>
            public AuthenticatedRequest(UserSession userSession, string name, Func<HttpWebRequest> requestGenerator)
                : this(userSession, name, requestGenerator, new HashSet<HttpStatusCode>() { HttpStatusCode.OK }) { }

            public AuthenticatedRequest(UserSession userSession, string name, string procName, NameValueCollection queryParameters)
                : this(userSession, name, procName, queryParameters, new HashSet<HttpStatusCode>() { HttpStatusCode.OK }) { }

            public AuthenticatedRequest(UserSession userSession, string name, string procName)
                : this(userSession, name, procName, new HashSet<HttpStatusCode>() { HttpStatusCode.OK }) { }

            /// <summary>
            /// Sends the request and returns what the transformer makes of an accepted reply. On
            /// failure it returns errorValue, with errorReason holding either the last reply body
            /// or the message from a failed re-authentication. Exceptions from the transformer or
            /// from Authenticate propagate, after the trust callback is removed.
            /// </summary>
            public T GetResponse<T>(out string errorReason, Func<ResponseData, T> responseTransformer, T errorValue = default(T))
            {
                // Authenticate, called from the loop, registers its own copy of the callback and
                // removes it again, so this outer pair stays in force for the second attempt.
                StartTrusting();
                try
                {
                    errorReason = null;

                    ResponseData responseData = null;
                    // At most two attempts. Example: the first reply is 401, its body becomes
                    // errorReason and Authenticate succeeds (resetting errorReason to null). A new
                    // request is built and sent; a 200 then goes to the transformer. A second
                    // failure stops the loop with that reply's body as the reason.
                    for (int i = 0 ; i < 2 ; i++)
                    {
                        responseData = userSession.GetResponse(requestGenerator());

                        if (acceptStatusCodes.Contains(responseData.StatusCode))
                        {
                            // Closing the reply frees its connection, also where the transformer reads nothing.
                            using (responseData.Stream)
                            {
                                return responseTransformer(responseData);
                            }
                        }

                        // The body of a rejected reply is kept as the error text, read as UTF-8,
                        // and reading it to the end also releases the stream.
                        using (var reader = new StreamReader(responseData.Stream, Encoding.UTF8))
                        {
                            errorReason = reader.ReadToEnd();
                        }

                        // When Authenticate fails, the out argument replaces the reply body with
                        // the login error, and no retry follows.
                        if (i == 1 || !userSession.Authenticate(out errorReason))
                        {
                            break;
                        }
                    }
                    // Reached when both attempts fail or re-authentication fails; the caller's
                    // errorValue (default null or 0) signals the failure.
                    return errorValue;
                }
                finally
                {
                    StopTrusting();
                }
            }

            /// <summary>
            /// Uses 1 for a handled reply and 0 for errorValue, so true means an accepted status
            /// and a transformer that returned normally.
            /// </summary>
            public bool GetResponse(out string errorReason, Action<ResponseData> responseTransformer)
            {
                return 1 == GetResponse<int>(out errorReason, x => { responseTransformer(x); return 1; }, 0);
            }

            public bool GetResponse(out string errorReason)
            {
                return 1 == GetResponse<int>(out errorReason, x => 1, 0);
            }
        }

        /// <summary>
        /// With no parameters the base URL comes back unchanged, so procedures called without a
        /// query string keep a clean address.
        /// </summary>
        private static Uri BuildUri(Uri baseUri, NameValueCollection queryParameters)
        {
            if (queryParameters == null || queryParameters.Count == 0)
            {
                return baseUri;
            }
            else
            {
                var parameters = new HttpValueCollection();
                parameters.Add(queryParameters);
                // A relative reference that starts with "?" keeps the base path and only replaces
                // the query. Example: ".../readWorkspace.php" with workspaceID=5 becomes
                // ".../readWorkspace.php?workspaceID=5".
                return new Uri(baseUri, "?" + parameters.ToString());
            }
        }

        /// <summary>
        /// Chooses which appSetting key supplies the service address when ServiceAddress is null.
        /// It is read each time a procedure URL is built, so a change affects only URLs built
        /// afterwards.
        /// </summary>
        public static bool Sandbox { get; set; }

        /// <summary>
        /// The account service's base address, which every procedure URL is built from. Unless set here, the
        /// appSetting "AccountServiceAddress" gives it ("AccountServiceSandboxAddress" when Sandbox is set).
        /// </summary>
        public static Uri ServiceAddress { get; set; }

        private static Uri GetProcedureUri(string procName)
        {
            // Missing configuration yields a null string, and the Uri constructor then throws. The
            // relative name follows normal URL resolution: a base ending in "/api/" gives
            // ".../api/getPositionList.php", but a base ending in "/api" replaces that last
            // segment.
            var baseAddress = ServiceAddress ?? new Uri(ConfigurationManager.AppSettings[Sandbox ? "AccountServiceSandboxAddress" : "AccountServiceAddress"]);
            return new Uri(baseAddress, procName + ".php");
        }

        /// <summary>
        /// Turns network and HTTP failures into ResponseData instead of exceptions, so callers can
        /// branch on the status code. Other exception types still propagate.
        /// </summary>
        private ResponseData GetResponse(HttpWebRequest request)
        {
            try
            {
                return new ResponseData((HttpWebResponse) request.GetResponse());
            }
            catch (WebException e)
            {
                return ResponseData.FromException(e);
            }
            catch (SocketException e)
            {
                return ResponseData.FromException(e);
            }
        }

        /// <summary>
        /// The asynchronous form of GetResponse: the same two exception types are converted, and
        /// completion receives the result on the thread that runs the request's callback. Other
        /// exceptions are rethrown inside that callback, not to the caller.
        /// </summary>
        private IAsyncResult BeginGetResponse(HttpWebRequest request, Action<ResponseData> completion)
        {
            return request.BeginGetResponse(asyncResult =>
            {
                ResponseData responseData;
                try
                {
                    HttpWebResponse response = (HttpWebResponse)request.EndGetResponse(asyncResult);
                    responseData = new ResponseData(response);
                }
                catch (WebException e)
                {
                    responseData = ResponseData.FromException(e);
                }
                catch (SocketException e)
                {
                    responseData = ResponseData.FromException(e);
                }
                catch
                {
                    throw;
                }
                completion(responseData);
            }, null);
        }

        /// <summary>
        /// Common settings for every procedure call. A Timeout of 10000 is in milliseconds, so a
        /// call that blocks beyond ten seconds fails through the WebException path.
        /// </summary>
        private HttpWebRequest CreateRequest(Uri uri)
        {
            HttpWebRequest request = (HttpWebRequest) WebRequest.Create(uri);
            request.Timeout = 10000;
            request.AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate;
            request.KeepAlive = true;
            // Sharing the session's container means cookies set by any reply, the login reply
            // included, are sent on every later request from this session.
            request.CookieContainer = cookieContainer;
            request.AllowAutoRedirect = true;
            request.UserAgent = "^2:" + Assembly.GetExecutingAssembly().GetName().Version.ToString();
            return request;
        }

        /// <summary>
        /// Uploads a workspace revision as one gzip-compressed POST. identParam chooses whether the
        /// target is given by name or by workspaceID. data must be seekable, because it is rewound
        /// first and read from its start to its end.
        /// </summary>
        private bool CommitWorkspaceRevision(string identParam, string identStrValue, string comment, string version, Stream data, out string errorReason)
        {
            data.Seek(0, SeekOrigin.Begin);
            byte[] gzData;
            using (var memoryStream = new MemoryStream())
            {
                // leaveOpen is true so that closing the gzip stream does not dispose memoryStream
                // before its bytes are copied out.
                using (var gzipStream = new GZipStream(memoryStream, CompressionMode.Compress, true))
                {
                    data.CopyTo(gzipStream);
                    // Closing writes the final compressed block and gzip trailer; taking ToArray
                    // before this would produce a truncated archive.
                    gzipStream.Close();
                    gzData = memoryStream.ToArray();
                }
            }

            Uri builtUri = BuildUri(GetProcedureUri("writeWorkspace"), new NameValueCollection() {
                { identParam, identStrValue },
                { "comment", comment },
                { "version", version }
            });

            // The compressed bytes are held in gzData, so the factory can write an identical body
            // again if the first attempt is rejected and the request is replayed.
            return new AuthenticatedRequest(this, Properties.Resources.WorkspaceRevisionData,
                () =>
                {
                    var request = CreateRequest(builtUri);
                    request.Method = "POST";
                    request.ContentType = "application/octet-stream";
                    // ContentLength has to be set before the request stream is opened, and it must
                    // match the number of bytes written.
                    request.ContentLength = gzData.Length;
                    using (var requestStream = request.GetRequestStream())
                    {
                        requestStream.Write(gzData, 0, gzData.Length);
                    }
                    return request;
                }
            ).GetResponse(out errorReason);
        }

        private string username;
        private string password;
        /// <summary>
        /// Replaced as a whole by each successful Authenticate; the constructor starts it empty so
        /// Services is never null before login.
        /// </summary>
        private HashSet<Service> services;
        private Dictionary<string, OrderProfile> gatewayOrderProfiles;
        private Dictionary<string, Gateway> gateways;
        private byte[] publicKeyModulus;
        /// <summary>
        /// One container per session, reused by CreateRequest, so separate UserSession instances
        /// never share cookies.
        /// </summary>
        private CookieContainer cookieContainer;
        /// <summary>
        /// Holds only a public key, so it can verify the login signature but cannot sign or
        /// decrypt.
        /// </summary>
        private RSACryptoServiceProvider rsa;

        public string Username { get { return username; } }
        public string Password { get { return password; } }
        public ISet<Service> Services { get { return services; } }
        public IDictionary<string, OrderProfile> GatewayOrderProfiles { get { return gatewayOrderProfiles; } }
        public IDictionary<string, Gateway> Gateways { get { return gateways; } }

        /// <summary>
        /// Stores the credentials and prepares the verifying key without contacting the service.
        /// The first network call happens on Authenticate or on any request method, which logs in
        /// when its first attempt is rejected.
        /// </summary>
        public UserSession(string username, string password, byte[] publicKeyModulus)
        {
            this.username = username;
            this.password = password;
            this.services = new HashSet<Service>();
            this.publicKeyModulus = publicKeyModulus;
            this.cookieContainer = new CookieContainer();
            rsa = new RSACryptoServiceProvider();
            // Keeps the imported key in memory only rather than in a machine key container.
            rsa.PersistKeyInCsp = false;
            // The modulus comes from the caller and the exponent is fixed; the key has to match
            // the service's signing key or every login fails verification.
            rsa.ImportParameters(new RSAParameters()
            {
                Modulus = publicKeyModulus,
                Exponent = new byte[3] { 0x01, 0x00, 0x01 },
            });
        }

        /// <summary>
        /// Logs in with the stored credentials. It returns false with a reason for a non-OK reply,
        /// a bad signature or a clock gap of one minute or more. Malformed base64 or dates surface
        /// as WebException, other exceptions as thrown. Session state changes only after all checks
        /// pass.
        /// </summary>
        public bool Authenticate(out string errorReason)
        {
            errorReason = null;
            StartTrusting();
            try
            {
                try
                {
                    Uri builtUri;

                    // The credentials travel as query parameters on a GET built through BuildUri.
                    builtUri = BuildUri(GetProcedureUri("secure_auth"), new NameValueCollection() {
                        { "username", username },
                        { "password", password }
                    });

                    var responseData = GetResponse(CreateRequest(builtUri));
                    if (responseData == null)
                    {
                        throw new WebException(string.Format(Properties.Resources.FailedToRetrieve, Properties.Resources.Authentication) +
                            ": " + Properties.Resources.BadOrNoResponse);
                    }

                    // A rejected login's body is used as a resource key, so a known server code is
                    // shown as its localized text; unknown codes are passed on as they came.
                    if (responseData.StatusCode != HttpStatusCode.OK)
                    {
                        using (var reader = new StreamReader(responseData.Stream, Encoding.UTF8))
                        {
                            errorReason = reader.ReadToEnd();
                        }
                        try
                        {
                            // Lookup failures, such as a missing resource set, are swallowed so
                            // the raw server text is kept as the reason.
                            var errorFromResourceManager = Properties.Resources.ResourceManager.GetString(errorReason, Properties.Resources.Culture);
                            if (errorFromResourceManager != null)
                            {
                                errorReason = errorFromResourceManager;
                            }
                        }
                        catch { }
                        return false;
                    }

                    // A missing X-AuthToken or X-Signature header makes the next steps throw
                    // ArgumentNullException, which is rethrown unchanged.
                    string date = responseData.Headers[HttpResponseHeader.Date];
                    string token = responseData.Headers["X-AuthToken"];
                    byte[] signature = Convert.FromBase64String(responseData.Headers["X-Signature"]);
                    int payloadOffset, payloadLength;
                    byte[] data;
                    byte[] signedData;
                    // The signed bytes are the ASCII token followed directly by the raw body, so
                    // the signature binds the token to this exact payload.
                    using (var buffer = new MemoryStream())
                    {
                        var tokenBytes = Encoding.ASCII.GetBytes(token);
                        buffer.Write(tokenBytes, 0, tokenBytes.Length);
                        using (var responseStream = responseData.Stream)
                        {
                            responseStream.CopyTo(buffer, 256);
                            data = buffer.GetBuffer();
                            payloadOffset = tokenBytes.Length;
                            // Example: a 2-byte token and a 10-byte body give a 12-byte stream,
                            // payloadOffset 2 and payloadLength 10. GetBuffer may return a larger
                            // array, which is why the JSON is later read through this offset and
                            // length.
                            payloadLength = (int) buffer.Length - payloadOffset;
                        }

                        signedData = buffer.ToArray();
                    }

                    // verify the signature
                    if (!rsa.VerifyData(signedData, new SHA1Managed(), signature))
                    {
                        // The session state stays as it was, so an earlier login's services and
                        // gateways remain visible after this failure.
                        errorReason = Properties.Resources.FailedToAuthenticate;
                        return false;
                    }

                    // check the time skew
                    var signatureTime = DateTime.ParseExact(date, "r", CultureInfo.CreateSpecificCulture("en-us"));
                    // A positive skew means the server's stamp is later than the local clock.
                    // Example: a server 90 seconds ahead gives +1:30, which fails and is reported
                    // as the local clock being behind.
                    TimeSpan timeSkew = signatureTime.ToLocalTime() - DateTime.Now;
                    TimeSpan absoluteTimeSkew = timeSkew.Duration();
                    // Skew just under a minute in either direction is accepted; exactly one minute
                    // or more is refused.
                    if (absoluteTimeSkew.TotalMinutes >= 1.0)
                    {
                        var behindOrAheadOf = timeSkew > TimeSpan.Zero ? Properties.Resources.TimeBehind : Properties.Resources.TimeAheadOf;
                        errorReason = string.Format(Properties.Resources.ClockOutOfSync, string.Format(behindOrAheadOf, absoluteTimeSkew.ToString("g")));
                        return false;
                    }

                    // parse the json response
                    Authentication authentication;
                    // Only the body portion is parsed, leaving out the token prefix that was
                    // included for the signature.
                    using (var payloadBuffer = new MemoryStream(data, payloadOffset, payloadLength))
                    {
                        authentication = (Authentication) new DataContractJsonSerializer(typeof(Authentication)).ReadObject(payloadBuffer);
                    }

                    // Names that do not parse into Service are dropped. Enum.TryParse is
                    // case-sensitive here and also accepts numeric strings, including values not
                    // declared in the enum.
                    services = authentication.services != null ? new HashSet<Service>(authentication.services.SelectMany(x =>
                    {
                        Service service;
                        return Enum.TryParse(x, out service) ? new Service[] { service } : new Service[] { };
                    })) : new HashSet<Service>();
                    // Keys are the profile name and the gateway id; a duplicate or null key
                    // throws. Because the fields are assigned in order, such a throw can leave
                    // services already replaced and the rest unchanged.
                    gatewayOrderProfiles = authentication.orderProfiles != null ? authentication.orderProfiles.ToDictionary(x => x.name) : new Dictionary<string, OrderProfile>();
                    gateways = authentication.gateways != null ? authentication.gateways.ToDictionary(x => x.id) : new Dictionary<string, Gateway>();
                }
                catch (Exception e)
                {
                    // Only these exact types, from the base64 or date parsing, become WebException
                    // with the unexpected-response text; subclasses and all other exceptions are
                    // rethrown as is.
                    var t = e.GetType();
                    if (t == typeof(FormatException) || t == typeof(OverflowException))
                    {
                        throw new WebException(Properties.Resources.UnexpectedResponse, e);
                    }
                    else
                    {
                        throw;
                    }
                }
            }
            finally
            {
                StopTrusting();
            }
            // Reached only when every check passed and the three collections were replaced.
            return true;
        }

        /// <summary>
        /// Without the workspaceID parameter, readWorkspace returns the list of the user's
        /// workspaces rather than revisions.
        /// </summary>
        public UserWorkspace[] GetWorkspaceList(out string errorReason)
        {
            bool notModified;
            return GetList<UserWorkspace>("readWorkspace", null, out notModified, out errorReason);
        }

        public SharedWorkspace[] GetSharedWorkspaceList(out string errorReason)
        {
            bool notModified;
            return GetList<SharedWorkspace>("getSharedWorkspaceList", null, out notModified, out errorReason);
        }

        public Position[] GetPositionList(out string errorReason)
        {
            bool notModified;
            return GetList<Position>("getPositionList", null, out notModified, out errorReason);
        }

        /// <summary>
        /// Fetches one position's settings by GET. It returns null with a malformed-response reason
        /// when decoding fails, which also replaces any reason the request itself reported.
        /// </summary>
        public PositionManagerInfo GetPositionManagerInfo(int positionID, out string errorReason)
        {
            var procName = "getPositionManagerInfo";
            var builtUri = BuildUri(GetProcedureUri(procName), new NameValueCollection() { { "positionID", positionID.ToString() } });

            PositionManagerInfo instruments =
                new AuthenticatedRequest(this, Properties.Resources.WorkspaceRevisionData,
                    () => CreateRequest(builtUri))
                .GetResponse(out errorReason, response =>
                {
                    if (response.StatusCode == HttpStatusCode.NotModified)
                    {
                        return null;
                    }

                    using (var responseStream = response.Stream)
                    {
                        using (var buffer = new MemoryStream())
                        {
                            responseStream.CopyTo(buffer);
                            try
                            {
                                Encoding.UTF8.GetString(buffer.ToArray());
                                buffer.Position = 0;
                                return (PositionManagerInfo)new DataContractJsonSerializer(typeof(PositionManagerInfo)).ReadObject(buffer);
                            }
                            catch (SerializationException)
                            {
                                return null;
                            }
                        }
                    }
                }, null);

            // A null result always gets the generic message, so a server's own error text from
            // GetResponse is not kept here.
            if (instruments == null)
            {
                errorReason = string.Format(Properties.Resources.FailedToRetrieve, procName) + ": " + Properties.Resources.MalformedResponse;
            }
            return instruments;
        }

        /// <summary>
        /// Serializes the settings to JSON and posts them. The MemoryStream stays open until the
        /// synchronous request, including any replay, has finished.
        /// </summary>
        public bool SavePositionManagerInfo(PositionManagerInfo positionManagerInfo, out string errorReason)
        {
            DataContractJsonSerializer serializer;
            using (var data = new MemoryStream())
            {
                serializer = new DataContractJsonSerializer(typeof(PositionManagerInfo));
                serializer.WriteObject(data, positionManagerInfo);
                Uri builtUri = GetProcedureUri("savePositionManagerInfo");
                return new AuthenticatedRequest(this, Properties.Resources.WorkspaceRevisionData,
                () =>
                {
                    var request = CreateRequest(builtUri);
                    request.Method = "POST";
                    request.ContentType = "application/octet-stream";
                    using (var requestStream = request.GetRequestStream())
                    {
                        // GetBuffer can be longer than the written data, so only data.Length bytes
                        // are sent.
                        requestStream.Write(data.GetBuffer(), 0, (int)data.Length);
                    }
                    return request;
                })
                .GetResponse(out errorReason, x =>
                    {
                        using (var stream = Console.OpenStandardOutput())
                        {
                            x.Stream.CopyTo(stream);
                        }
                    }
                );
            }
        }

        public Contact[] GetContactList(out string errorReason)
        {
            bool notModified;
            return GetList<Contact>("getContactList", null, out notModified, out errorReason);
        }

        /// <summary>
        /// The workspace's ID is the only field sent; its other fields are not read.
        /// </summary>
        public Contact[] GetContactsFromSharedWorkspace(UserWorkspace workspace, out string errorReason)
        {
            bool notModified;
            var queryParameters = new NameValueCollection() { { "workspaceID", workspace.workspaceID.ToString() } };
            return GetList<Contact>("getContactsFromSharedWorkspace", queryParameters, null, out notModified, out errorReason);
        }

        /// <summary>
        /// Returns the fills stored under one position, decoded as an array through GetList.
        /// </summary>
        public Fill[] GetFillsFromPosition(uint positionID, out string errorReason)
        {
            bool notModified;
            var queryParameters = new NameValueCollection() { { "positionID", positionID.ToString() } };
            return GetList<Fill>("getFillsFromPosition", queryParameters, null, out notModified, out errorReason);
        }

        /// <summary>
        /// Posts the fills as a JSON array, with the position name in the query string; success
        /// means a 200 reply.
        /// </summary>
        public bool SavePosition(string name, Fill[] fills, out string errorReason)
        {
            DataContractJsonSerializer serializer;
            using (var data = new MemoryStream())
            {
                serializer = new DataContractJsonSerializer(typeof(Fill[]));
                serializer.WriteObject(data, fills);
                Uri builtUri = BuildUri(GetProcedureUri("savePosition"), new NameValueCollection() { { "name", name } });
                return new AuthenticatedRequest(this, Properties.Resources.WorkspaceRevisionData,
                () =>
                {
                    var request = CreateRequest(builtUri);
                    request.Method = "POST";
                    request.ContentType = "application/octet-stream";
                    using (var requestStream = request.GetRequestStream())
                    {
                        requestStream.Write(data.GetBuffer(), 0, (int)data.Length);
                    }
                    return request;
                })
                .GetResponse(out errorReason);
            }
        }

        /// <summary>
        /// Sends the whole match list in one POST; the serialized bytes are reused if the call is
        /// replayed after re-authentication.
        /// </summary>
        public bool SaveUnderlyingInstrumentMatches(UnderlyingInstrumentMatch[] matches, out string errorReason)
        {
            DataContractJsonSerializer serializer;
            using (var data = new MemoryStream())
            {
                serializer = new DataContractJsonSerializer(typeof(UnderlyingInstrumentMatch[]));
                serializer.WriteObject(data, matches);
                Uri builtUri = GetProcedureUri("saveUnderlyingInstrumentMatchList");
                return new AuthenticatedRequest(this, Properties.Resources.WorkspaceRevisionData,
                () =>
                {
                    var request = CreateRequest(builtUri);
                    request.Method = "POST";
                    request.ContentType = "application/octet-stream";
                    using (var requestStream = request.GetRequestStream())
                    {
                        requestStream.Write(data.GetBuffer(), 0, (int)data.Length);
                    }
                    return request;
                })
                .GetResponse(out errorReason, x =>
                    {
                        using (var stream = Console.OpenStandardOutput())
                        {
                            x.Stream.CopyTo(stream);
                        }
                    }
                );
            }
        }

        /// <summary>
        /// A GET with the ID in the query string; the body of a 200 reply is ignored.
        /// </summary>
        public bool DeletePosition(uint positionID, out string errorReason)
        {
            var queryParameters = new NameValueCollection() { { "positionID", positionID.ToString() } };
            return new AuthenticatedRequest(this, "deletePosition", "deletePosition", queryParameters).GetResponse(out errorReason);
        }

        public Contact[] GetContactRequestList(out string errorReason)
        {
            bool notModified;
            return GetList<Contact>("getContactRequestList", null, out notModified, out errorReason);
        }

        public UnderlyingInstrumentMatch[] GetUnderlyingInstrumentMatchList(out string errorReason)
        {
            bool notModified;
            return GetList<UnderlyingInstrumentMatch>("getUnderlyingInstrumentMatchList", null, out notModified, out errorReason);
        }

        /// <summary>
        /// Posts the addresses as a JSON array and decodes the matching instruments. A decode
        /// failure or a failed request gives null with the generic malformed-response reason.
        /// </summary>
        public Instrument[] GetInstruments(InstrumentAddress[] instrumentAddresses, out string errorReason)
        {
            var procName = "getInstruments";

            DataContractJsonSerializer serializer;
            using (var data = new MemoryStream())
            {
                serializer = new DataContractJsonSerializer(typeof(InstrumentAddress[]));
                serializer.WriteObject(data, instrumentAddresses);

                Uri builtUri = GetProcedureUri(procName);

                Instrument[] instruments =
                new AuthenticatedRequest(this, Properties.Resources.WorkspaceRevisionData,
                    () =>
                    {
                        var request = CreateRequest(builtUri);
                        request.Method = "POST";
                        request.ContentType = "application/octet-stream";
                        using (var requestStream = request.GetRequestStream())
                        {
                            requestStream.Write(data.GetBuffer(), 0, (int)data.Length);
                        }
                        return request;
                    })
                    .GetResponse(out errorReason, response =>
                    {
                        if (response.StatusCode == HttpStatusCode.NotModified)
                        {
                            return null;
                        }

                        using (var stream = response.Stream)
                        {
                            try
                            {
                                return (Instrument[])new DataContractJsonSerializer(typeof(Instrument[])).ReadObject(stream);
                            }
                            catch (SerializationException)
                            {
                                return null;
                            }
                        }
                    }, null);
                // Set after the request returns, so it overwrites any reason the request produced.
                if (instruments == null)
                {
                    errorReason = string.Format(Properties.Resources.FailedToRetrieve, procName) + ": " + Properties.Resources.MalformedResponse;
                }
                return instruments;
            }
        }

        /// <summary>
        /// Posts the instruments as a JSON array to saveInstruments; the result is true only for a
        /// 200 reply.
        /// </summary>
        public bool SaveInstruments(Instrument[] instruments, out string errorReason)
        {
            DataContractJsonSerializer serializer;
            using (var data = new MemoryStream())
            {
                serializer = new DataContractJsonSerializer(typeof(Instrument[]));
                serializer.WriteObject(data, instruments);
                Uri builtUri = GetProcedureUri("saveInstruments");
                return new AuthenticatedRequest(this, Properties.Resources.WorkspaceRevisionData,
                () =>
                {
                    var request = CreateRequest(builtUri);
                    request.Method = "POST";
                    request.ContentType = "application/octet-stream";
                    using (var requestStream = request.GetRequestStream())
                    {
                        requestStream.Write(data.GetBuffer(), 0, (int)data.Length);
                    }
                    return request;
                })
                .GetResponse(out errorReason, x =>
                    {
                        using (var stream = Console.OpenStandardOutput())
                        {
                            x.Stream.CopyTo(stream);
                        }
                    }
                );
            }
        }

        /// <summary>
        /// Only the contact's userID is sent, as contactID.
        /// </summary>
        public bool AcceptContactRequest(Contact contact, out string errorReason)
        {
            var queryParameters = new NameValueCollection() { { "contactID", contact.userID.ToString() } };
            return new AuthenticatedRequest(this, "accept contact request", "acceptContactRequest", queryParameters).GetResponse(out errorReason);
        }

        public bool RemoveContact(Contact contact, out string errorReason)
        {
            var queryParameters = new NameValueCollection() { { "contactID", contact.userID.ToString() } };
            return new AuthenticatedRequest(this, "remove contact", "removeContact", queryParameters).GetResponse(out errorReason);
        }

        /// <summary>
        /// Both IDs go in the query string of a single GET; success means a 200 reply.
        /// </summary>
        public bool ShareWorkspace(Contact contact, UserWorkspace workspace, out string errorReason)
        {
            var queryParameters = new NameValueCollection()
            {
                { "contactID", contact.userID.ToString() },
                { "workspaceID", workspace.workspaceID.ToString() }
            };
            return new AuthenticatedRequest(this, "share Workspace", "shareWorkspace", queryParameters).GetResponse(out errorReason);
        }

        public bool UnshareWorkspace(Contact contact, UserWorkspace workspace, out string errorReason)
        {
            var queryParameters = new NameValueCollection()
            {
                { "contactID", contact.userID.ToString() },
                { "workspaceID", workspace.workspaceID.ToString() }
            };
            return new AuthenticatedRequest(this, "unshare workspace", "unshareWorkspace", queryParameters).GetResponse(out errorReason);
        }

        /// <summary>
        /// Shared GET-and-decode path for list procedures. A 304 also counts as accepted, so it
        /// does not cause a re-authentication. Because the transformer returns null for it, a 304
        /// still gets the malformed-response message, and only notModified tells the two cases
        /// apart.
        /// </summary>
        private T[] GetList<T>(string procName, NameValueCollection queryParameters, DateTime? ifModifiedSince, out bool notModified, out string errorReason)
        {
            bool innerNotModified = false;
            var procUri = GetProcedureUri(procName);
            // The URL is rebuilt inside the factory, so every attempt gets a new request with the
            // same query.
            Func<HttpWebRequest> createRequest = () => CreateRequest(BuildUri(procUri, queryParameters));
            var requestGenerator = ifModifiedSince == null ?
                createRequest :
                () =>
                {
                    var request = createRequest();
                    // Applied to each newly built request, so the conditional header is present on
                    // the replayed attempt too.
                    request.IfModifiedSince = ifModifiedSince.Value;
                    return request;
                };
            T[] instruments =
                new AuthenticatedRequest(this, procName, requestGenerator, new HashSet<HttpStatusCode>() { HttpStatusCode.OK, HttpStatusCode.NotModified })
                .GetResponse(out errorReason, response =>
                {
                    if (response.StatusCode == HttpStatusCode.NotModified)
                    {
                        innerNotModified = true;
                        return null;
                    }

                    using (var stream = response.Stream)
                    {
                        try
                        {
                            return (T[])new DataContractJsonSerializer(typeof(T[])).ReadObject(stream);
                        }
                        catch (SerializationException)
                        {
                            return null;
                        }
                    }
                }, null);
            // Replaces any reason from the request, including a server's error body, with the
            // generic message.
            if (instruments == null)
            {
                errorReason = string.Format(Properties.Resources.FailedToRetrieve, procName) +  ": " + Properties.Resources.MalformedResponse;
            }
            // Copied out of the lambda's captured local, since out parameters cannot be assigned
            // inside a lambda.
            notModified = innerNotModified;
            return instruments;
        }

        /// <summary>
        /// The overload used by the parameterless list methods; passing null for ifModifiedSince
        /// sends no conditional header.
        /// </summary>
        private T[] GetList<T>(string procName, DateTime? ifModifiedSince, out bool notModified, out string errorReason)
        {
            return GetList<T>(procName, null, ifModifiedSince, out notModified, out errorReason);
        }

        /// <summary>
        /// Same pattern as GetList, but for one workspace's revision history. With ifModifiedSince
        /// set, an unchanged list comes back as a 304 and sets notModified.
        /// </summary>
        public WorkspaceRevision[] GetWorkspaceRevisionList(int workspaceID, DateTime? ifModifiedSince, out bool notModified, out string errorReason)
        {
            bool innerNotModified = false;
            // The query is built once, and each attempt creates a new request from it.
            var procUri = BuildUri(GetProcedureUri("readWorkspace"), new NameValueCollection() { { "workspaceID", workspaceID.ToString() } });
            Func<HttpWebRequest> createRequest = () => CreateRequest(procUri);
            var requestGenerator = ifModifiedSince == null ? createRequest : () =>
                    {
                        var request = CreateRequest(procUri);
                        request.IfModifiedSince = ifModifiedSince.Value;
                        return request;
                    };
            WorkspaceRevision[] revisions =
                new AuthenticatedRequest(this, Properties.Resources.WorkspaceRevisionList, requestGenerator, new HashSet<HttpStatusCode>() { HttpStatusCode.OK, HttpStatusCode.NotModified })
                    .GetResponse(out errorReason, response =>
                    {
                        if (response.StatusCode == HttpStatusCode.NotModified)
                        {
                            innerNotModified = true;
                            return null;
                        }

                        using (var stream = response.Stream)
                        {
                            try
                            {
                                return (WorkspaceRevision[])new DataContractJsonSerializer(typeof(WorkspaceRevision[])).ReadObject(stream);
                            }
                            catch (SerializationException)
                            {
                                return null;
                            }
                        }
                    }, null);

            // Also reached on a 304, so callers should check notModified before treating the
            // message as a failure.
            if (revisions == null)
            {
                errorReason = string.Format(Properties.Resources.FailedToRetrieve, Properties.Resources.WorkspaceRevisionList) + ": " + Properties.Resources.MalformedResponse;
            }
            notModified = innerNotModified;
            return revisions;
        }

        /// <summary>
        /// Always sends an unconditional request, so notModified is computed and discarded.
        /// </summary>
        public WorkspaceRevision[] GetWorkspaceRevisionList(int workspaceID, out string errorReason)
        {
            bool notModified;
            return GetWorkspaceRevisionList(workspaceID, null, out notModified, out errorReason);
        }

        /// <summary>
        /// Adding the revisionID and an empty info parameter to readWorkspace asks for one
        /// revision's metadata; only a 200 reply is decoded.
        /// </summary>
        public WorkspaceRevision GetWorkspaceRevisionInfo(int workspaceID, int revisionID, out string errorReason)
        {
            WorkspaceRevision revision =
                new AuthenticatedRequest(this, Properties.Resources.WorkspaceRevisionList, "readWorkspace",
                    new NameValueCollection()
                    {
                        { "workspaceID", workspaceID.ToString() },
                        { "revisionID", revisionID.ToString() },
                        { "info", "" }
                    }).GetResponse(out errorReason, response =>
                    {
                        using (var stream = response.Stream)
                        {
                            try
                            {
                                return (WorkspaceRevision)new DataContractJsonSerializer(typeof(WorkspaceRevision)).ReadObject(stream);
                            }
                            catch (SerializationException)
                            {
                                return null;
                            }
                        }
                    }, null);
            if (revision == null)
            {
                errorReason = string.Format(Properties.Resources.FailedToRetrieve, Properties.Resources.WorkspaceRevisionList) + ": " + Properties.Resources.MalformedResponse;
            }
            return revision;
        }

        /// <summary>
        /// Returns the revision's body as text, or null with the server's reason. StreamReader here
        /// defaults to UTF-8 but follows a byte-order mark if one is present.
        /// </summary>
        public string GetWorkspaceRevisionData(int workspaceID, int revisionID, out string errorReason)
        {
            return new AuthenticatedRequest(this, Properties.Resources.WorkspaceRevisionData, "readWorkspace",
                new NameValueCollection()
                {
                    { "workspaceID", workspaceID.ToString() },
                    { "revisionID", revisionID.ToString() },
                }).GetResponse(out errorReason, x =>
                    {
                        using (var reader = new StreamReader(x.Stream))
                        {
                            return reader.ReadToEnd();
                        }
                    }, null);
        }

        /// <summary>
        /// Targets the workspace by name through the shared upload path.
        /// </summary>
        public bool CommitWorkspaceRevision(string name, string comment, string version, Stream data, out string errorReason)
        {
            return CommitWorkspaceRevision("name", name, comment, version, data, out errorReason);
        }

        /// <summary>
        /// Targets an existing workspace by its numeric ID; the integer is sent as decimal text.
        /// </summary>
        public bool CommitWorkspaceRevision(int workspaceID, string comment, string version, Stream data, out string errorReason)
        {
            return CommitWorkspaceRevision("workspaceID", workspaceID.ToString(), comment, version, data, out errorReason);
        }

        /// <summary>
        /// Sends the workspace ID and new name as query parameters on a GET.
        /// </summary>
        public bool RenameWorkspace(int workspaceID, string newName, string newComment, out string errorReason)
        {
            return new AuthenticatedRequest(this, Properties.Resources.WorkspaceRename, "renameWorkspace", new NameValueCollection()
            {
                { "workspaceID", workspaceID.ToString() },
                { "name", newName }
            }).GetResponse(out errorReason);
        }

        /// <summary>
        /// A single GET with the ID; returns true only for a 200 reply.
        /// </summary>
        public bool DeleteWorkspace(int workspaceID, out string errorReason)
        {
            return new AuthenticatedRequest(this, Properties.Resources.WorkspaceDeletion, "deleteWorkspace", new NameValueCollection()
            {
                { "workspaceID", workspaceID.ToString() }
            }).GetResponse(out errorReason);
        }

        /// <summary>
        /// Decodes the reply into the login-data type, giving null when the JSON does not match it;
        /// unlike the list methods it sets no extra reason in that case.
        /// </summary>
        public WELVANIXLoginData ReadWELVANIXLoginData(out string errorReason)
        {
            return new AuthenticatedRequest(this, Properties.Resources.ReadWELVANIXLoginData, "readWELVANIXLoginData").GetResponse(out errorReason, x =>
            {
                using (var stream = x.Stream)
                {
                    try
                    {
                        return (WELVANIXLoginData)new DataContractJsonSerializer(typeof(WELVANIXLoginData)).ReadObject(stream);
                    }
                    catch (SerializationException)
                    {
                        return null;
                    }
                }
            }, null);

        }

        /// <summary>
        /// Values the login reply can enable. Authenticate matches names exactly as declared, or
        /// numeric strings, so renaming a member changes which server strings are recognized.
        /// </summary>
        public enum Service
        {
            None = 0,
            GK3 = 1,
            GK = 2,
            XT = 3,
            WELVANIX = 4,
            CQG = 5,
            FIX = 6,
            RS = 7,
            GW = 8,
            P = 9,
            SS = 10,
            OC = 11,
            /// <summary>
            /// An alias of None with the same value 0, so parsing "Unknown" stores None in the set.
            /// </summary>
            Unknown = None
        }
    }
}
