/*
 * Loads a render content file and emits it as a model render material. A path that isn't fully
 * qualified is resolved against the 'Render Content' folder under the roaming support localization
 * folder and must exist before loading. A loaded material is wrapped directly. A loaded texture
 * becomes the 'bitmap-texture' child of a new picture material. An unnamed texture takes the file
 * name and, when an image can be loaded from the file, gets a world box projection sized from the
 * image's pixel size and resolution. Any other loaded content is disposed and reported as an
 * error.
 */
using System;
using System.IO;
using System.Linq;
using System.Drawing;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Render.Params;

using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Render;

using Grasshopper.Rhinoceros.Render;

namespace IOComponents.Rhinoceros.Render
{
    public class Component_ImportRenderMaterial : ZuiComponent
    {
        /// <summary>
        /// The FileFilter only sets what the file dialog offers; RenderContent.LoadFromFile decides
        /// what actually loads, and the switch below handles anything it returns.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(
                new Param_FilePath()
                {
                    Name = "File Path",
                    NickName = "F",
                    Description = "The path to a rhino material file (*.rmtl)" + Environment.NewLine + "Relative paths are solved using Rhino support folder.",
                    FileFilter =
                        "All supported formats |*.rmtl;*.rtex;*.rcolor;*.bmp;*.jpg;*.jpeg;*.png;*.tif;*.tiff;*.tga;*.hdr;*.exr" +
                        "|Rhino Render Material (*.rmtl)|*.rmtl" +
                        "|Rhino texture files (*.rtex)|*.rtex" +
                        "|Rhino color files (*.rcolor)|*.rcolor" +
                        "|Windows Bitmap (*.bmp)|*.bmp" +
                        "|JPEG - JFIF Compliant (*.jpg,*.jpeg)|*.jpg;*.jpeg" +
                        "|Portable Network Graphics (*.png)|*.png" +
                        "|Tagged Image File Format (*.tif,*.tiff)|*.tif;*.tiff" +
                        "|Truevision Targa (*.tga)|*.tga" +
                        "|HDRi files (*.hdr)|*.hdr" +
                        "|OpenEXR files (*.exr)|*.exr" +
                        "|All files (*.*)|*.*",
                }
            )
        };

        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(
                new Param_ModelRenderMaterial()
                {
                    Name = "Material",
                    NickName = "M",
                    Description = "The Rhino model material.",
                }
            )
        };

        public override GH_Exposure Exposure => GH_Exposure.primary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{722DD73F-2B6A-494E-B361-1118BF63B9E2}");

        protected override Bitmap Icon => Properties.Resources.ImportRenderMaterial_24x24;

        public Component_ImportRenderMaterial() : base("Import Material", "I-Material", "Import a material from a file (*.rmtl)", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
        { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int index = 0;
            // With no path, or a null one, the solve ends with no output and no message.
            if (!TryGetData(DA, inputs[index++].Param.Name, out string filePath) || filePath is null)
                return;

            // Solve relative paths using Rhino support folder.
            if (!GH_FilePathUtils.TryGetFullyQualifiedPath(ref filePath))
            {
                // For example, 'Glass.rmtl' becomes Glass.rmtl inside SupportFolder. The resolved
                // path is shown as a blank-level message so the user sees which file was used.
                filePath = Path.GetFullPath(Path.Combine(SupportFolder, filePath));
                AddRuntimeMessage(GH_RuntimeMessageLevel.Blank, $"Using '{filePath}'");
            }

            if (!File.Exists(filePath))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' file is missing.");
                return;
            }

            // The loaded object's runtime type picks the branch: material, texture, other content
            // or null.
            var obj = RenderContent.LoadFromFile(filePath);
            switch (obj)
            {
                case RenderMaterial material:
                    {
                        int outdex = 0;
                        DA.SetData(outputs[outdex++].Param.Name, new ModelRenderMaterial(material));
                    }
                    break;
                case RenderTexture texture:
                    // A picture material hosts the texture so that the single Material output can
                    // carry texture files too.
                    var pictureMaterial = RenderContentType.NewContentFromTypeId(ContentUuids.PictureMaterialType) as RenderMaterial;
                    // Naming and sizing happen only for an unnamed texture, so a texture that
                    // already has a name keeps its projection and size fields untouched.
                    if (string.IsNullOrEmpty(texture.Name))
                    {
                        texture.Name = Path.GetFileNameWithoutExtension(filePath);
                        // The image is disposed after sizing. When no image is returned, the
                        // texture is named but left unsized.
                        using (var image = Component_ImportTexture.TryLoadImage(filePath))
                            if (image != null)
                            {
                                texture.Fields.Set("rdk-texture-projection-mode", (int)TextureProjectionMode.WcsBox);
                                var inchScale = RhinoMath.UnitScale(UnitSystem.Inches, UnitSystem.Meters);
                                // Pixels divided by pixels-per-inch give inches, and inchScale
                                // converts inches to metres. For example, 1200 px at 300 dpi is 4
                                // in, which is 0.1016 m.
                                var xSize = image.Width / image.HorizontalResolution * inchScale;
                                var ySize = image.Height / image.VerticalResolution * inchScale;

                                // The box projection gets the image's width and height with zero
                                // depth.
                                texture.Fields.Set("rdk-texture-size", new Vector3d(xSize, ySize, 0.0));
                            }
                    }

                    pictureMaterial.Name = texture.Name;
                    // The texture goes into the picture material's 'bitmap-texture' child slot,
                    // and the material takes the texture's name from the line above.
                    pictureMaterial.SetChild(texture, "bitmap-texture");

                    {
                        int outdex = 0;
                        DA.SetData(outputs[outdex++].Param.Name, new ModelRenderMaterial(pictureMaterial));
                    }

                    break;
                default:
                    // Content that is neither a material nor a texture is not passed on, so it is
                    // disposed here.
                    if (obj != null)
                        obj.Dispose();
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' is not a valid render material file.");
                    break;
                // C# matches 'case null' wherever default sits in the switch, so a failed load
                // ends here.
                case null:
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' is not a valid render material file.");
                    break;
            }
        }

        /// <summary>
        /// The base folder that relative input paths are resolved against.
        /// </summary>
        static string SupportFolder => Path.Combine(ModuleOptions.RoamingSupportLocalizationFolder, "Render Content");
    }
}
