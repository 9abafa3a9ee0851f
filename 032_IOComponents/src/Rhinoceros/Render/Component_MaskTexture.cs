/*
 * Builds a mask render texture from an optional source texture, a name and a mask channel, and
 * outputs the texture, its name and its channel. SolveInstance reads the three inputs in order and
 * stops when more than one input is shown but neither a texture nor a name is given, or when the
 * name is not a valid component name. Otherwise it creates fresh mask-type content, attaches the
 * source as a child, writes the channel string and wraps the result as model data.
 * VariableParameterMaintenance keeps the channel input's named values in step with MaskType.
 * GetMaskType turns the stored channel string back into that enum for the output.
 */
using System;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino.DocObjects;
using Rhino.Render;
using Param_Texture = Grasshopper.Rhinoceros.Render.Params.Param_ModelRenderTexture;

namespace IOComponents.Rhinoceros.Render
{
    public class Component_MaskTexture : ZuiComponent
    {
        /// <summary>
        /// SolveInstance reads these by position with a running index, so Texture, Name and Mask
        /// Type must stay in this order; the description lists each code taken from the enum, from
        /// 0) Luminance to 4) Alpha.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_Texture {Name="Texture", NickName="T", Description="Source texture", Optional=true }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String { Name="Name", NickName="N", Description="Name", Optional=true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer { Name="Mask Type", NickName="Mt",
                Description = $"Mask Type: \r\n{(int)MaskType.Luminance:D}) Luminance\r\n{(int)MaskType.Red:D}) Red\r\n{(int)MaskType.Green:D}) Green\r\n{(int)MaskType.Blue:D}) Blue\r\n{(int)MaskType.Alpha:D}) Alpha",
                Optional=true }, ParamRelevance.Primary)
        };

        /// <summary>
        /// SolveInstance writes these by position, so their order must match its three TrySetData
        /// calls.
        /// </summary>
        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_Texture { Name="Texture", NickName="T", Description="Masked texture" }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String { Name="Name", NickName="N", Description="Name" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer { Name="Mask Type", NickName="Mt",
                Description = $"Mask Type: \r\n{(int)MaskType.Luminance:D}) Luminance\r\n{(int)MaskType.Red:D}) Red\r\n{(int)MaskType.Green:D}) Green\r\n{(int)MaskType.Blue:D}) Blue\r\n{(int)MaskType.Alpha:D}) Alpha"
            }, ParamRelevance.Primary),
        };

        /// <summary>
        /// Puts the component in the seventh ribbon section and marks it obscure.
        /// </summary>
        public override GH_Exposure Exposure => Grasshopper.Kernel.GH_Exposure.septenary | Grasshopper.Kernel.GH_Exposure.obscure;

        /// <summary>
        /// Saved definitions find the component by this id, so it must not change.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{ea823004-27f3-4733-9143-64e5a7633dc7}");

        protected override System.Drawing.Bitmap Icon => Properties.Resources.RenderMaskTexture_24x24;

        public Component_MaskTexture() : base("Mask Texture", "Mask Texture", "Create a mask texture", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory) { }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Runs when the parameter layout changes and rebuilds the Mask Type input's named values,
        /// so a channel can be picked by name instead of by number.
        /// </summary>
        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();

            // Found by name rather than by position because the input may not be shown; a negative
            // index means it is absent, and nothing is done.
            int index_type = Params.IndexOfInputParam("Mask Type");
            if (index_type >= 0)
            {
                var paramType = Params.Input[index_type] as Param_Integer;
                if (paramType is object)
                {
                    // Clearing first keeps repeated calls from adding each named value twice.
                    paramType.ClearNamedValues();
                    paramType.AddNamedValue("Luminance", (int)MaskType.Luminance);
                    paramType.AddNamedValue("Red", (int)MaskType.Red);
                    paramType.AddNamedValue("Green", (int)MaskType.Green);
                    paramType.AddNamedValue("Blue", (int)MaskType.Blue);
                    paramType.AddNamedValue("Alpha", (int)MaskType.Alpha);
                }
            }
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Shared cursor into inputs; each read advances it, so the reads follow array order.
            int index = 0;
            // Input
            if (!TryGetData(DA, inputs[index++].Param.Name, out ModelRenderTexture texture)) { return; }
            TryGetData(DA, inputs[index++].Param.Name, out string name);
            TryGetData(DA, inputs[index++].Param.Name, out MaskType? type);

            ModelRenderTexture maskedTexture = null;
            // Valid means there is a texture to modify or a name to create one with; later it
            // decides whether the Texture output is set or left null.
            bool valid = texture is object || name is object;
            if (Params.Input.Count > 1)
            {
                // When valid is false the name is null, so IsNullOrEmpty holds and this warns and
                // stops whenever more than one input is shown; only a single-input layout goes on
                // with valid false.
                if (!valid && (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
                    return;
                }
                // The name is checked before anything is created, so an invalid name gives an
                // error and no output.
                if (name is object && !ModelComponent.IsValidComponentName(name))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name.");
                    return;
                }
            }


            // Nothing is built unless a texture, a name or a mask type was given, so in that case
            // every output stays unset.
            if (texture is object || AnyHasValue(name, type))
            {
                // Attributes
                var att = new ModelRenderTexture.Attributes();

                // Core stuff
                if (name is object)
                {
                    att.Name = name;
                }

                // Rendering stuff
                if (att.RenderTexture is null)
                {
                    // The attributes were just created, so the mask content is made here from the
                    // mask texture type id.
                    att.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.MaskTextureType) as RenderTexture;
                }
                else if (att.RenderTexture.TypeId != ContentUuids.MaskTextureType)
                {
                    // Content of any other type is swapped for a mask texture, with MatchData
                    // copying its data across.
                    var newTexture = RenderContentType.NewContentFromTypeId(ContentUuids.MaskTextureType) as RenderTexture;
                    newTexture.MatchData(att.RenderTexture);
                    att.RenderTexture = newTexture;
                }
                if (texture is object)
                {
                    // The source is turned into a render texture and attached as the mask's
                    // source-texture child.
                    att.RenderTexture.SetChild(texture.ToRenderTexture(), "source-texture");
                }
                if (type.HasValue)
                {
                    // Each enum case writes a lowercase channel string to mask-type; for example
                    // Green (2) stores "green". A value that matches no case leaves the field as
                    // it was.
                    switch (type)
                    {
                        case MaskType.Luminance:
                            att.RenderTexture.Fields.Set("mask-type", "luminance");
                            break;
                        case MaskType.Red:
                            att.RenderTexture.Fields.Set("mask-type", "red");
                            break;
                        case MaskType.Green:
                            att.RenderTexture.Fields.Set("mask-type", "green");
                            break;
                        case MaskType.Blue:
                            att.RenderTexture.Fields.Set("mask-type", "blue");
                            break;
                        case MaskType.Alpha:
                            att.RenderTexture.Fields.Set("mask-type", "alpha");
                            break;
                    }
                }

                // Create the texture
                maskedTexture = att.ToModelData() as ModelRenderTexture;
            }

            // Outputs are written only when a texture was built; otherwise every output stays
            // empty.
            if (maskedTexture is object)
            {
                // Get Render Texture
                index = 0;
                // The channel is read back from the built render texture, so the Mask Type output
                // shows what was actually stored.
                var renderTexture = (maskedTexture?.Attribs as ModelRenderTexture.Attributes)?.RenderTexture;
                
                // Set Data
                TrySetData(DA, outputs[index++].Param.Name, () => valid ? maskedTexture : null);
                TrySetData(DA, outputs[index++].Param.Name, () => maskedTexture.Name);
                TrySetData(DA, outputs[index++].Param.Name, () => GetMaskType(renderTexture));
            }
        }

        /// <summary>
        /// Maps the mask-type field back to the enum; any string other than the four named ones,
        /// including a missing value, gives Alpha.
        /// </summary>
        private MaskType GetMaskType(RenderTexture texture)
        {
            var stype = texture.Fields?.GetField("mask-type").GetValue<string>();
            if (stype == "luminance") { return MaskType.Luminance; } 
            else if (stype == "red") { return MaskType.Red; }
            else if (stype == "green") { return MaskType.Green; }
            else if (stype == "blue") { return MaskType.Blue; }
            else return MaskType.Alpha;
        }
        /// <summary>
        /// These codes appear in the parameter descriptions and named values, so renumbering
        /// changes what stored integer inputs select.
        /// </summary>
        enum MaskType
        {
            Luminance = 0,
            Red = 1,
            Green = 2,
            Blue = 3,
            Alpha = 4
        }
    }
}
