/*
 * Describes the plug-in library to Grasshopper, which reads these overridden GH_AssemblyInfo
 * properties for its name, description, icon, license, version, identity and author details.
 */
using System;
using System.Drawing;

using Grasshopper.Kernel;

namespace IOComponents
{
  public class IOComponentsInfo : GH_AssemblyInfo
  {
    public override string Description => "Provides components for file reading, writing, import & export";

    public override Bitmap Icon => Properties.Resources.IOLibrary_24x24;

    public override GH_LibraryLicense License => (GH_LibraryLicense)7;

    public override string Name => "IO Components";

    public override string Version => "8.11.24254.15002";

    /// <summary>
    /// Each get parses a new Guid, but from the same fixed string, so the Id stays constant across
    /// calls.
    /// </summary>
    public override Guid Id { get { return new Guid("{7A7A8997-4A5F-4C82-AFC9-47652450EB3A}"); } }

    public override string AuthorName { get { return "Example Design Tools Inc."; } }

    public override string AuthorContact { get { return "http://www.plugin-vendor.example"; } }
  }
}
