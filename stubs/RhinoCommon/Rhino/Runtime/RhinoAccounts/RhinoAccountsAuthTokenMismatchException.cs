// Stand-in for the host's Rhino.Runtime.RhinoAccounts.RhinoAccountsAuthTokenMismatchException: another user signed in than the one stored.
using System;

namespace Rhino.Runtime.RhinoAccounts
{
  public class RhinoAccountsAuthTokenMismatchException : Exception
  {
    public RhinoAccountsAuthTokenMismatchException(string expectedUser, string actualUser)
      : base($"Signed in as {actualUser}, but {expectedUser} was expected.")
    {
      ExpectedUser = expectedUser;
      ActualUser = actualUser;
    }

    public string ExpectedUser { get; }

    public string ActualUser { get; }
  }
}
