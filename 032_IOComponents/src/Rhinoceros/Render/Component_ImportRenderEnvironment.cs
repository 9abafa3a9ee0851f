/*
 * Loads a render environment from a .renv file and outputs it as a model environment. A relative
 * path is resolved against the "Render Content" folder under the roaming support location before
 * the file is checked. A missing file, or content that is not an environment, raises an error
 * instead of producing output.
 */
#region Usings

using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;

using Rhino;
using Rhino.Render;
using Rhino.DocObjects;

using Grasshopper.Rhinoceros.Render.Params;
using System.IO;
using Grasshopper.Rhinoceros.Render;
using GH_IO.Serialization;
using Grasshopper;

#endregion

namespace IOComponents.Rhinoceros.Render
{
    public class Component_ImportRenderEnvironment : ZuiComponent
    {

        #region PARAMS

        /// <summary>
        /// A single file-path input. The filter limits the browse dialog to .renv files, but any
        /// path reaching SolveInstance is still checked below.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
           new ParamDefinition
           (
                new Param_FilePath()
                {
                    Name = "File Path",
                    NickName = "F",
                    Description = "The path to a rhino environment file (*.renv)" + System.Environment.NewLine +
                                "Relative paths are solved using Rhino support folder.",
                    FileFilter = $"Rhino Render Environment (*.renv)|*.renv"
                }
            )
        };

        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelRenderEnvironment()  { Name = "Environment", NickName = "E", Description = $"The Rhino model environment." })
        };

        #endregion PARAMS

        #region COMPONENT

        public override GH_Exposure Exposure => GH_Exposure.tertiary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{EFE1CFE1-A7D1-4AD5-BDC7-9532F5EDB0F5}");

        protected override System.Drawing.Bitmap Icon => Properties.Resources.ImportRenderEnvironment_24x24;

        #endregion COMPONENT

        public Component_ImportRenderEnvironment() : base("Import Model Environment", "I-Environment", $"Import Model Environment", ModuleOptions.ComponentsCategory, ModuleOptions.SceneSubcategory)
        {
        }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Base folder for relative paths: the roaming support localization folder joined with
        /// "Render Content".
        /// </summary>
        static String SupportFolder => Path.Combine(ModuleOptions.RoamingSupportLocalizationFolder, "Render Content");

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int inputIndex = 0;

            // Get
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out string path) || path == null)
                return;

            // A path that is not fully qualified is joined to SupportFolder. For example,
            // "Studio.renv" becomes the Render Content folder plus "Studio.renv", and GetFullPath
            // resolves any ".." segments. The remark shows the user which file was actually used.
            if (!GH_FilePathUtils.TryGetFullyQualifiedPath(ref path))
            {
                path = Path.GetFullPath(Path.Combine(SupportFolder, path));
                AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, $"Using '{path}'");
            }

            if (!File.Exists(path))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{path}' file is missing.");
                return;
            }

            // The "as" cast gives null when the loaded content is not a RenderEnvironment, which
            // sends control to the error branch below.
            var renderEnvironment = RenderContent.LoadFromFile(path) as RenderEnvironment;

            // Set
            if (renderEnvironment != null)
            {
                int outputIndex = 0;
                // Wraps the loaded render environment in the model type that the Environment
                // output parameter carries.
                DA.SetData(outputs[outputIndex++].Param.Name, new ModelRenderEnvironment(renderEnvironment));
            }
            else
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{path}' is not a valid render environment file.");
            }
        }
    }
}
