/*
 * Passes Rhino model content through and exposes its Id, its full path name and its details text
 * split into a list of lines. Nothing is output when the input cannot be read or arrives null.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Params;
using System;
using System.Linq;

namespace IOComponents.ModelAttributes
{
    public class Component_ContentDetails : ZuiComponent
    {
        #region Parameters

        /// <summary>
        /// A single required input that is read positionally in SolveInstance.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(
            new Param_ModelContent()
            {
                Name = "Content",
                NickName = "C",
                Description = "The Rhino model content"
            },
            ParamRelevance.Binding
            )
        };

        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(
            new Param_ModelContent()
            {
                Name = "Content",
                NickName = "C",
                Description = "The Rhino model content"
            },
            ParamRelevance.Binding
            ),

            new ParamDefinition(
            new Param_Guid()
            {
                Name = "Id",
                NickName = "Id",
                Description = "The Rhino content Id"
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(
            new Param_String()
            {
                Name = "Path",
                NickName = "P",
                Description = "The content full path name\r\nUsing \"Parent Root::Parent Name::Content Name\" schema"
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(
            new Param_String()
            {
                Name = "Attributes",
                NickName = "A",
                Description = "The content attributes",
                Access = GH_ParamAccess.list
            },
            ParamRelevance.Primary
            ),
        };

        #endregion

        #region Properties

        public override GH_Exposure Exposure => GH_Exposure.secondary;
        public override Guid ComponentGuid => new Guid("{ed9fbfde-1a0d-4469-a03f-feb54ac3e5cf}");
        protected override System.Drawing.Bitmap Icon => Properties.Resources.ReferenceDetails_24x24;

        #endregion

        public Component_ContentDetails()
          : base("Content Details", "Details", "Retrieve some details about Rhino content elements.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
        { }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int autoI = 0;
            // Inputs
            if (!TryGetData<GH_ModelContent>(DA, inputs[autoI++]?.Name, out var content))
                return;

            // A successful read can still yield null content, and every output below dereferences
            // it, so the solve stops here.
            if (content is null) return;

            // Outputs
            int autoO = 0;
            TrySetData(DA, outputs[autoO++]?.Name, () => content);
            TrySetData(DA, outputs[autoO++]?.Name, () => content.Id);
            TrySetData(DA, outputs[autoO++]?.Name, () => content.FullName);
            // The details text is split on the platform newline with empty entries kept, then each
            // line is trimmed. For example, "Kind: Layer" followed by a newline and "  Id: x"
            // gives the two items "Kind: Layer" and "Id: x".
            TrySetDataList(DA, outputs[autoO++]?.Name, () => content.ToDetails().Split(new[] { Environment.NewLine }, StringSplitOptions.None).Select(x => x.Trim()));
        }
    }
}
