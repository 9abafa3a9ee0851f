// Stand-in for the host's kinds of plug-in.
using System;

namespace Rhino.PlugIns
{
  [Flags]
  public enum PlugInType
  {
    None = 0,
    Render = 1,
    FileImport = 2,
    FileExport = 4,
    Digitizer = 8,
    Utility = 16,
    DisplayPipeline = 32,
    DisplayEngine = 64,
    Any = Render | FileImport | FileExport | Digitizer | Utility | DisplayPipeline | DisplayEngine
  }
}
