/*
 * Grasshopper component that creates or edits a Rhino resample texture and reports its settings.
 * SolveInstance reads the inputs in the order the inputs array declares them. It then takes the
 * attributes of an incoming texture, or fresh defaults, and makes sure the content is of the
 * resample type. Each supplied setting is written into its named field, with clamping where a
 * range applies, and the texture is rebuilt. Every output is then read back from the texture's
 * fields, so outputs show stored, clamped values rather than raw inputs. The BlurType enum ties
 * together the integer input, the named values and the blur field strings.
 */
using System;
using System.Drawing;
using System.Linq;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Rhino.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Grasshopper.Rhinoceros.Render;

namespace IOComponents.Rhinoceros.Render
{
    /// <summary>
    /// Zoomable-UI component whose inputs and outputs mirror each other one to one, so a texture
    /// passed through shows the same settings it can be given.
    /// </summary>
    public class Component_ResampleTexture : ZuiComponent
    {
        #region Inputs

        /// <summary>
        /// Inputs
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelRenderTexture()
            {
                Name = "Texture",
                NickName = "T",
                Description = "Texture",
                Optional = true
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String()
            {
                Name = "Name",
                NickName = "N",
                Description = "Name",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelRenderTexture()
            {
                Name = "Source",
                NickName = "S",
                Description = "The source texture to be resampled",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "U Divisions",
                NickName = "Ud",
                Description = "The number of divisions in the U-direction [4..5000]",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "V Divisions",
                NickName = "Vd",
                Description = "The number of divisions in the V-direction [4..5000]",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Min Samples",
                NickName = "Mn",
                Description = "The minimum number of samples [0..∞)",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Max Samples",
                NickName = "Mx",
                Description = "The maximum number of samples [0..∞)",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "Interpolate",
                NickName = "I",
                Description = "Interpolate",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Blur Type",
                NickName = "Bt",
                Description = "Blur Type: \r\n"
                + $"{(int)BlurType.None}) None\r\n"
                + $"{(int)BlurType.Box}) Box\r\n"
                + $"{(int)BlurType.Triangle}) Triangle\r\n"
                + $"{(int)BlurType.Gaussian}) Gaussian\r\n"
                + $"{(int)BlurType.MitchellNetravali}) Mitchell-Netravali",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number()
            {
                Name = "Radius",
                NickName = "R",
                Description = "Blur radius",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "Wrap U",
                NickName = "Wu",
                Description = "Wrap U",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "Wrap V",
                NickName = "Wv",
                Description = "Wrap V",
                Optional = true
            }, ParamRelevance.Primary),
        };

        #endregion Inputs

        #region Outputs

        /// <summary>
        /// Output definitions, in the same order and with the same names as the inputs.
        /// SolveInstance fills them by walking this array with a running index, so the order of its
        /// TrySetData calls must match this order.
        /// </summary>
        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelRenderTexture()
            {
                Name = "Texture",
                NickName = "T",
                Description = "Texture"
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String()
            {
                Name = "Name",
                NickName = "N",
                Description = "Name"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelRenderTexture()
            {
                Name = "Source",
                NickName = "S",
                Description = "The source texture to be resampled"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "U Divisions",
                NickName = "Ud",
                Description = "The number of divisions in the U-direction [4..5000]"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "V Divisions",
                NickName = "Vd",
                Description = "The number of divisions in the V-direction [4..5000]"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Min Samples",
                NickName = "Mn",
                Description = "The minimum number of samples [0..∞)"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Max Samples",
                NickName = "Mx",
                Description = "The maximum number of samples [0..∞)"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "Interpolate",
                NickName = "I",
                Description = "Interpolate"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Blur Type",
                NickName = "Bt",
                Description = "Blur Type: \r\n"
                + $"{(int)BlurType.None}) None\r\n"
                + $"{(int)BlurType.Box}) Box\r\n"
                + $"{(int)BlurType.Triangle}) Triangle\r\n"
                + $"{(int)BlurType.Gaussian}) Gaussian\r\n"
                + $"{(int)BlurType.MitchellNetravali}) Mitchell-Netravali"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number()
            {
                Name = "Radius",
                NickName = "R",
                Description = "Blur radius"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "Wrap U",
                NickName = "Wu",
                Description = "Wrap U"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "Wrap V",
                NickName = "Wv",
                Description = "Wrap V"
            }, ParamRelevance.Primary),
        };

        #endregion Outputs

        /// <summary>
        /// Integer codes for the Blur Type input. The same values appear in the parameter
        /// descriptions and in the named values, and the switch in SolveInstance maps them to field
        /// strings.
        /// </summary>
        private enum BlurType
        {
            /// <summary>
            /// Turns blurring off. It sets no blur-type string, so an earlier one stays stored.
            /// </summary>
            None = 0,
            Box = 1,
            Triangle = 2,
            Gaussian = 3,
            /// <summary>
            /// Stored in the texture field as the string "mitnet"; GetBlurType maps that string
            /// back to this value.
            /// </summary>
            MitchellNetravali = 4
        }

        /// <summary>
        /// Places the component in the seventh exposure group and also flags it as obscure.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;
        /// <summary>
        /// Fixed identity of the component; changing it would break files that already contain it.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{9e190937-c365-464f-9c78-9f45f85eb7ba}");
        protected override Bitmap Icon => Properties.Resources.RenderResampleTexture_24x24;

        /// <summary>
        /// Registers the display name, nickname, description, category and subcategory; the name
        /// and nickname are the same text.
        /// </summary>
        public Component_ResampleTexture()
            : base("Resample Texture", "Resample Texture", "Resample an existing texture", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
        { }

        /// <summary>
        /// Hands the static definition arrays to the base class, which builds the visible
        /// parameters from them.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Base component interface override method. Must be called by the inheriting class.
        /// Define Named Values for input parameters.
        /// </summary>
        public override void VariableParameterMaintenance()
        {
            // The base call comes first so the parameter list is current before the lookup by name
            // below.
            base.VariableParameterMaintenance();

            // IndexOfInputParam gives a negative index when no input has this name, for example
            // when the parameter is not shown; the named values are then skipped.
            int index = Params.IndexOfInputParam("Blur Type");
            if (index >= 0)
            {
                if (Params.Input[index] is Param_Integer param)
                {
                    // Clearing first keeps repeated maintenance calls from adding each name twice.
                    param.ClearNamedValues();
                    param.AddNamedValue("None", (int)BlurType.None);
                    param.AddNamedValue("Box", (int)BlurType.Box);
                    param.AddNamedValue("Triangle", (int)BlurType.Triangle);
                    param.AddNamedValue("Gaussian", (int)BlurType.Gaussian);
                    param.AddNamedValue("Mitchell-Netravali", (int)BlurType.MitchellNetravali);
                }
            }
        }

        #region SolveInstance
        /// <summary>
        /// SolveInstance
        /// </summary>
        /// <param name="DA"></param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // let the user modify the current RenderTexture below...

            int index = 0;
            // Each read advances index, so the reads must stay in the inputs array's order. If the
            // Texture read reports failure, the method returns before producing any output.
            if (!TryGetData(DA, inputs[index++].Param.Name, out ModelRenderTexture? texture
                )) { return; }
            TryGetData(DA, inputs[index++].Param.Name, out string? name
                );
            TryGetData(DA, inputs[index++].Param.Name, out ModelRenderTexture? source
                );

            TryGetData(DA, inputs[index++].Param.Name, out int? uDivisions
                );
            TryGetData(DA, inputs[index++].Param.Name, out int? vDivisions
                );
            TryGetData(DA, inputs[index++].Param.Name, out int? minSamples
                );
            TryGetData(DA, inputs[index++].Param.Name, out int? maxSamples
                );
            TryGetData(DA, inputs[index++].Param.Name, out bool? interpolate
                );
            // The Blur Type integer is read straight into the nullable enum, so the switch below
            // works on enum cases.
            TryGetData(DA, inputs[index++].Param.Name, out BlurType? blurType
                );
            TryGetData(DA, inputs[index++].Param.Name, out double? blurRadius
                );
            TryGetData(DA, inputs[index++].Param.Name, out bool? uTiled
                );
            TryGetData(DA, inputs[index++].Param.Name, out bool? vTiled
                );

            // Both sides are cast to object, so this compares references. A ModelRenderTexture and
            // a string can never be the same object, so valid is false only when texture and name
            // are both null.
            bool valid = (object?)texture != (object?)name;

            // With only the Texture binding shown, neither check below applies.
            if (Params.Input.Count > 1) // more than only the binding...
            {
                // A null name passes IsNullOrEmpty, so when valid is false this warns and stops
                // whenever neither a texture nor a name was supplied.
                if (!valid && (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
                    return;
                }
                
                // A new name is checked against Rhino's model component name rules before any
                // texture is built with it.
                if (name is not null && !Rhino.DocObjects.ModelComponent.IsValidComponentName(name))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name.");
                    return;
                }
            }

            // The editing block runs only when AnyHasValue accepts the optional input values. The
            // Texture input is not passed, so a texture alone goes straight through to the outputs
            // unchanged.
            if (AnyHasValue(name, source, uDivisions, vDivisions, minSamples, maxSamples, interpolate, blurType, blurRadius, uTiled, vTiled))
            {
                #region Shared attributes

                // The source is converted once here, then attached below as the child in the
                // "texture" slot.
                RenderTexture? sourceTexture = source?.ToRenderTexture(null);

                // Are we updating an existing texture, or creating a new one based on the defaults?
                
                ModelRenderTexture.Attributes attributes = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();

                // Without a name input, the name in the existing attributes, or the default, stays
                // as it is.
                if (name is not null)
                {
                    attributes.Name = name;
                }

                // Create default by type if unset
                if (attributes.RenderTexture is null)
                {
                    // Fresh attributes carry no content, so a new resample texture is made from
                    // its type id.
                    attributes.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.ResampleTextureType) as RenderTexture;
                }
                else // otherwise make sure the RenderTexture is of the expected type
                {
                    // Assuming an outside component is not being used for a different purpose
                    if (attributes.RenderTexture.TypeId != ContentUuids.ResampleTextureType)
                    {
                        // Content of another type is replaced by a new resample texture. MatchData
                        // copies over whatever it can carry from the old content, so a texture of
                        // another kind can be turned into a resample texture.
                        RenderTexture conversion = RenderContentType.NewContentFromTypeId(ContentUuids.ResampleTextureType) as RenderTexture;

                        conversion.MatchData(attributes.RenderTexture);
                        attributes.RenderTexture = conversion;
                    }
                }

                // Set Child texture
                if (sourceTexture is not null)
                {
                    // The slot name "texture" must match the one GetChildTexture reads for the
                    // Source output.
                    attributes.RenderTexture.SetChild(sourceTexture, "texture");
                }

                // Common to all

                if (uDivisions.HasValue)
                {
                    // Division counts are held to 4..5000; for example 2 becomes 4 and 8000
                    // becomes 5000. If Fields is null, the value is not written.
                    attributes.RenderTexture.Fields?.Set("u-division-count", Rhino.RhinoMath.Clamp(uDivisions.Value, 4, 5000));
                }

                if (vDivisions.HasValue)
                {
                    attributes.RenderTexture.Fields?.Set("v-division-count", Rhino.RhinoMath.Clamp(vDivisions.Value, 4, 5000));
                }

                if (minSamples.HasValue)
                {
                    // Only the lower bound matters here, since int.MaxValue is the largest int;
                    // for example -3 becomes 0.
                    attributes.RenderTexture.Fields?.Set("min-sample-set-count", Rhino.RhinoMath.Clamp(minSamples.Value, 0, int.MaxValue));
                }

                if (maxSamples.HasValue)
                {
                    attributes.RenderTexture.Fields?.Set("max-sample-set-count", Rhino.RhinoMath.Clamp(maxSamples.Value, 0, int.MaxValue));
                }

                if (interpolate.HasValue)
                {
                    attributes.RenderTexture.Fields?.Set("interpolate", interpolate.Value);
                }

                // Blur

                if (blurType.HasValue)
                {
                    // Any type other than None switches blurring on.
                    if (blurType != BlurType.None)
                    {
                        attributes.RenderTexture.Fields?.Set("blur-on", true);
                    }
                    else
                    {
                        attributes.RenderTexture.Fields.Set("blur-on", false);
                    }

                    // Only the four blur kinds write a blur-type string. None, or any value
                    // matching no case, leaves the stored string as it was.
                    switch (blurType)
                    {
                        case BlurType.Box:
                            attributes.RenderTexture.Fields.Set("blur-type", "box");
                            break;
                        case BlurType.Triangle:
                            attributes.RenderTexture.Fields.Set("blur-type", "triangle");
                            break;
                        case BlurType.Gaussian:
                            attributes.RenderTexture.Fields.Set("blur-type", "gaussian");
                            break;
                        case BlurType.MitchellNetravali:
                            attributes.RenderTexture.Fields.Set("blur-type", "mitnet");
                            break;
                    }
                }

                if (blurRadius.HasValue)
                {
                    // The radius is held to 0..1; for example 2.5 becomes 1 and -0.2 becomes 0.
                    attributes.RenderTexture.Fields.Set("blur-radius", Rhino.RhinoMath.Clamp(blurRadius.Value, 0, 1));
                }

                if (uTiled.HasValue)
                {
                    // The Wrap U input is stored in the blur-u-tiled field, and Wrap V in
                    // blur-v-tiled, and the outputs read the same fields back.
                    attributes.RenderTexture.Fields.Set("blur-u-tiled", uTiled.Value);
                }

                if (vTiled.HasValue)
                {
                    attributes.RenderTexture.Fields.Set("blur-v-tiled", vTiled.Value);
                }

                // Rebuilds the model texture from the edited attributes; the outputs below read
                // from this new object.
                texture = attributes.ToModelData() as ModelRenderTexture;

                #endregion Shared attributes
            }

            if (texture is not null)
            {   // Always need to set output
                // A separate running index walks the outputs array, so each call below must stay
                // in that array's order.
                int oindex = 0;
                // The Texture output is null when neither a texture nor a name came in; the other
                // outputs are still set.
                _ = TrySetData(DA, outputs[oindex++].Param.Name, () => { return valid ? texture : null; });
                _ = TrySetData(DA, outputs[oindex++].Param.Name, () => { return texture.Name; });
                _ = TrySetData(DA, outputs[oindex++].Param.Name, () => { return texture.GetChildTexture("texture"); });
                // The value comes from the stored field, so it shows the clamped number. For
                // example, an input of 2 reads back as 4.
                _ = TrySetData(DA, outputs[oindex++].Param.Name, () => { return texture.GetFieldValue<int>("u-division-count"); });
                _ = TrySetData(DA, outputs[oindex++].Param.Name, () => { return texture.GetFieldValue<int>("v-division-count"); });
                _ = TrySetData(DA, outputs[oindex++].Param.Name, () => { return texture.GetFieldValue<int>("min-sample-set-count"); });
                _ = TrySetData(DA, outputs[oindex++].Param.Name, () => { return texture.GetFieldValue<int>("max-sample-set-count"); });
                _ = TrySetData(DA, outputs[oindex++].Param.Name, () => { return texture.GetFieldValue<bool>("interpolate"); });
                // Blur state lives in two fields, an on flag and a type string; GetBlurType folds
                // them back into one enum value.
                _ = TrySetData(DA, outputs[oindex++].Param.Name, () => { return GetBlurType(texture.GetFieldValue<bool>("blur-on"), texture.GetFieldValue<string>("blur-type")); });
                _ = TrySetData(DA, outputs[oindex++].Param.Name, () => { return texture.GetFieldValue<double>("blur-radius"); });
                _ = TrySetData(DA, outputs[oindex++].Param.Name, () => { return texture.GetFieldValue<bool>("blur-u-tiled"); });
                _ = TrySetData(DA, outputs[oindex++].Param.Name, () => { return texture.GetFieldValue<bool>("blur-v-tiled"); });
            }
        }
        #endregion SolveInstance

        /// <summary>
        /// Maps the stored blur fields back to a BlurType. For example, on true with "gaussian"
        /// gives Gaussian. An on flag that is false or null gives None whatever the string is, and
        /// so does an unknown string with the flag on.
        /// </summary>
        private BlurType GetBlurType(bool? _isOn, string? _type)
        {
            if (_isOn is true)
            {
                if (_type == "box")
                {
                    return BlurType.Box;
                }
                else if (_type == "triangle")
                {
                    return BlurType.Triangle;
                }
                else if (_type == "gaussian")
                {
                    return BlurType.Gaussian;
                }
                else if (_type == "mitnet")
                {
                    return BlurType.MitchellNetravali;
                }
            }

            // Reached when blurring is off or unset, or when the string matches none of the four
            // known names.
            return BlurType.None;
        }
    }
}
