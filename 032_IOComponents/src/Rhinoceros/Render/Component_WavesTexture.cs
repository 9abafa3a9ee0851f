/*
 * Builds or edits a waves procedural render texture as a Grasshopper component and reports its
 * settings back out. SolveInstance reads every input by position in the static inputs array, so
 * the order of reads must match that array. When any edit value arrives, it takes the incoming
 * texture's attributes or fresh ones, makes sure the content is of the waves type, writes slots
 * and clamped fields, and converts the result back to model data. Each output is then filled by
 * reading a field back from the resulting texture. VariableParameterMaintenance gives the Wave
 * Type input named values that match the WaveType numbers.
 */
namespace IOComponents.Rhinoceros.Render
{
    using Grasshopper.Kernel;
    using Grasshopper.Kernel.Parameters;
    using Grasshopper.Kernel.Types;
    using Grasshopper.Rhinoceros.Render;
    using Grasshopper.Rhinoceros.Render.Params;
    using IOComponents.Properties;
    using Rhino;
    using Rhino.DocObjects;
    using Rhino.Render;
    using System;
    using System.Linq;

    public class Component_WavesTexture : ZuiComponent
    {
        #region Enums

        /// <summary>
        /// The numeric values 0 and 1 are what is stored in the "wave-type" field. They also serve
        /// as the clamp bounds, the named input values and the numbers shown in the parameter
        /// descriptions, so adding a member changes all four.
        /// </summary>
        private enum WaveType : int
        {
            Linear,
            Radial
        }

        #endregion Enums

        #region Fields

        /// <summary>
        /// Built once in the static constructor and shared by every instance. SolveInstance reads
        /// and writes by array position, so reordering an entry changes which field each parameter
        /// drives.
        /// </summary>
        private static readonly ZuiComponent.ParamDefinition[] inputs;
        private static readonly ZuiComponent.ParamDefinition[] outputs;

        #endregion Fields

        #region Properties

        public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;
        /// <summary>
        /// Grasshopper matches saved components by this identifier, so it must stay fixed for
        /// existing documents to reload this component.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{a8908497-3586-48c6-a99a-2d9411655e71}");
        protected override System.Drawing.Bitmap Icon => Resources.RenderWavesTexture_24x24;
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        #endregion Properties

        #region Constructors

        public Component_WavesTexture()
            : base("Waves Texture", "Waves Texture", "Create a procedural wave texture", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
        { }

        #endregion Constructors

        #region Methods

        /// <summary>
        /// The parameter is found by its display name, so renaming the "Wave Type" input silently
        /// skips this setup, because IndexOfInputParam then returns -1.
        /// </summary>
        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();

            int i = Params.IndexOfInputParam("Wave Type");
            if (0 <= i)
            {
                if (Params.Input[i] is Param_Integer p)
                {
                    // Clearing first keeps repeated maintenance calls from adding the Linear and
                    // Radial entries more than once.
                    p.ClearNamedValues();
                    p.AddNamedValue("Linear", (int)WaveType.Linear);
                    p.AddNamedValue(WaveType.Radial.ToString(), (int)WaveType.Radial);
                }
            }
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // This is incremented after each read, so the N-th read uses the N-th entry of inputs.
            int index = 0;

            // The texture input is read first. A false result from this read ends the solve with
            // no outputs set.
            if (false == TryGetData(DA, inputs[index++].Param.Name, out ModelRenderTexture texture))
            {
                return;
            }

            // The remaining reads ignore their results. Anything not supplied stays null, and
            // every later step tests for null or HasValue before using it.
            TryGetData(DA, inputs[index++].Param.Name, out string name);
            TryGetData(DA, inputs[index++].Param.Name, out ModelTextureSlot colorOne);
            TryGetData(DA, inputs[index++].Param.Name, out ModelTextureSlot colorTwo);
            TryGetData(DA, inputs[index++].Param.Name, out bool? swapColors);
            TryGetData(DA, inputs[index++].Param.Name, out bool? superSample);
            TryGetData(DA, inputs[index++].Param.Name, out WaveType? waveType);
            TryGetData(DA, inputs[index++].Param.Name, out double? contrast1);
            TryGetData(DA, inputs[index++].Param.Name, out double? contrast2);
            TryGetData(DA, inputs[index++].Param.Name, out ModelTextureSlot spacing);

            // An edit needs either an existing texture to change or a name for a new one. The same
            // flag later decides whether the texture output is set.
            bool valid = texture is object || name is object;

            // The checks below run only when more than one input parameter is present.
            if (Params.Input.Count > 1)
            {
                if (false == valid)
                {
                    // With neither texture nor name, warn and stop only if some input holds
                    // data; a fully unconnected component stays silent.
                    if (0 < Params.Input.Sum(x => x.VolatileDataCount))
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
                        return;
                    }
                }

                // A supplied name must pass the model component name check. Otherwise an error is
                // raised and nothing is output.
                if (null != name && false == ModelComponent.IsValidComponentName(name))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name.");
                    return;
                }
            }

