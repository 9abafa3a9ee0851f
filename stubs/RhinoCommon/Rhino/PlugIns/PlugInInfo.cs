// Stand-in for the host's description of a plug-in.
using System;

namespace Rhino.PlugIns
{
  public class PlugInInfo
  {
    internal PlugInInfo(PlugIn plugin)
    {
      Id = plugin.Id; Name = plugin.Name; Version = plugin.Version; FileName = plugin.Assembly.Location; IsLoaded = true;
      var asm = plugin.Assembly;
      Description = Attr<System.Reflection.AssemblyDescriptionAttribute>(asm)?.Description ?? string.Empty;
      Organization = Attr<System.Reflection.AssemblyCompanyAttribute>(asm)?.Company ?? string.Empty;
    }
    static T Attr<T>(System.Reflection.Assembly asm) where T : Attribute { return (T)Attribute.GetCustomAttribute(asm, typeof(T)); }
    /// <summary>The description the plug-in assembly gives.</summary>
    public string Description { get; }
    /// <summary>The company the plug-in assembly names.</summary>
    public string Organization { get; }
    /// <summary>The developer's e-mail address; assemblies carry none, so it is empty.</summary>
    public string Email => string.Empty;
    /// <summary>The plug-in icon at a size; plug-in assemblies carry none here, so there is none.</summary>
    public System.Drawing.Bitmap Icon(System.Drawing.Size size) { return null; }
    public Guid Id { get; }
    public string Name { get; }
    public string Version { get; }
    public string FileName { get; }
    public bool IsLoaded { get; }
    public bool ShipsWithRhino => false;
    public bool IsDotNet => true;
    /// <summary>Whether the user has set the plug-in not to load; the stand-in host protects none, and none loads silently.</summary>
    public bool IsLoadProtected(out bool loadSilently) { loadSilently = false; return false; }
  }
}
