/*
 * Builds or edits a basic render environment from optional field inputs and reports its resulting
 * fields. SolveInstance reads the inputs in the order the inputs array declares them. When any
 * field input is set, it starts from the incoming environment's attributes, or from empty ones
 * when only a Name is given. It then creates a basic environment content with defaults if needed
 * and writes the supplied fields. ParseProjection and ProjectionToString map between the
 * projection enum and the string stored in the "background-projection" field, so the two must stay
 * in step.
 */
#region Usings

using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;

using Rhino;
using Rhino.DocObjects;
using BackgroundProjections = Rhino.Render.SimulatedEnvironment.BackgroundProjections;
using Rhino.Display;
using Rhino.Render;

using GH_IO.Serialization;
using Grasshopper;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;

#endregion

namespace IOComponents.Rhinoceros.Render
{
    public class Component_BasicEnvironment : ZuiComponent
    {
        #region PARAMS

        /// <summary>
        /// Order matters: SolveInstance reads these by an incrementing index, so reordering the
        /// array changes which variable receives which input.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelRenderEnvironment() { Name = "Environment", NickName = "Ev", Description = $"Basic Environment", Optional = true }, ParamRelevance.Binding),

            new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = $"Name", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Colour() { Name = "Background Colour", NickName = "Bc", Description = "Background Colour", Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer() { Name = "Projection", NickName = "P", Description = "Projection:\r\n"
                                                                                                        + $"{BackgroundProjections.Planar:D}) Planar\r\n"
                                                                                                        + $"{BackgroundProjections.Spherical:D}) Spherical\r\n"
                                                                                                        + $"{BackgroundProjections.Emap:D}) Environment Map (Emap)\r\n"
                                                                                                        + $"{BackgroundProjections.Box:D}) Box\r\n"
                                                                                                        + $"{BackgroundProjections.Automatic:D}) Automatic\r\n"
                                                                                                        + $"{BackgroundProjections.LightProbe:D}) Light Probe\r\n"
                                                                                                        + $"{BackgroundProjections.CubeMap:D}) Cube Map\r\n"
                                                                                                        + $"{BackgroundProjections.VerticalCrossCubeMap:D}) Vertical Cross Cube Map\r\n"
                                                                                                        + $"{BackgroundProjections.HorizontalCrossCubeMap:D}) Horizontal Cross Cube Map\r\n"
                                                                                                        + $"{BackgroundProjections.Hemispherical:D}) Hemispherical\r\n"
                , Optional = true }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelRenderTexture() { Name = "Texture", NickName = "T", Description = $"Texture", Optional = true }, ParamRelevance.Primary),
        };

