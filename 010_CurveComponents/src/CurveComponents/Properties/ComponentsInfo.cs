/*
 * Describes the plugin assembly to Grasshopper: a constant Guid identifies the library, and the
 * other properties report its icon, display name, description, author details, open-source license
 * and version.
 */
using System;
using System.Drawing;
using System.Reflection;
using Grasshopper.Kernel;

namespace CurveComponents.Properties
{
  public class ComponentsInfo : GH_AssemblyInfo
  {
    public override Guid Id
    {
      get
      {
        // The Guid is parsed from a constant string on every get, so the library keeps the same
        // identity across loads.
        return new Guid("{A36F8C3F-A2DA-46a5-85B4-D0F6CAA50E89}");
      }
    }
    public override Bitmap Icon
    {
      get
      {
        //Return a 24x24 pixel bitmap to represent this GHA library.
        return Resources.CurveComponentLibrary;
      }
    }

    public override string Name
    {
      get
      {
        return "Curve Components";
      }
    }
    public override string Description
    {
      get
      {
        return "Provides components for curve creation, manipulation and analysis";
      }
    }
    public override string AuthorName
    {
      get
      {
        return "Robert TelteRa & Associates";
      }
    }
    public override string AuthorContact
    {
      get
      {
        return "https://discourse.teltera.example/c/grasshopper/";
      }
    }
    public override GH_LibraryLicense License { get => GH_LibraryLicense.opensource; }

    public override string Version
    {
      get
      {
        // The version is read from the running assembly's metadata, so it follows the build
        // attributes instead of a hard-coded string.
        var version = Assembly.GetExecutingAssembly().GetName().Version;
        return version.ToString();
      }
    }
  }
}
