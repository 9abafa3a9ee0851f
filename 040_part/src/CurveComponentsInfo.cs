using System;
using System.Drawing;
using System.Reflection;

using Grasshopper.Kernel;

using XformComponents.Properties;


/// <summary>
/// Grasshopper reads these overrides to list the library, so each value appears in the host's UI
/// rather than in assembly metadata.
/// </summary>
public class CurveComponentsInfo : GH_AssemblyInfo {

    #region properties

    /// <summary>
    /// A description or summary of functionality offered by this assembly.
    /// </summary>
    public override string AssemblyDescription {
        get { return "Provides components for transformation and deformation operations"; }
    }

    /// <summary>
    /// Assembly icon. This should be a 24x24 pixel icon.
    /// </summary>
    public override Bitmap AssemblyIcon {
        // Any replacement resource should also be 24x24 pixels.
        get { return Resources.TransformComponentsLibrary; }
    }

    /// <summary>
    /// Assembly license.
    /// </summary>
    public override GH_LibraryLicense AssemblyLicense {
        get { return GH_LibraryLicense.developer; }
    }

    /// <summary>
    /// Name of this assembly. By default, this is the name of the assembly file,
    /// but as a developer you can overwrite this to be anything you please.
    /// The name is primarily used in the Global Assembly Cache and should contain no periods.
    /// </summary>
    public override string AssemblyName {
        // This is a display name with a space and no periods, so it differs from the assembly file
        // name.
        get { return "Transform Components"; }
    }
    /// <summary>
    /// Version number of assembly. This value has no bearing on the identity of the assembly.
    /// </summary>
    public override string AssemblyVersion {
        // This literal is not read from the assembly attributes, so it stays at this value until
        // edited by hand when the build version changes.
        get { return "1.0.0.0"; }
    }
    /// <summary>
    /// Author, company, or publisher name.
    /// </summary>
    public override string AuthorName {
        get { return "Northwind Design Tools"; }
    }

    /// <summary>
    /// Email, phone, and email address of the assembly author or support personnel.
    /// </summary>
    public override string AuthorContact {
        get { return "http://www.northwind-tools.example"; }
    }
    #endregion
}
