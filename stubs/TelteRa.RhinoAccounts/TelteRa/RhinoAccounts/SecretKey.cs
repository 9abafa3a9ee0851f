// Stand-in for the accounts manager's key that guards its protected calls.
namespace TelteRa.RhinoAccounts
{
  public sealed class SecretKey
  {
    internal SecretKey() { }
  }
}
