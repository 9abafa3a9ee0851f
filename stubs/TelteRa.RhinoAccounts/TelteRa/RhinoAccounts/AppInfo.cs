// Stand-in for the accounts manager's description of the program that signs in.
namespace TelteRa.RhinoAccounts
{
  public class AppInfo
  {
    public AppInfo(string name, string version)
    {
      Name = name;
      Version = version;
    }

    public string Name { get; }
    public string Version { get; }
  }
}
