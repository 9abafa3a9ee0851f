/*
 * Builds or edits a Grasshopper render texture of the simple bitmap type from an optional existing
 * texture, a name and an image file path. A static constructor fills the input and output
 * definition arrays once, and SolveInstance reads inputs and writes outputs by indexing those
 * arrays in that same order. An incoming texture's attributes are renamed, converted to simple
 * bitmap content if needed and pointed at the file. The result is rebuilt as model data before its
 * texture, name and file name are sent out.
 */
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using IOComponents.Properties;
using Rhino.DocObjects;
using Rhino.Render;

namespace IOComponents.Rhinoceros.Render
{
  /// <summary>
  /// Creates a basic bitmap texture.
  /// </summary>
  public class Component_SimpleBitmapTexture : ZuiComponent
  {
    #region Menus and Toolbar Icon
    public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;

    public override System.Guid ComponentGuid => new System.Guid("{A02D6F38-A481-4B01-8626-4AAF0817DD6D}");

    protected override Bitmap Icon => Resources.RenderBasicTexture_24x24;
    #endregion

    /// <inheritdoc />
    public Component_SimpleBitmapTexture()
      : base("Simple Bitmap Texture", "Simple Bitmap Texture",
        "Create a simple bitmap texture from an image file", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
    { }

    #region Input and output
    /// <summary>
    /// Shared by every instance; SolveInstance reads entries 0, 1 and 2 as Texture, Name and File
    /// Path, so reordering this array changes which input each read gets.
    /// </summary>
    static readonly ParamDefinition[] inputs;

    protected override ParamDefinition[] Inputs => inputs;

    static readonly ParamDefinition[] outputs;

    protected override ParamDefinition[] Outputs => outputs;
    
    // The supported formats https://developer.rhino3d.com/guides/opennurbs/what-is-openfiletexture/
    // .bmp .dds .jpe .jpeg .jpg .png .tga .tif .tiff
    private static readonly HashSet<string> FileFormats = new HashSet<string>(System.StringComparer.OrdinalIgnoreCase)
    {
      ".bmp", ".jpg", ".jpeg", ".jpe", ".png", ".tif", ".tiff", ".tga", ".dds"
    };
    #endregion

    /// <summary>
    /// Runs once before the type is first used, so both arrays are filled before any Inputs or
    /// Outputs access.
    /// </summary>
    static Component_SimpleBitmapTexture()
    {
      inputs = new[]
      {
        new ParamDefinition(new Param_ModelRenderTexture
        {
          Name = "Texture",
          NickName = "T",
          Description = "Texture",
          Optional = true
        }, ParamRelevance.Binding),

        new ParamDefinition(new Param_String
        {
          Name = "Name",
          NickName = "N",
          Description = "Name",
          Optional = true
        }, ParamRelevance.Primary),

        new ParamDefinition(new Param_FilePath
        {
          Name = "File Path",
          NickName = "F",
          Description = "File Path",
          FileFilter = "All supported formats |*.bmp;*.jpg;*.jpeg;*.png;*.tif;*.tiff;*.tga;*.dds" +
                       "|Windows Bitmap (*.bmp)|*.bmp" +
                       "|JPEG - JFIF Compliant (*.jpg,*.jpeg)|*.jpg;*.jpeg" +
                       "|Portable Network Graphics (*.png)|*.png" +
                       "|Tagged Image File Format (*.tif,*.tiff)|*.tif;*.tiff" +
                       "|Truevision Targa (*.tga)|*.tga" +
                       "|DDS files (*.dds)|*.dds" +
                       "|All files (*.*)|*.*",
          Optional = true
        }, ParamRelevance.Primary)
      };
      outputs = new[]
      {
        new ParamDefinition(new Param_ModelRenderTexture
        {
          Name = "Texture",
          NickName = "T",
          Description = "Texture"
        }, ParamRelevance.Binding),

        new ParamDefinition(new Param_String
        {
          Name = "Name",
          NickName = "N",
          Description = "Name",
        }, ParamRelevance.Primary),
        
        new ParamDefinition(new Param_String
        {
          Name = "File Path",
          NickName = "F",
          Description = "File Path",
        }, ParamRelevance.Primary)
      };
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      var paramIndex = 0;
      // When the Texture read fails, the solve ends here with no outputs set; the two reads below
      // may leave their values null.
      if (!TryGetData(DA, inputs[paramIndex++].Param.Name, out ModelRenderTexture texture))
        return;

      TryGetData(DA, inputs[paramIndex++].Param.Name, out string inputName);
      TryGetData(DA, inputs[paramIndex++].Param.Name, out string path);

      // True when either an existing texture or a name came in.
      bool valid = texture != null || inputName != null;

      if (Params.Input.Count > 1)
      {
        // With no texture and no name the bracketed test is always true, so this warning stops the
        // solve exactly when the path is null as well.
        if (!valid &&  (string.IsNullOrEmpty(inputName) || Params.Input.Sum(x => x.VolatileDataCount) > 0) && path == null) // Or create a new texture
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, 
            "Assign a 'Name' or 'File Path' to create a new texture, or use the 'Texture' input to modify an existing one.");
          return;
        }

        if (inputName != null && !ModelComponent.IsValidComponentName(inputName))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{inputName}' is not a valid texture name.");
          return;
        }
      }

      if (AnyHasValue(inputName, path))
      {
        // Starts from the incoming texture's attributes when there is one, otherwise from empty
        // attributes, so settings of an existing texture that are not edited below carry through.
        var attribs = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();

        if (inputName != null)
          attribs.Name = inputName;

        // A missing render texture is created as a simple bitmap; one of another type is replaced
        // by a new simple bitmap that first takes data from it through MatchData.
        if (attribs.RenderTexture == null)
          attribs.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.SimpleBitmapTextureType) as RenderTexture;
        else if (attribs.RenderTexture.TypeId != ContentUuids.SimpleBitmapTextureType)
        {
          var newTexture = RenderContentType.NewContentFromTypeId(ContentUuids.SimpleBitmapTextureType) as RenderTexture;
          newTexture.MatchData(attribs.RenderTexture);
          attribs.RenderTexture = newTexture;
        }

        if (path != null)
        {
          // The set compares ignoring case, so 'wood.JPG' passes as '.jpg'; a path with no
          // extension or any other extension ends the solve with an error and no outputs.
          if (!FileFormats.Contains(Path.GetExtension(path)))
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{path}' is not the correct format.");
            return;
          }

          // A missing file only warns; the file name is still stored on the texture.
          if (!File.Exists(path))
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{path}' does not exist.");

          attribs.RenderTexture.Filename = path;

          // Falls back to the file stem when neither the incoming texture nor the Name input gave
          // a name, e.g. 'C:\maps\wood.jpg' names the texture 'wood'.
          if (string.IsNullOrEmpty(attribs.Name))
            attribs.Name = Path.GetFileNameWithoutExtension(path);
        }

        // Rebuilds model data from the edited attributes; without this the outputs would carry the
        // texture as it came in.
        texture = attribs.ToModelData() as ModelRenderTexture;
      }

      if (texture != null)
      {
        var paramIndex2 = 0;
        // Outputs are written in the order of the outputs array, and the File Path output reads
        // the file name back from the texture's render content rather than from the input.
        TrySetData(DA, outputs[paramIndex2++].Param.Name, () => texture);
        TrySetData(DA, outputs[paramIndex2++].Param.Name, () => texture.Name);
        TrySetData(DA, outputs[paramIndex2++].Param.Name, () => (texture.Attribs as ModelRenderTexture.Attributes).RenderTexture.Filename);
      }
    }
  }
}
