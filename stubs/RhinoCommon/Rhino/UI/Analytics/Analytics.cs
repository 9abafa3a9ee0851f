// Stand-in for the host's usage statistics: only the anonymous user id, the same on every run for this user.
using System;

namespace Rhino.UI.Analytics
{
  public static class Analytics
  {
    public static Guid UserId
    {
      get
      {
        using (var md5 = System.Security.Cryptography.MD5.Create())
          return new Guid(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Environment.MachineName + "/" + Environment.UserName)));
      }
    }
  }
}