            // The texture input is not in this list, so a texture with no other values skips the
            // rebuild and passes through to the outputs unchanged.
            if (AnyHasValue(name, colorOne, colorTwo, superSample, swapColors, waveType, contrast1, contrast2, spacing))
            {
                // Editing starts from a copy of the incoming texture's attributes, or from empty
                // attributes when only a name was given.
                var attributes = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();
                if (null != name)
                {
                    attributes.Name = name;
                }

                // With no render content yet, a new waves texture is created from its content type
                // id.
                if (null == attributes.RenderTexture)
                {
                    attributes.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.WavesTextureType) as RenderTexture;
                }
                else if (attributes.RenderTexture.TypeId != ContentUuids.WavesTextureType)
                {
                    // Content of another type is swapped for new waves content. MatchData is
                    // called first so matching data from the old content carries over before the
                    // replacement.
                    var rt = RenderContentType.NewContentFromTypeId(ContentUuids.WavesTextureType) as RenderTexture;
                    rt.MatchData(attributes.RenderTexture);
                    attributes.RenderTexture = rt;
                }

                // Each colour slot is written into its named child slot only when that slot was
                // supplied.
                colorOne?.ApplyToChildSlot(attributes.RenderTexture, "color-one", SlotType.Color);
                colorTwo?.ApplyToChildSlot(attributes.RenderTexture, "color-two", SlotType.Color);

                if (superSample.HasValue)
                {
                    attributes.RenderTexture.Fields.Set("super-sample", superSample.Value);
                }

                if (swapColors.HasValue)
                {
                    attributes.RenderTexture.Fields.Set("swap-colors", swapColors.Value);
                }

                if (waveType.HasValue)
                {
                    // The wave type is clamped to the enum range. For example, 5 becomes 1
                    // (Radial) and -2 becomes 0 (Linear).
                    attributes.RenderTexture?.Fields.Set("wave-type", RhinoMath.Clamp((int)waveType.Value, (int)WaveType.Linear, (int)WaveType.Radial));
                }

                if (contrast1.HasValue)
                {
                    // Both contrast values are clamped to 0..1. For example, 1.4 is stored as 1.0
                    // and -0.3 as 0.0.
                    attributes.RenderTexture?.Fields.Set("contrast1", RhinoMath.Clamp(contrast1.Value, 0.0, 1.0));
                }

                if (contrast2.HasValue)
                {
                    attributes.RenderTexture?.Fields.Set("contrast2", RhinoMath.Clamp(contrast2.Value, 0.0, 1.0));
                }

                // A number wins over a texture. A number turns the width texture off and stores
                // the clamped width, for example 2.5 as 1.0. A texture turns the flag on and sets
                // it as the "wave-width-tex" child. A slot holding neither leaves spacing
                // unchanged.
                if (null != spacing)
                {
                    if (spacing.Number.HasValue)
                    {
                        attributes.RenderTexture.Fields.Set("wave-width-tex-on", false);
                        attributes.RenderTexture.Fields.Set("wave-width", RhinoMath.Clamp(spacing.Number.Value, 0.0, 1.0));
                    }
                    else if (null != spacing.Texture)
                    {
                        attributes.RenderTexture.Fields.Set("wave-width-tex-on", true);
                        attributes.RenderTexture?.SetChild(spacing.Texture.ToRenderTexture(null), "wave-width-tex");
                    }
                }

