// Stand-in for the host's kinds of render content, combined as flags.
using System;

namespace Rhino.Render
{
  [Flags]
  public enum RenderContentKind
  {
    None = 0,
    Material = 1,
    Environment = 2,
    Texture = 4,
  }
}