        /// <summary>
        /// Read by the same incrementing-index pattern as the inputs, so the order here must match
        /// the five TrySetData calls in SolveInstance.
        /// </summary>
        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelRenderEnvironment() { Name = "Environment", NickName = "Ev", Description = $"Basic Environment" }, ParamRelevance.Binding),

            new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = $"Name" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Colour() { Name = "Background Colour", NickName = "Bc", Description = "Background Colour" }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer() { Name = "Projection", NickName = "P", Description = "Projection:\r\n"
                                                                                                        + $"{BackgroundProjections.Planar:D}) Planar\r\n"
                                                                                                        + $"{BackgroundProjections.Spherical:D}) Spherical\r\n"
                                                                                                        + $"{BackgroundProjections.Emap:D}) Environment Map (Emap)\r\n"
                                                                                                        + $"{BackgroundProjections.Box:D}) Box\r\n"
                                                                                                        + $"{BackgroundProjections.Automatic:D}) Automatic\r\n"
                                                                                                        + $"{BackgroundProjections.LightProbe:D}) Light Probe\r\n"
                                                                                                        + $"{BackgroundProjections.CubeMap:D}) Cube Map\r\n"
                                                                                                        + $"{BackgroundProjections.VerticalCrossCubeMap:D}) Vertical Cross Cube Map\r\n"
                                                                                                        + $"{BackgroundProjections.HorizontalCrossCubeMap:D}) Horizontal Cross Cube Map\r\n"
                                                                                                        + $"{BackgroundProjections.Hemispherical:D}) Hemispherical\r\n"
                                                                                                        }, ParamRelevance.Primary),
            new ParamDefinition(new Param_ModelRenderTexture() { Name = "Texture", NickName = "T", Description = $"Texture" }, ParamRelevance.Primary),
        };

        #endregion PARAMS

        #region COMPONENT

        public override GH_Exposure Exposure => GH_Exposure.tertiary | GH_Exposure.obscure;

        /// <summary>
        /// Grasshopper identifies the component type in saved definitions by this Guid, so changing
        /// it breaks loading of existing files that use the component.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{b1996f1b-0737-422e-9a0d-c04dfe2bd444}");

        protected override System.Drawing.Bitmap Icon => Properties.Resources.BasicEnvironment_24x24;

        #endregion COMPONENT

        public Component_BasicEnvironment() : base("Model Basic Environment", "Basic Environment", $"Model Basic Environment", ModuleOptions.ComponentsCategory, ModuleOptions.SceneSubcategory)
        {
        }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Incremented after each read so each call picks the next entry of the inputs array in
            // declaration order.
            int inputIndex = 0;

            // Get
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelRenderEnvironment envInput))
                return;

            // Return values are ignored here; each out value is instead tested for null or
            // HasValue below to decide whether that field was supplied.
            TryGetData(DA, inputs[inputIndex++].Param.Name, out String name);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out System.Drawing.Color? background);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out BackgroundProjections? projection);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelRenderTexture texture);

            // The two arguments can only be the same reference when both are null, so valid is
            // false only when neither an Environment nor a Name was supplied.
            bool valid = !ReferenceEquals(envInput, name);

            // When none of the four field inputs carries a value, this branch is skipped and
            // envInput flows to the outputs unchanged.
            if (AnyHasValue(name, background, projection, texture))
            {
                // With nothing to edit and no name to create one under, there is no environment to
                // build, so the component warns and produces no output.
                if (!valid && String.IsNullOrEmpty(name))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Assign a 'Name' to create a new environment,\r\nor use the 'Environment' input to modify an existing one.");
                    return;
                }

                // The name is checked only when one is given; an edit without a Name keeps
                // whatever name the incoming attributes carry.
                if (name != null && !ModelComponent.IsValidComponentName(name))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid environment name.");
                    return;
                }

                // The integer input can hold any value, for example 99, which maps to no enum
                // member and is rejected here before it reaches ProjectionToString.
                if (projection.HasValue && !Enum.IsDefined(typeof(BackgroundProjections), projection.Value))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Background projection type is not valid");
                    return;
                }

                // Starts from the incoming environment's attributes when there is one, otherwise
                // from a fresh attribute set that the name and fields below fill in.
                var envAttr = (envInput?.ToAttributes()) ?? new ModelRenderEnvironment.Attributes();

                if (name != null)
                    envAttr.Name = name;

                // Name-only edits skip this block and leave RenderEnvironment as it came from the
                // attributes.
                if (background.HasValue || projection.HasValue || texture != null)
                {
                    // A new environment is seeded with a white background and spherical projection
                    // so fields the user did not supply still hold values. For example, with only
                    // Name "Sky" and a red colour, the white is overwritten by red and the
                    // projection stays spherical.
                    if (envAttr.RenderEnvironment == null)
                    {
                        // Creates the content from the basic environment type id. The field names
                        // set below are the ones the output stage reads back.
                        envAttr.RenderEnvironment = RenderContentType.NewContentFromTypeId(ContentUuids.BasicEnvironmentType) as RenderEnvironment;
                        envAttr.RenderEnvironment.Fields.Set("background-color", Color4f.White);
                        envAttr.RenderEnvironment.Fields.Set("background-projection", ProjectionToString(BackgroundProjections.Spherical));
                    }

                    if (background.HasValue)
                    {
                        envAttr.RenderEnvironment.Fields.Set("background-color", new Color4f(background.Value));
                    }

                    if (projection.HasValue)
                    {
                        // Safe to pass straight through: the value was already validated against
                        // the enum, so ProjectionToString returns a non-null string here.
                        envAttr.RenderEnvironment.Fields.Set("background-projection", ProjectionToString(projection));
                    }

                    if (texture != null)
                    {
                        // Stored under the child slot name "texture", the same name
                        // GetChildTexture reads for the Texture output.
                        envAttr.RenderEnvironment.SetChild(texture.ToRenderTexture(), $"texture");
                    }
                }


                // Rebuilds model data from the edited attributes and replaces envInput, so the
                // outputs below report the modified values rather than the original input.
                envInput = envAttr.ToModelData() as ModelRenderEnvironment;
            }

            // Set
            if (envInput != null)
            {
                // Walks the outputs array in the same order its entries were declared.
                int outputIndex = 0;
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => valid ? envInput : null);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => envInput.Name);
                // The stored Color4f is converted back to a System.Drawing colour. The
                // null-conditional yields no colour when the field is absent.
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => envInput.GetFieldValue<Color4f>($"background-color", null)?.AsSystemColor());
                // Reads the stored projection string back through ParseProjection; an unrecognised
                // string gives null rather than a wrong enum value.
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => ParseProjection(envInput.GetFieldValue<String>($"background-projection", null)));
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => envInput.GetChildTexture($"texture"));
            }
        }

        #region PROJECTION

        /// <summary>
        /// Inverse of ProjectionToString. A null or unrecognised string falls to the default case
        /// and returns null, for example "Spherical" with a capital letter, since matching is
        /// case-sensitive.
        /// </summary>
        static BackgroundProjections? ParseProjection(String text)
        {
            switch (text)
            {
                case  "automatic": return BackgroundProjections.Automatic;
                case "lightprobe": return BackgroundProjections.LightProbe;
                case "spherical": return BackgroundProjections.Spherical;

                case "hemispherical": return BackgroundProjections.Hemispherical;
                case "box": return BackgroundProjections.Box;
                case "cubemap": return BackgroundProjections.CubeMap;
                case "planar": return BackgroundProjections.Planar;
                case "horizontal-cross-cubemap": return BackgroundProjections.HorizontalCrossCubeMap;
                case "vertical-cross-cubemap": return BackgroundProjections.VerticalCrossCubeMap;
                case "emap": return BackgroundProjections.Emap;
                default: return null;
            }
        }

        /// <summary>
        /// A null input, or a value matching none of the cases, returns null.
        /// </summary>
        static String ProjectionToString(BackgroundProjections? projection)
        {
            if (projection.HasValue)
            {
                switch (projection.Value)
                {
                    case BackgroundProjections.Automatic: return  "automatic";
                    case BackgroundProjections.LightProbe: return "lightprobe";
                    case BackgroundProjections.Spherical: return "spherical";

                    case BackgroundProjections.Hemispherical: return  "hemispherical";
                    case BackgroundProjections.Box: return  "box";
                    case BackgroundProjections.CubeMap: return  "cubemap";
                    case BackgroundProjections.Planar: return  "planar";
                    case BackgroundProjections.HorizontalCrossCubeMap: return  "horizontal-cross-cubemap";
                    case BackgroundProjections.VerticalCrossCubeMap: return  "vertical-cross-cubemap";
                    case BackgroundProjections.Emap: return  "emap";
                }
            }

            return null;
        }

        #endregion
    }
}
