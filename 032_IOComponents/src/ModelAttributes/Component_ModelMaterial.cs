/*
 * Builds or edits a Rhino model material from an optional existing material, a name and a display
 * shader, then splits the result into material, name and shader outputs. SolveInstance reads the
 * inputs by position in the order of the static inputs array. It copies the incoming material into
 * an attributes object, overrides any fields that were supplied, and rebuilds the material from
 * those attributes. It then writes the outputs by position in the order of the outputs array.
 */
using System;
using System.Linq;

using Rhino.DocObjects;
using Rhino.Render;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Parameters;

using Param_Material = Grasshopper.Kernel.Parameters.Param_OGLShader;
using Param_ModelMaterial = Grasshopper.Rhinoceros.Render.Params.Param_ModelRenderMaterial;
using Param_String = Grasshopper.Kernel.Parameters.Param_String;
using GH_ModelMaterial = Grasshopper.Rhinoceros.Render.GH_ModelRenderMaterial;

namespace IOComponents.ModelAttributes
{
    public class Component_ModelMaterial : ZuiComponent
    {
        #region static

        /// <summary>
        /// SolveInstance reads these by position with a running index, so their order must match
        /// the order of the TryGetData calls. The first entry is marked as the binding parameter.
        /// </summary>
        static ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelMaterial() { Name = "Material", NickName = "M", Description = "The Rhino model material", Optional = true }, relevance: ParamRelevance.Binding),
            new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = "The name of the material", Optional = true }),
            new ParamDefinition(new Param_Material() { Name = "Shader", NickName = "S", Description = "The display material (ie. shader)", Optional = true })
        };

        /// <summary>
        /// Written by position in the same way, so entries must stay in the order of the TrySetData
        /// calls below.
        /// </summary>
        static ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelMaterial() { Name = "Material", NickName = "M", Description = "The Rhino model material." }, relevance: ParamRelevance.Binding),
            new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = "The name of the material" }),
            new ParamDefinition(new Param_Material() { Name = "Shader", NickName = "S", Description = "The display material (ie. shader)" })
        };

        #endregion

        public override GH_Exposure Exposure => GH_Exposure.primary;
        public override Guid ComponentGuid => new Guid("{7062df7c-7f0e-484b-9354-902a8762499a}");
        protected override System.Drawing.Bitmap Icon => UIUtility.LoadSVG("MaterialAttribute");
        public Component_ModelMaterial() : base("Model Material", "Material", "Model Material", ModuleOptions.ComponentsCategory, "Render") { }
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Prepare
            int _i = 0;

            // Inputs
            if (!TryGetData<GH_ModelMaterial>(DA, inputs[_i++].Param.Name, out var _material)) return;
            // A failed read of Material or Name stops the solve before any output is set, while a
            // missing Shader is tolerated.
            if (!TryGetData<string>(DA, inputs[_i++].Param.Name, out var _name)) return;
            TryGetData<GH_Material>(DA, inputs[_i++].Param.Name, out var _shader);

            // A material can come from an existing one or be created from a name alone; a shader
            // by itself is not enough, and this flag later blanks the Material output.
            bool valid = _material is object || _name is object;

            // Process
            if (Params.Input.Count > 1)
            {
                // Processing is not stopped here: with no material and no name, default attributes
                // are still built, and the Name and Shader outputs still read from that new
                // material.
                if (!valid) // Fail to collect sufficient data
                {
                    // The remark appears only once something is wired into any input, so an
                    // untouched component stays quiet.
                    if (Params.Input.Sum(x => x.SourceCount) > 0)
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Assign a text to 'Name' input in order to create a new material.");
                }
                if (_name is object && !ModelComponent.IsValidComponentName(_name))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{_name}' is not a valid material name.");
                    return;
                }

                // Starting from the incoming material's attributes keeps every field that is not
                // overridden below; without an input, the fields start from a fresh attributes
                // object.
                var attributes = _material?.ToAttributes() ?? new GH_ModelMaterial.Attributes();

                if (_name is object)
                    attributes.Name = _name;

                if (_shader is object)
                {
                    // Notes, tags and the render material are all taken from this single guess,
                    // which stays alive so the material built below can use it.
                    RenderMaterial renderMaterial = _shader.MaterialBestGuess();
                    attributes.Notes = renderMaterial.Notes;
                    attributes.Tags = renderMaterial.Tags;
                    attributes.RenderMaterial = renderMaterial;
                }

                _material = attributes.ToGoo() as GH_ModelMaterial;
            }

            // Outputs
            _i = 0;
            TrySetData(DA, outputs[_i++].Param.Name, () => valid ? _material : null);
            TrySetData(DA, outputs[_i++].Param.Name, () => _material?.Name);
            TrySetData(DA, outputs[_i++].Param.Name, () => (GH_Material)_material);
        }
    }
}
