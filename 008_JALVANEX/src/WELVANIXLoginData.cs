/*
 * Holds server, application, licence, firm and user credentials as a data contract; private
 * setters mean values are filled by deserialization, not by callers.
 */
using System.Runtime.Serialization;


namespace JALVANEX {

  [DataContract]
  public class WELVANIXLoginData {

    [DataMember]
    public string Server { get; private set; }
    [DataMember]
    public string AppName { get; private set; }
    [DataMember]
    public string AppLicense { get; private set; }
    [DataMember]
    public string Firm { get; private set; }
    [DataMember]
    public string Username { get; private set; }
    [DataMember]
    public string Password { get; private set; }
  }
}
