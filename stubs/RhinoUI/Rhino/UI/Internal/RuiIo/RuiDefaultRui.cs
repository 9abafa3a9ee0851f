// Stand-in for the host's default toolbar file: its id.
using System;

namespace Rhino.UI.Internal.RuiIo
{
  public static class RuiDefaultRui
  {
    public static readonly Guid Id = new Guid("5B2F6E0A-8C3D-4B1E-A7F2-9D4C1E6B3A58");
  }
}
