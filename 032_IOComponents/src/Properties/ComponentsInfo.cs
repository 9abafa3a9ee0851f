/*
 * Registers the plug-in library with Grasshopper, supplying its identity, icon, descriptive text,
 * license and a version read at run time.
 */
using System;
using System.Reflection;
using Grasshopper.Kernel;

using IOComponents.Properties;

namespace IOComponents.Properties
{
  public class ComponentsInfo : GH_AssemblyInfo
  {
    public override Guid Id => new Guid("{7A7A8997-4A5F-4C82-AFC9-47652450EB3A}");

    public override System.Drawing.Bitmap Icon => Resources.IOLibrary_24x24;
    public override string Name => "IO Components";
    public override string Description => "Provides components for file reading, writing, import & export";
    public override string AuthorName => "Example Software Group";
    public override string AuthorContact => "https://forum.example/c/grasshopper/";
    public override GH_LibraryLicense License => GH_LibraryLicense.opensource;
    /// <summary>
    /// Reports the executing assembly's own version, so the shown value follows the build rather
    /// than a fixed string.
    /// </summary>
    public override string Version => Assembly.GetExecutingAssembly().GetName().Version.ToString();
  }
}
