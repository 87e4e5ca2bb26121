/*
 * Holds the protocol version constant; the private constructor blocks instantiation.
 */
namespace AbiathRPC.Bindings
{
  public sealed class AbiathRpcVersion
  {
    public const string Current = "1.0";

    private AbiathRpcVersion()
    {
    }
  }
}
