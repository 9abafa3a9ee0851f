// Stand-in for the host's helper that tells an empty id.
using System;

namespace Rhino
{
  public static class GuidExtensions
  {
    public static bool IsEmpty(this Guid id) { return id == Guid.Empty; }
  }
}
