/*
 * Turns a hatch pattern file on disk into a list of Rhino model hatch patterns. SolveInstance
 * reads the one path input and stops with an error if no file exists there. It also stops with an
 * error if the file cannot be read as patterns. Otherwise every pattern read from the file goes to
 * the list output.
 */
using System;
using System.IO;
using System.Linq;
using System.Drawing;
using System.Windows.Forms;

using Grasshopper.Kernel;
using GH = Grasshopper.Kernel.GH_Convert;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Kernel.Parameters;
using Rhino.Display;
using Rhino.DocObjects;
using Grasshopper.Rhinoceros.Drafting;

namespace IOComponents.ModelAttributes.Components
{
    public class Component_ImportHatchPattern : ZuiComponent
    {

        #region Init
        /// <summary>
        /// SolveInstance looks up inputs by position through inputs[index++], so the order of this
        /// array must match the order of reads there.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_FilePath
            {
                Name = "Hatch Pattern File",
                NickName = "F",
                Description = "The path to a hatch pattern file (*.pat)",
                FileFilter = "Hatch Pattern Files (*.pat)|*.pat"

            },   ParamRelevance.Binding),
        };

        /// <summary>
        /// The output uses list access because one .pat file can define several patterns, and each
        /// becomes its own item.
        /// </summary>
        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {

            new ParamDefinition(new Param_ModelHatchPattern
            {
                Name = "Hatch Pattern",
                NickName = "P",
                Description = "The Rhino model hatch pattern.",
                Access = GH_ParamAccess.list

            },   ParamRelevance.Binding),
        };
        #endregion

        public override GH_Exposure Exposure => GH_Exposure.tertiary | GH_Exposure.obscure;
        public override Guid ComponentGuid => new Guid("{E8220404-E41F-4845-B733-DB281B49E73B}");
        protected override System.Drawing.Bitmap Icon => UIUtility.LoadSVG("ImportHatchPatterns");

        public Component_ImportHatchPattern()
            : base("Import Hatch Pattern", "Hatch", "Import Hatch Pattern", ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory)
        {

        }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var index = 0;

            // Declare input parameters.
            string filePath;
            // The success flag is ignored; when no path arrives, filePath stays null and
            // File.Exists(null) returns false, so the missing-file error below handles it.
            TryGetData(DA, inputs[index++].Param.Name, out filePath);

            // Invalid inputs?

            if (!File.Exists(filePath))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' file is missing.");
                return;
            }

            var patterns = HatchPattern.ReadFromFile(filePath, true);

            // A null result means the file exists but did not parse as a pattern file, so nothing
            // is output.
            if (patterns == null)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{filePath}' is not a valid patterns file.");
                return;
            }

            // Declare output parameters.
            index = 0;

            // The lambda converts each HatchPattern to ModelHatchPattern with an explicit cast,
            // keeping the order of the file.
            TrySetDataList(DA, outputs[index++].Param.Name, () => patterns.Select(x => (ModelHatchPattern)x));
        }
    }
}
