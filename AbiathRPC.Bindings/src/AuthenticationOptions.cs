/*
 * Data contract returned by SignOn, telling the client whether password, challenge-based or no
 * authentication applies.
 */
using System.Runtime.Serialization;

namespace AbiathRPC.Bindings
{
  [DataContract]
  public class AuthenticationOptions
  {
    [DataMember]
    public bool PasswordAuthAllowed;
    [DataMember]
    public byte[] CryptoChallenge;
    [DataMember]
    public bool NoAuthNeeded;
  }
}
