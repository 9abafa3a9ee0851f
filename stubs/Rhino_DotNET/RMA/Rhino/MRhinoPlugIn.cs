// Stand-in for the older host API's plug-in base: the host creates each subclass once and loads it.
using System;

namespace RMA.Rhino
{
  public abstract class MRhinoPlugIn : IRhinoPlugIn
  {
    public abstract string PlugInName();
    public abstract Guid PlugInID();
    public virtual string PlugInVersion() { return GetType().Assembly.GetName().Version.ToString(); }
    public virtual IRhinoPlugIn.plugin_load_time PlugInLoadTime() { return IRhinoPlugIn.plugin_load_time.load_plugin_when_needed; }
    public virtual bool AddToPlugInHelpMenu() { return false; }
    public virtual bool OnDisplayPlugInHelp(System.Windows.Forms.IWin32Window hWnd) { return false; }
    public virtual object GetPlugInObjectInterface(ref Guid iid) { return null; }
    /// <summary>1 when loaded, 0 when it failed and tells why, -1 when it failed quietly.</summary>
    public virtual int OnLoadPlugIn() { return 1; }
    public virtual void OnUnloadPlugIn() { }
    public virtual void SaveProfile(string lpszSection, ref MRhinoProfileContext pc) { }
  }
}
