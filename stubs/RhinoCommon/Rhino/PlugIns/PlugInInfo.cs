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
      if (plugin is FileExportPlugIn export) { PlugInType = PlugInType.FileExport; FileTypeExtensions = export.FileTypes.Patterns; FileTypeDescriptions = export.FileTypes.Descriptions; }
      CommandNames = Array.ConvertAll(plugin.GetCommands(), c => c.EnglishName);
      PlugInLoadTime = plugin.LoadTime;
    }
    /// <summary>An export plug-in shipped with the host, writing the files of the extension patterns ("*.obj").</summary>
    internal PlugInInfo(Guid id, string name, string[] extensions)
    {
      Id = id; Name = name; Version = RhinoApp.Version.ToString(); FileName = typeof(PlugInInfo).Assembly.Location; IsLoaded = true;
      Description = Organization = string.Empty; ShipsWithRhino = true;
      PlugInType = PlugInType.FileExport; FileTypeExtensions = extensions;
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
    public bool ShipsWithRhino { get; }
    public PlugInType PlugInType { get; } = PlugInType.Utility;
    /// <summary>The extension patterns a file plug-in reads or writes ("*.obj"); none for other plug-ins.</summary>
    public string[] FileTypeExtensions { get; } = new string[0];
    /// <summary>The descriptions of the file types a file plug-in reads or writes; none for other plug-ins.</summary>
    public string[] FileTypeDescriptions { get; } = new string[0];
    /// <summary>The English names of the commands the plug-in registered.</summary>
    public string[] CommandNames { get; } = new string[0];
    /// <summary>When the plug-in loads.</summary>
    public PlugInLoadTime PlugInLoadTime { get; } = PlugInLoadTime.AtStartup;
    /// <summary>The developer's postal address, country, phone, fax, web site and update address; assemblies carry none, so they are empty.</summary>
    public string Address => string.Empty;
    public string Country => string.Empty;
    public string Phone => string.Empty;
    public string Fax => string.Empty;
    public string WebSite => string.Empty;
    public string UpdateUrl => string.Empty;
    /// <summary>Where the host keeps the plug-in's settings; the stand-in host keeps them by id.</summary>
    public string RegistryPath => "Plug-ins\\" + Id.ToString();
    public bool IsDotNet => true;
    /// <summary>Whether the user has set the plug-in not to load; the stand-in host protects none, and none loads silently.</summary>
    public bool IsLoadProtected(out bool loadSilently) { loadSilently = false; return false; }
  }
}
