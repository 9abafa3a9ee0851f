// Stand-in for the host's render hash options.
using System;

namespace Rhino.Render
{
  [Flags]
  public enum CrcRenderHashFlags : ulong
  {
    Normal = 0,
    ExcludeLinearWorkflow = 1,
    ExcludeLocalMapping = 2,
    ExcludeDocumentEffects = 4,
    ExcludeUnits = 8
  }
}