                // The edited attributes become a new texture object, which replaces the incoming
                // one for all outputs below.
                texture = attributes.ToModelData() as ModelRenderTexture;
            }

            // Outputs are set only when there is a texture, either passed through or rebuilt.
            // Otherwise nothing is written.
            if (null != texture)
            {
                int index2 = 0;

                // The render content is captured here so the spacing output can look up its width
                // texture child.
                var renderTexture = (texture?.Attribs as ModelRenderTexture.Attributes)?.RenderTexture;
                // When neither a texture nor a name came in, valid is false. The texture output is
                // then null while the remaining outputs still report field values.
                TrySetData(DA, outputs[index2++].Param.Name, () => valid ? texture : null);
                // These writes follow the outputs array order. Each output reads back the same
                // field that the input at the same position sets.
                TrySetData(DA, outputs[index2++].Param.Name, () => texture.Name);
                TrySetData(DA, outputs[index2++].Param.Name, () => texture.GetTextureSlot("color-one"));
                TrySetData(DA, outputs[index2++].Param.Name, () => texture.GetTextureSlot("color-two"));
                TrySetData(DA, outputs[index2++].Param.Name, () => texture.GetFieldValue<bool>("swap-colors"));
                TrySetData(DA, outputs[index2++].Param.Name, () => texture.GetFieldValue<bool>("super-sample"));
                TrySetData(DA, outputs[index2++].Param.Name, () => texture.GetFieldValue<int>("wave-type"));
                TrySetData(DA, outputs[index2++].Param.Name, () => texture.GetFieldValue<double>("contrast1"));
                TrySetData(DA, outputs[index2++].Param.Name, () => texture.GetFieldValue<double>("contrast2"));
                // The spacing output mirrors the input rule. With the texture flag off it reports
                // the stored width as a number. Otherwise it reports the "wave-width-tex" child as
                // a texture.
                TrySetData(DA, outputs[index2++].Param.Name, () =>
                {
                    return texture.GetFieldValue<bool>("wave-width-tex-on").Value switch
                    {
                        false => new ModelTextureSlot.Attributes { Number = texture.GetFieldValue<double>("wave-width") },
                        _ => new ModelTextureSlot.Attributes { Texture = (ModelRenderTexture) (RenderTexture) renderTexture?.FindChild("wave-width-tex") }
                    };
                });
            }
        }

        #endregion Methods

        #region Static Constructors

        /// <summary>
        /// Every input is optional, so any subset can be connected. The Wave Type descriptions
        /// format the enum with D, which shows its numbers 0 and 1 next to each label.
        /// </summary>
        static Component_WavesTexture()
        {
            // The order here is the order SolveInstance reads: texture, name, the two colours,
            // swap, super sample, wave type, the two contrasts, then spacing.
            inputs = new ParamDefinition[]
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
                }),

                new ParamDefinition(new Param_ModelTextureSlot
                {
                    Name = "Colour 1",
                    NickName = "C1",
                    Description = "The first colour of the wave texture",
                    Optional = true
                }),

                new ParamDefinition(new Param_ModelTextureSlot
                {
                    Name = "Colour 2",
                    NickName = "C2",
                    Description = "The second colour of the wave texture",
                    Optional = true
                }),

                new ParamDefinition(new Param_Boolean
                {
                    Name = "Swap Colours",
                    NickName = "Sc",
                    Description = "Swap colours",
                    Optional = true
                }),

                new ParamDefinition(new Param_Boolean
                {
                    Name = "Super Sample",
                    NickName = "Ss",
                    Description = "Super Sample",
                    Optional = true
                }),

                new ParamDefinition(new Param_Integer
                {
                    Name = "Wave Type",
                    NickName = "Wt",
                    Description = $"Wave Type: \r\n{$"{WaveType.Linear:D}) Linear\r\n"}{WaveType.Radial:D}) Radial",
                    Optional = true
                }),

                new ParamDefinition(new Param_Number
                {
                    Name = "Contrast In",
                    NickName = "Ci",
                    Description = "Contrast In",
                    Optional = true
                }),

                new ParamDefinition(new Param_Number
                {
                    Name = "Contrast Out",
                    NickName = "Co",
                    Description = "Contrast Out",
                    Optional = true
                }),

                new ParamDefinition(new Param_ModelTextureSlot
                {
                    Name = "Spacing",
                    NickName = "S",
                    Description = "Spacing. If a number is passed into this parameter, the spacing will be 'By Value' and calculated between 0 and 1. If a texture is passed in, its values determine the spacing.",
                    Optional = true
                })
            };

            // Outputs repeat the input list in the same order, so a texture's current settings
            // come out alongside where they would be set.
            outputs = new ParamDefinition[]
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
                    Description = "Name"
                }),

                new ParamDefinition(new Param_ModelTextureSlot
                {
                    Name = "Colour 1",
                    NickName = "C1",
                    Description = "The first colour of the wave texture"
                }),

                new ParamDefinition(new Param_ModelTextureSlot
                {
                    Name = "Colour 2",
                    NickName = "C2",
                    Description = "The second colour of the wave texture"
                }),

                new ParamDefinition(new Param_Boolean
                {
                    Name = "Swap Colours",
                    NickName = "Sc",
                    Description = "Swap colours"
                }),

                new ParamDefinition(new Param_Boolean
                {
                    Name = "Super Sample",
                    NickName = "Ss",
                    Description = "Super Sample"
                }),

                new ParamDefinition(new Param_Integer
                {
                    Name = "Wave Type",
                    NickName = "Wt",
                    Description = $"Wave Type: \r\n{$"{WaveType.Linear:D}) Linear\r\n"}{WaveType.Radial:D}) Radial"
                }),

                new ParamDefinition(new Param_Number
                {
                    Name = "Contrast In",
                    NickName = "Ci",
                    Description = "Contrast In"
                }),

                new ParamDefinition(new Param_Number
                {
                    Name = "Contrast Out",
                    NickName = "Co",
                    Description = "Contrast Out"
                }),

                new ParamDefinition(new Param_ModelTextureSlot
                {
                    Name = "Spacing",
                    NickName = "S",
                    Description = "Spacing. If a number is passed into this parameter, the spacing will be 'By Value' and calculated between 0 and 1. If a texture is passed in, its values determine the spacing."
                })
            };
        }

        #endregion Static Constructors
    }
}
