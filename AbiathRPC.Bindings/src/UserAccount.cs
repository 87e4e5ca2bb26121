/*
 * Account summary listed to administrators: name, admin flag and whether a password is set.
 */
using System.Runtime.Serialization;

namespace AbiathRPC.Bindings
{
  [DataContract]
  public class UserAccount
  {
    [DataMember]
    public string Username;
    [DataMember]
    public bool IsAdmin;
    [DataMember]
    public bool HasPassword;
  }
}
