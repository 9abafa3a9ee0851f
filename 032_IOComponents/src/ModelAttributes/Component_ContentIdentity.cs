/*
 * Reads or rewrites the identity of Rhino model content: its parent path, name, notes and tags.
 * When the component has more inputs than the Content parameter alone, the parent and name are
 * first validated against Rhino component-name rules. The content's attributes are then
 * overwritten only where an input is given, and new content is cast from them. The outputs report
 * the resulting parent, name, notes and tags, with the tags stored as a single ';'-joined string
 * and split back into a list.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using My.Resources;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Params;
using Rhino.DocObjects;
using System;
using System.Linq;

namespace IOComponents.ModelAttributes
{
    public class Component_ContentIdentity : ZuiComponent
    {
        #region Parameters

        /// <summary>
        /// These entries are read by position in SolveInstance, so their order must match the
        /// sequence of reads there.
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
            ),

            new ParamDefinition(
            new Param_String()
            {
                Name = "Parent",
                NickName = "P",
                Description = "Content parent path.\r\nTo nest it, use the following schema:\r\n\"Parent Root::Parent Name\"Else use an empty string.\r\n",
                Optional = true
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(
            new Param_String()
            {
                Name = "Name",
                NickName = "N",
                Description = "The content name",
                Optional = true
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(
            new Param_String()
            {
                Name = "Notes",
                NickName = "Nt",
                Description = "The content description",
                Optional = true
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(
            new Param_String()
            {
                Name = "Tags",
                NickName = "T",
                Description = "The content tags",
                Optional = true,
                Access = GH_ParamAccess.list
            },
            ParamRelevance.Secondary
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
            new Param_String()
            {
                Name = "Parent",
                NickName = "P",
                Description = "Content parent path.\r\nIf nested, it will follow the schema:\r\n\"Parent Root::Parent Name\"Else will be an empty string.\r\n",
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(
            new Param_String()
            {
                Name = "Name",
                NickName = "N",
                Description = "The content name",
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(
            new Param_String()
            {
                Name = "Notes",
                NickName = "Nt",
                Description = "The content description",
            },
            ParamRelevance.Primary
            ),

            new ParamDefinition(
            new Param_String()
            {
                Name = "Tags",
                NickName = "T",
                Description = "The content tags",
                Access = GH_ParamAccess.list
            },
            ParamRelevance.Secondary
            )
        };

        #endregion

        #region Properties

        public override GH_Exposure Exposure => GH_Exposure.secondary;
        public override Guid ComponentGuid => new Guid("{F03F9435-810E-4AFA-8A9B-ED4132554730}");
        protected override System.Drawing.Bitmap Icon => Properties.Resources.ContentInformation_24x24;

        #endregion

        public Component_ContentIdentity()
          : base("Content Information", "Information", "Get or set some information about Rhino content elements.", ModuleOptions.ComponentsCategory, ModuleOptions.ContentSubcategory)
        { }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int autoI = 0;
            // Inputs
            if (!TryGetData<ModelContent>(DA, inputs[autoI++]?.Name, out var content)) return;
            // Each read is checked, so a failed read on any input, optional ones included, ends
            // the solve before anything is output.
            if (!TryGetData<string>(DA, inputs[autoI++]?.Name, out var parent)) return;
            if (!TryGetData<string>(DA, inputs[autoI++]?.Name, out var name)) return;
            if (!TryGetData<string>(DA, inputs[autoI++]?.Name, out var notes)) return;
            if (!TryGetDataList<string>(DA, inputs[autoI++]?.Name, out var tags)) return;

            // With only the Content parameter present, no editing happens and the content passes
            // straight through to the outputs.
            if (Params.Input.Count > 1)
            {
                if (parent is object)
                {
                    // Each segment between separators must be a valid component name. Empty
                    // segments are dropped first, so an empty string passes and leaves the content
                    // unnested.
                    if (parent.Split(new[] { ModelContentName.Separator }, StringSplitOptions.RemoveEmptyEntries)
                          .Any(x => !ModelComponent.IsValidComponentName(x)))
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{parent}' is not a valid parent path.");
                        return;
                    }
                }

                if (name is object)
                {
                    // A name must be valid on its own and must yield exactly one segment after
                    // splitting. A name containing the separator yields two or more segments and
                    // is rejected.
                    var splits = name.Split(new[] { ModelContentName.Separator }, StringSplitOptions.RemoveEmptyEntries);
                    if (!ModelComponent.IsValidComponentName(name) || splits.Length != 1)
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid content name.");
                        return;
                    }
                }

                // Each field below is overwritten only when its input is non-null, so unconnected
                // inputs keep the values already in the content.
                var attr = content?.ToAttributes();

                if (parent is object)
                    attr.Parent = parent;

                if (name is object)
                    attr.Name = name;

                if (notes is object)
                    attr.Notes = notes;

                // A list such as ["a", "b"] is stored as "a;b".
                if (tags is object)
                    attr.Tags = string.Join(";", tags);

                // Casting the edited attributes produces the content that all outputs report, so
                // edits are visible in the outputs.
                content = ModelContent.Cast(attr);
            }

            // Outputs
            int autoO = 0;
            TrySetData(DA, outputs[autoO++]?.Name, () => content);
            TrySetData(DA, outputs[autoO++]?.Name, () => content?.Parent.ToString());
            TrySetData(DA, outputs[autoO++]?.Name, () => content?.Name.ToString());
            TrySetData(DA, outputs[autoO++]?.Name, () => content?.Notes);
            // Splitting on ';' with empty entries removed reverses the join, so "a;b" gives ["a",
            // "b"]. A tag that itself contains ';' comes back as several tags.
            TrySetDataList(DA, outputs[autoO++]?.Name, () => ((string)content.Tags)?.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries));
        }
    }
}
