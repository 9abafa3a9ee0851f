// Stand-in for the accounts manager's OpenID Connect token: who signed in and the groups they belong to.
using System.Collections.Generic;
using System.Linq;

namespace TelteRa.RhinoAccounts
{
  public class OpenIDConnectToken
  {
    public OpenIDConnectToken(string sub, string name, IEnumerable<string> emails, Dictionary<string, string> allGroups)
    {
      Sub = sub;
      Name = name;
      Emails = emails?.ToList() ?? new List<string>();
      AllGroups = allGroups ?? new Dictionary<string, string>();
    }

    /// <summary>The user's id.</summary>
    public string Sub { get; }

    public string Name { get; }

    public List<string> Emails { get; }

    /// <summary>The user's groups: id to name.</summary>
    public Dictionary<string, string> AllGroups { get; }

    public override bool Equals(object obj) =>
      obj is OpenIDConnectToken other && other.Sub == Sub && other.Name == Name
      && other.Emails.SequenceEqual(Emails) && other.AllGroups.Count == AllGroups.Count && !other.AllGroups.Except(AllGroups).Any();

    public override int GetHashCode() => Sub?.GetHashCode() ?? 0;
  }
}
