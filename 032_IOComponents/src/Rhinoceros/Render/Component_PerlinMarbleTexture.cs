/*
 * Builds or edits a Perlin marble render texture: it reads an optional existing texture, a name,
 * two colour slots and eight settings, writes any supplied values into the texture's content
 * fields, and sends the resulting texture and each of its fields back out. The static inputs and
 * outputs arrays define the parameters. SolveInstance walks both arrays with one shared counter,
 * so the order of entries in each array must match the order of its TryGetData and TrySetData
 * calls. An incoming texture of another content type is replaced by a new Perlin marble texture
 * that takes over its data. Numeric settings are clamped to the ranges shown in their parameter
 * descriptions before they are stored.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using IOComponents.Properties;
using Rhino;
using Rhino.DocObjects;
using Rhino.Render;

namespace IOComponents.Rhinoceros.Render
{
    /// <summary>
    /// The static parameter arrays are shared by every instance of the component and reach the base
    /// class through the Inputs and Outputs overrides.
    /// </summary>
    public class Component_PerlinMarbleTexture : ZuiComponent
    {
        /// <summary>
        /// Every input is optional, so a definition can supply only the settings it wants to
        /// change. SolveInstance reads these by position, so adding or reordering an entry means
        /// moving the matching TryGetData call and its variable type as well. The ranges in the
        /// descriptions are the same bounds that SolveInstance clamps to.
        /// </summary>
        static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(new Param_ModelRenderTexture
            {
                Name        = "Texture"     ,
                NickName    = "T"           ,
                Description = "Texture" ,
                Optional    = true
            } , ParamRelevance.Binding),
            new ParamDefinition(new Param_String
            {
                Name        = "Name"     ,
                NickName    = "N"        ,
                Description = "Name" ,
                Optional    = true
            } , ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelTextureSlot
            {
                Name        = "Colour 1"     ,
                NickName    = "C1"        ,
                Description = "The first colour of the perlin marble texture" ,
                Optional    = true
            } , ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelTextureSlot
            {
                Name        = "Colour 2"     ,
                NickName    = "C2"        ,
                Description = "The second colour of the perlin marble texture" ,
                Optional    = true
            } , ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean
            {
                Name =    "Swap Colours",
                NickName = "Sc",
                Description = "Swap colours",
                Optional = true
            }, ParamRelevance.Primary),
                        new ParamDefinition(new Param_Boolean
            {
                Name =    "Super Sample",
                NickName = "Ss",
                Description = "Super Sample",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number
            {
                Name =    "Size",
                NickName = "S",
                Description = "Size [0.0..10.0]",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer
            {
                Name =    "Levels",
                NickName = "L",
                Description = "Levels [0..10]",
                Optional = true
            }, ParamRelevance.Primary),
                        new ParamDefinition(new Param_Number
            {
                Name =    "Color 1 Saturation",
                NickName = "C1s",
                Description = "Color 1 Saturation [0.0..2.0]",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number
            {
                Name =    "Color 2 Saturation",
                NickName = "C2s",
                Description = "Color 2 Saturation [0.0..2.0]",
                Optional = true
            }, ParamRelevance.Primary),
                        new ParamDefinition(new Param_Number
            {
                Name =    "Noise",
                NickName = "N",
                Description = "Noise [0.0..10.0]",
                Optional = true
            }, ParamRelevance.Primary),
                        new ParamDefinition(new Param_Number
            {
                Name =    "Blur",
                NickName = "B",
                Description = "Blur [0.0..1.0]",
                Optional = true
            }, ParamRelevance.Primary)
        };

        /// <summary>
        /// Mirrors the inputs one for one, so an existing texture can be passed through and its
        /// current settings inspected; SolveInstance fills these by position in this order.
        /// </summary>
        static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(new Param_ModelRenderTexture
            {
                Name        = "Texture"     ,
                NickName    = "T"           ,
                Description = "Texture"
            } , ParamRelevance.Binding),
            new ParamDefinition(new Param_String
            {
                Name        = "Name"     ,
                NickName    = "N"        ,
                Description = "Name"
            } , ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelTextureSlot
            {
                Name        = "Colour 1"     ,
                NickName    = "C1"        ,
                Description = "The first colour of the perlin marble texture"
            } , ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelTextureSlot
            {
                Name        = "Colour 2"     ,
                NickName    = "C2"        ,
                Description = "The second colour of the perlin marble texture"
            } , ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean
            {
                Name = "Swap Colours",
                NickName = "Sc",
                Description = "Swap colours"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean
            {
                Name = "Super Sample",
                NickName = "Ss",
                Description = "Super Sample"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number
            {
                Name = "Size",
                NickName = "S",
                Description = "Size [0.0..10.0]"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer
            {
                Name = "Levels",
                NickName = "L",
                Description = "Levels [0..10]"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number
            {
                Name = "Color 1 Saturation",
                NickName = "C1s",
                Description = "Color 1 Saturation [0.0..2.0]"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number
            {
                Name = "Color 2 Saturation",
                NickName = "C2s",
                Description = "Color 2 Saturation [0.0..2.0]"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number
            {
                Name = "Noise",
                NickName = "N",
                Description = "Noise [0.0..10.0]"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number
            {
                Name = "Blur",
                NickName = "B",
                Description = "Blur [0.0..1.0]"
            }, ParamRelevance.Primary)
        };

        /// <summary>
        /// Places the component in the seventh group of its panel and marks it obscure.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;

        /// <summary>
        /// Grasshopper uses this identifier to find the component in saved definitions, so it must
        /// not change.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{6c99cd25-cb1a-493f-8e4e-e217e236eb59}");

        protected override Bitmap Icon => Resources.RenderPerlinMarbleTexture_24x24;

        /// <summary>
        /// Passes the display name, nickname, description, tab category and subcategory to the base
        /// component.
        /// </summary>
        public Component_PerlinMarbleTexture() : base("Perlin Marble Texture", "Perlin Marble Texture", "Create a perlin marble texture", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory) {
        }
        
        /// <summary>
        /// Hands the shared static definitions to the base class rather than building new
        /// parameters for each instance.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Reads every input, decides whether there is anything to create or change, writes the
        /// changes into the texture's attributes, rebuilds the texture, and publishes it together
        /// with its fields.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ModelRenderTexture texture;
            // Index into inputs, advanced by one on each read so every call takes the next
            // parameter's name.
            int counter = 0;
            // When the Texture input cannot be read, the component outputs nothing. The other
            // reads ignore their result; the settings use nullable types so a missing value can be
            // told apart from false or zero, and only values that HasValue reports are written
            // later.
            if (!TryGetData(DA, inputs[counter++].Param.Name, out texture))
            {
                return;
            }

            string name;
            TryGetData(DA, inputs[counter++].Param.Name, out name);
            
            ModelTextureSlot color1;
            TryGetData(DA, inputs[counter++].Param.Name, out color1);
            ModelTextureSlot color2;
            TryGetData(DA, inputs[counter++].Param.Name, out color2);
            bool? swapColours;
            TryGetData(DA, inputs[counter++].Param.Name, out swapColours);
            bool? superSample;
            TryGetData(DA, inputs[counter++].Param.Name, out superSample);
            double? size;
            TryGetData(DA, inputs[counter++].Param.Name, out size);
            int? levels;
            TryGetData(DA, inputs[counter++].Param.Name, out levels);
            double? color1Saturation;
            TryGetData(DA, inputs[counter++].Param.Name, out color1Saturation);
            double? color2Saturation;
            TryGetData(DA, inputs[counter++].Param.Name, out color2Saturation);
            double? noise;
            TryGetData(DA, inputs[counter++].Param.Name, out noise);
            double? blur;
            TryGetData(DA, inputs[counter++].Param.Name, out blur);

            // A ModelRenderTexture and a string can never be the same object, so this is false
            // only when both texture and name are null, meaning there is neither a texture to
            // modify nor a name for a new one.
            var valid = !ReferenceEquals(texture, name);
            
            // These checks run only when more than the single Texture input is present.
            if (Params.Input.Count > 1)
            {
                if (!valid)
                {
                    // When neither a texture nor a name was given, name is null here, so the
                    // component warns and stops before creating anything.
                    if (string.IsNullOrEmpty(name)
                        || Params.Input.Sum(x => x.VolatileDataCount) > 0)
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
                        return;
                    }
                }

                // A supplied name must pass the model's component-name rule; otherwise an error is
                // reported and nothing is output.
                if (name != null && !ModelComponent.IsValidComponentName(name))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name.");
                    return;
                }
            }

            // Editing happens only when AnyHasValue reports a value among the name, slots and
            // settings; otherwise an incoming texture passes through unchanged.
            if (AnyHasValue(name,
                    color1,
                    color2,
                    superSample,
                    swapColours,
                    size,
                    levels,
                    color1Saturation,
                    color2Saturation,
                    blur,
                    noise))
            {
                // Starts from the incoming texture's attributes, or from empty attributes when
                // there is no texture, in which case a new one is created.
                var attributes = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();

                if (name != null)
                {
                    attributes.Name = name;
                }

                // Without render content, a fresh Perlin marble texture is created from its
                // content type id.
                if (attributes.RenderTexture == null)
                {
                    attributes.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.PerlinMarbleTextureType) as RenderTexture;
                }
                else if (attributes.RenderTexture.TypeId != ContentUuids.PerlinMarbleTextureType)
                {
                    // Content of another type is swapped for a new Perlin marble texture.
                    // MatchData brings over what it can from the old content, so the input is
                    // converted rather than discarded.
                    var newTexture = RenderContentType.NewContentFromTypeId(ContentUuids.PerlinMarbleTextureType) as RenderTexture;

                    newTexture.MatchData(attributes.RenderTexture);

                    attributes.RenderTexture =  newTexture;
                }

                // The slot keys color-one and color-two must match the keys read back by
                // GetTextureSlot for the outputs.
                if (color1 != null) color1.ApplyToChildSlot(attributes.RenderTexture, "color-one", SlotType.Color);
                
                if (color2 != null) color2.ApplyToChildSlot(attributes.RenderTexture, "color-two", SlotType.Color);
                
                // Field names written here must match the names read back with GetFieldValue
                // below, or the outputs would not reflect the change.
                if (swapColours.HasValue) attributes.RenderTexture.Fields.Set("swap-colors", swapColours.Value);
                
                if (superSample.HasValue) attributes.RenderTexture.Fields.Set("super-sample", superSample.Value);
                // Clamping keeps values in range: a size of 12.5 is stored as 10, and levels of -3
                // is stored as 0.
                if (size.HasValue) attributes.RenderTexture.Fields.Set("size", RhinoMath.Clamp(size.Value, 0, 10));
                if (levels.HasValue) attributes.RenderTexture.Fields.Set("levels", RhinoMath.Clamp(levels.Value, 0, 10));
                if (color1Saturation.HasValue) attributes.RenderTexture.Fields.Set("color-1-saturation", RhinoMath.Clamp(color1Saturation.Value, 0, 2));
                if (color2Saturation.HasValue) attributes.RenderTexture.Fields.Set("color-2-saturation", RhinoMath.Clamp(color2Saturation.Value, 0, 2));
                // Blur has the narrowest range; an input of 1.4 is stored as 1.
                if (blur.HasValue) attributes.RenderTexture.Fields.Set("blur", RhinoMath.Clamp(blur.Value, 0, 1));
                if (noise.HasValue) attributes.RenderTexture.Fields.Set("noise", RhinoMath.Clamp(noise.Value, 0, 10));

                // Rebuilds the model texture from the edited attributes, so the outputs describe
                // the new content rather than the input.
                texture = attributes.ToModelData() as ModelRenderTexture;
            }

            // Outputs are set only when there is a texture, either the one passed in or the one
            // just built.
            if (texture != null)
            {
                // Reset so the outputs are filled from the first entry in the same order as the
                // outputs array.
                counter = 0;
                // The texture itself is output only when a texture or a name was supplied;
                // otherwise the first output gets null while the field outputs are still filled.
                TrySetData(DA, outputs[counter++].Param.Name, () => valid ? texture : null);
                TrySetData(DA, outputs[counter++].Param.Name, () => texture.Name);
                TrySetData(DA, outputs[counter++].Param.Name, () => texture.GetTextureSlot("color-one"));
                TrySetData(DA, outputs[counter++].Param.Name, () => texture.GetTextureSlot("color-two"));
                // Each field is read with a null fallback, matching the nullable output types.
                TrySetData(DA, outputs[counter++].Param.Name, () => texture.GetFieldValue<bool>("swap-colors", default(bool?)));
                TrySetData(DA, outputs[counter++].Param.Name, () => texture.GetFieldValue<bool>("super-sample", default(bool?)));
                TrySetData(DA, outputs[counter++].Param.Name, () => texture.GetFieldValue<double>("size", default(double?)));
                TrySetData(DA, outputs[counter++].Param.Name, () => texture.GetFieldValue<int>("levels", default(int?)));
                TrySetData(DA, outputs[counter++].Param.Name, () => texture.GetFieldValue<double>("color-1-saturation", default(double?)));
                TrySetData(DA, outputs[counter++].Param.Name, () => texture.GetFieldValue<double>("color-2-saturation", default(double?)));
                // Noise comes before blur here, as in the outputs array, even though blur is
                // written before noise above.
                TrySetData(DA, outputs[counter++].Param.Name, () => texture.GetFieldValue<double>("noise", default(double?)));
                TrySetData(DA, outputs[counter++].Param.Name, () => texture.GetFieldValue<double>("blur", default(double?)));
            }
        }
    }
}
