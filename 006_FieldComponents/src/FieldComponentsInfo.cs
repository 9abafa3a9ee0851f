/*
 * Supplies the assembly-level details Grasshopper shows for this plugin library: description,
 * icon, license kind, name, version string, author details and a fixed Guid that identifies the
 * library.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;

namespace FieldComponents
{
  public class FieldComponentsInfo : GH_AssemblyInfo
  {
    #region Description
    public override string Description
    {
      get { return "Provides components for field creation and analysis"; }
    }
    #endregion

    #region Icon
    public override Bitmap Icon
    {
      // Reuses the merge-field component's icon as the library icon.
      get { return Properties.Resources.Component_MergeField_24x24; }
    }
    #endregion

    #region License
    public override GH_LibraryLicense License
    {
      get { return GH_LibraryLicense.commercial; }
    }
    #endregion

    #region Name
    public override string Name
    {
      get { return "Field Components"; }
    }
    #endregion

    #region Version
    public override string Version
    {
      // The version is a fixed literal and is not read from the assembly attributes.
      get { return "1.0.0.0"; }
    }
    #endregion

    #region Guid
    public override Guid Id
    {
      get { return new Guid("{933181DF-1C9E-4c8f-8D8A-1840D5E7E061}"); }
    }
    #endregion

    #region AuthorContact
    public override string AuthorContact
    {
      get { return "http://www.grasshopper3d.com"; }
    }
    #endregion

    #region AuthorName
    public override string AuthorName
    {
      get { return "Altalix TelteRa & Associates"; }
    }
    #endregion
  }
}
