// Stand-in for the host's description of a plug-in.
using System;

namespace Rhino.PlugIns
{
  public class PlugInInfo
  {
    internal PlugInInfo(PlugIn plugin)
    {
      Id = plugin.Id; Name = plugin.Name; Version = plugin.Version; FileName = plugin.Assembly.Location; IsLoaded = true;
    }
    public Guid Id { get; }
    public string Name { get; }
    public string Version { get; }
    public string FileName { get; }
    public bool IsLoaded { get; }
    public bool ShipsWithRhino => false;
    public bool IsDotNet => true;
    public bool IsLoadProtected => false;
  }
}
