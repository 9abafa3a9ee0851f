/*
 * Loads Rhino render content from a file path and outputs it as a model render texture. A path
 * that is not fully qualified is joined to the "Render Content" folder under the roaming support
 * localization folder. A missing file ends the solve with an error. When the loaded texture has no
 * name, it is named after the file. If the file also decodes as an image, it gets a box projection
 * and a physical size worked out from its pixels, its resolution and the document's model units.
 */
using System;
using System.IO;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;

using Rhino.Render;

namespace IOComponents.Rhinoceros.Render
{
  public class Component_ImportTexture : ZuiComponent
  {
    #region Inputs/Outputs

    /// <summary>
    /// The single input is a file path. FileFilter alternates description and pattern pieces
    /// separated by '|', and its first entry groups every listed extension.
    /// </summary>
    private static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_FilePath() { Name = "File Path", NickName = "F", Description = "The path to a Rhino texture file." + Environment.NewLine +
        @"Relative paths are solved using Rhino support folder." +
        "",
          FileFilter = "All supported formats |" +
            "*.rtex;" + "*.rcolor;" + "*.bmp;" + "*.jpg;*.jpeg;" + "*.png;" + "*.tif;*.tiff;" + "*.tga;" + "*.hdr;" + "*.exr|" + "" +
            "Rhino texture files (*.rtex)|" +
            "*.rtex|" +
            "Rhino color files (*.rcolor)|" +
            "*.rcolor|" +
            "Windows Bitmap (*.bmp)|" +
            "*.bmp|" +
            "JPEG - JFIF Compliant (*.jpg,*.jpeg)|" +
            "*.jpg;*.jpeg|" +
            "Portable Network Graphics (*.png)|" +
            "*.png|" +
            "Tagged Image File Format (*.tif,*.tiff)|" +
            "*.tif;*.tiff|" +
            "Truevision Targa (*.tga)|" +
            "*.tga|" +
            "HDRi files (*.hdr)|" +
            "*.hdr|" +
            "OpenEXR files (*.exr)|" +
            "*.exr|" +
            @"All files (*.*)|" +
            "*.*" +
          "",
        }),
    };

    private static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(new Param_ModelRenderTexture()
      {
        Name = "Texture",
        NickName = "T",
        Description = "The Rhino model texture.",
      }),
    };

    public override GH_Exposure Exposure => GH_Exposure.tertiary | GH_Exposure.obscure;
    public override Guid ComponentGuid => new Guid("FA9D5393-AE6F-4CDE-B131-045F036CDA7D");

    protected override System.Drawing.Bitmap Icon => Properties.Resources.ImportRenderTexture_24x24;

    #endregion Inputs/Outputs

    public Component_ImportTexture() : base("Import Texture", "I-Texture", "Import Texture", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory) { }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    #region SolveInstance

    /// <summary>
    /// This path is rebuilt on each access. SolveInstance uses it as the base for relative paths.
    /// </summary>
    private static string SupportFolder => Path.Combine(ModuleOptions.RoamingSupportLocalizationFolder, "Render Content");

    /// <summary>
    /// Loads the image, or returns null when the platform decoder cannot read its format.
    /// </summary>
    internal static System.Drawing.Image TryLoadImage(string path)
    {
      // Only OutOfMemoryException, which Image.FromFile raises for data it cannot decode, becomes
      // null. Any other exception reaches the caller, which owns the returned image and must
      // dispose it.
      try { return System.Drawing.Image.FromFile(path); }
      catch (OutOfMemoryException) { return null; }
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int i = 0;

      // 0. Get data

      if (!TryGetData(DA, inputs[i++].Param.Name, out string filePath) || filePath is null)
        return;

      // A relative input such as "wood.rtex" becomes SupportFolder joined with "wood.rtex". The
      // resolved path is shown as a blank-level message so the user sees which file was used.
      if (!GH_FilePathUtils.IsFullyQualifiedPath(filePath))
      {
        filePath = Path.Combine(SupportFolder, filePath); AddRuntimeMessage(GH_RuntimeMessageLevel.Blank, $"Using '{filePath}'");
      }
      
      // The existence check runs after resolution, so the error names the path that was actually
      // looked up.
      if (!File.Exists(filePath))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' file is missing.");
        return;
      }

      // 1. Process data

      if (RenderContent.LoadFromFile(filePath) is RenderTexture texture)
      {
        // custom texture logic -----------------------------------------------

        // if name is empty, use the file name
        if (string.IsNullOrEmpty(texture.Name))
        {
          // For "oak.jpg" the name becomes "oak". The size guess below runs only in this unnamed
          // case.
          texture.Name = Path.GetFileNameWithoutExtension(filePath);

          // guess the texture's physical size based on it's dimensions and the model's units
          using (var bitmap = TryLoadImage(filePath))
          {
            // This is null when the image decoder rejects the file, and then only the name is set.
            if (bitmap is object)
            {
              // let Rhino know we're scalling the physical size
              texture.Fields.Set("rdk-texture-projection-mode", (int)TextureProjectionMode.WcsBox);

              // unitsChange is meters per inch divided by meters per model unit, so in a
              // millimetre model it is 0.0254 / 0.001 = 25.4. Width over horizontal resolution
              // gives inches, so a 960-pixel image at 96 DPI is 10 in and is stored as 254, with z
              // left at 0.
              var contentUnits = new ModelUnitSystem(Rhino.DocObjects.ActiveSpace.ModelSpace, OnPingDocument().RhinoDocument); var unitsChange = ModelUnitSystem.Value.Inches.MetersPerUnit / contentUnits.MetersPerUnit; // convert from inches to model units

              // set physical size: horizontal            vertical
              texture.Fields.Set("rdk-texture-size", new Rhino.Geometry.Vector3d(
                x: ((double)bitmap.Width / bitmap.HorizontalResolution) * unitsChange,
                y: ((double)bitmap.Height / bitmap.VerticalResolution) * unitsChange,
                z: 0d));
            }
          }
        }

        // ---------------------------------------------------------------------

        int o = 0;

        DA.SetData(outputs[o++].Param.Name, new ModelRenderTexture(texture));
      }
      else
      {
        // This branch is reached when loading yields no content, or content that is not a
        // RenderTexture.
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' is not a valid render texture file.");
      }
    }

    #endregion SolveInstance
  }
}
