/*
 * Result codes of ChangePassword, serialized as an enum data contract.
 */
using System.Runtime.Serialization;

namespace AbiathRPC.Bindings
{
  [DataContract]
  public enum PasswordChangeStatus
  {
    [EnumMember] Success,
    [EnumMember] NoPasswordAllowed,
    [EnumMember] IncorrectPassword,
  }
}
