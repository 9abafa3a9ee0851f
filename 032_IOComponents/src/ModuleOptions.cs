using System;
using System.Globalization;
using System.IO;

using Grasshopper.Kernel;

namespace IOComponents
{
  /// <summary>
  /// Where the components of this library appear in the ribbon, and settings they share.
  /// </summary>
  public static class ModuleOptions
  {
    /// <summary>
    /// Items given this exposure are hidden.
    /// </summary>
    public const GH_Exposure WipExposure = GH_Exposure.hidden;
    public const string ParamsCategory = "Params";
    public const string ComponentsCategory = "Rhino";
    public const string ContentSubcategory = "Content";
    public const string DraftingSubcategory = "Drafting";
    public const string AnnotationsSubcategory = "Drafting";
    public const string ModelSubcategory = "Model";
    public const string RenderSubcategory = "Render";
    /// <summary>
    /// Scene, Materials and Render share "Render", and the object attribute constants share
    /// "Objects". Changing one constant moves only the items that use it.
    /// </summary>
    public const string SceneSubcategory = "Render";
    public const string MaterialsSubcategory = "Render";
    public const string ViewportsSubcategory = "Viewports";
    public const string ObjectsSubcategory = "Objects";
    public const string ObjectDisplayAttributes = "Objects";
    public const string ObjectDraftingAttributes = "Objects";
    public const string ObjectRenderAttributes = "Objects";
    public const string ObjectVisibilityAttributes = "Objects";
    /// <summary>
    /// The older names of the object attribute constants.
    /// </summary>
    public const string DisplayAttributes = ObjectDisplayAttributes;
    public const string DraftingAttributes = ObjectDraftingAttributes;
    public const string RenderAttributes = ObjectRenderAttributes;
    public const string VisibilityAttributes = ObjectVisibilityAttributes;

    /// <summary>
    /// The current user's support folder for the language of the user interface, where the
    /// host keeps its localized support files (render content libraries and the like).
    /// </summary>
    public static string RoamingSupportLocalizationFolder => Path.Combine
    (
      Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
      "Host", Rhino.RhinoApp.ExeVersion + ".0", "Localization", CultureInfo.CurrentUICulture.Name
    );

    /// <summary>
    /// False, with a message naming the value, when <paramref name="value"/> is not a finite
    /// number. A missing value passes.
    /// </summary>
    public static bool CheckNumber(double? value, string name, out string error)
    {
      error = null;
      if (value is double v && (double.IsNaN(v) || double.IsInfinity(v)))
      {
        error = $"{name} is not a valid number.";
        return false;
      }
      return true;
    }
  }
}
