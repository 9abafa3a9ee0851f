// Stand-in for the CAD host's command base: the host finds subclasses by reflection.
using System;
using System.Runtime.InteropServices;

namespace Rhino.Commands
{
  public abstract class Command
  {
    protected Command() { }

    public abstract string EnglishName { get; }
    public virtual string LocalName { get { return EnglishName; } }

    public Guid Id
    {
      get
      {
        var attr = (GuidAttribute)Attribute.GetCustomAttribute(GetType(), typeof(GuidAttribute));
        return attr == null ? Guid.Empty : new Guid(attr.Value);
      }
    }

    public Rhino.PlugIns.PlugIn PlugIn { get; internal set; }

    protected abstract Result RunCommand(RhinoDoc doc, RunMode mode);

    /// <summary>Called by the host to run the command.</summary>
    internal Result Run(RhinoDoc doc, RunMode mode) { return RunCommand(doc, mode); }
  }
}
