/*
 * Builds or edits a Rhino texture mapping of the custom-mesh kind. An optional incoming mapping is
 * first converted to an attributes object, or a new one is created. The mapping type is then
 * forced to a mesh mapping primitive, and placeholder texture space and capping values are set.
 * Only the inputs that were actually supplied overwrite the copied values. The attributes are then
 * turned back into a model texture mapping, and each output reads one property of that result.
 * VariableParameterMaintenance attaches named values to the Projection input so it can be picked
 * from the enum.
 */
using System;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Parameters;
using GH_IO.Serialization;

using Rhino.Render;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using Rhino.FileIO;

using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;

using IOComponents.Properties;

namespace IOComponents.Rhinoceros.Render
{
    /// <summary>
    /// Exposes the custom-mesh mapping attributes through the input and output tables below, which
    /// SolveInstance walks by position.
    /// </summary>
    public class Component_TextureMappingCustomMesh : ZuiComponent
    {
        #region Global Properties
        public override GH_Exposure Exposure
        {
            // Places the component in the seventh section of its panel and flags it as obscure.
            get { return GH_Exposure.septenary | GH_Exposure.obscure; }
        }

        public override Guid ComponentGuid
        {
            // Fixed identifier that saved Grasshopper definitions use to find this component, so
            // it must not change.
            get { return new Guid("{5cd21a88-4625-4cba-9687-d0295e2a7602}"); }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get { return Resources.UVMapping_CustomMesh_24x24; }
        }
        #endregion

        #region Instance Members
        public Component_TextureMappingCustomMesh() : base("Custom Mesh Texture Mapping", "Mesh Mapping", "Modify or inspect the attributes of a custom texture mapping", ModuleOptions.ComponentsCategory, ModuleOptions.ObjectRenderAttributes) { }
        #endregion
        #region Inputs & Outputs
        /// <summary>
        /// SolveInstance reads these definitions by incrementing index, so their order must match
        /// the order and types of its TryGetData calls. The Projection description uses the D
        /// format so the listed numbers come from the enum itself.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelTextureMapping()
            {
                Name = "Texture Mapping",
                NickName = "Tm",
                Description = "The object texture mapping",
                Optional = true
            },  ParamRelevance.Binding),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Channel",
                NickName = "Ch",
                Description = "The mapping channel",
                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_String()
            {
                Name = "Name",
                NickName = "N",
                Description = "The name of the texture mapping",
                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Mesh()
            {
                Name = "Mesh",
                NickName = "M",
                Description ="The mesh geometry to use as a custom mapping object.",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Projection",
                NickName = "P",
                Description =
                    "Projection type: \r\n" +
                    $"{Projection.ClosestPoint:D}) Closest Point\r\n" +
                    $"{Projection.Ray:D}) Ray",
                Optional = true
            }, ParamRelevance.Secondary)
        };

        /// <summary>
        /// Mirrors the inputs in the same order, which is the order SolveInstance writes them. The
        /// Mesh output is hidden so its geometry is not previewed.
        /// </summary>
        static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_ModelTextureMapping()
            {
                Name = "Texture Mapping",
                NickName = "Tm",
                Description = "The object texture mapping"
            },  ParamRelevance.Binding),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Channel",
                NickName = "Ch",
                Description = "The mapping channel",
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_String()
            {
                Name = "Name",
                NickName = "N",
                Description = "The name of the texture mapping"
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Mesh()
            {
                Name = "Mesh",
                NickName = "M",
                Description ="The mesh geometry to use as a custom mapping object.",
                Hidden = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Projection",
                NickName = "P",
                Description =
                    "Projection type: \r\n" +
                    $"{Projection.ClosestPoint:D}) Closest Point\r\n" +
                    $"{Projection.Ray:D}) Ray"
            }, ParamRelevance.Secondary)
        };

        protected override ParamDefinition[] Inputs
        {
            get { return inputs; }
        }

        protected override ParamDefinition[] Outputs
        {
            get { return outputs; }
        }
        #endregion

        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();

            // Looks up the parameter by name because it may not be present, in which case the
            // index is negative and nothing is done.
            var projIndex = Params.IndexOfInputParam("Projection");
            if (projIndex >= 0)
            {
                if (Params.Input[projIndex] is Param_Integer param)
                {
                    // Clears the named values first so that repeated maintenance calls do not add
                    // duplicate entries.
                    param.ClearNamedValues();
                    param.AddNamedValue("Closest Point", (int)Projection.ClosestPoint);
                    param.AddNamedValue("Ray", (int)Projection.Ray);
                }
            }
        }

        #region Solver
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Access inputs
            int j = 0;
            // Each read takes the name of the next definition in inputs, and a false result ends
            // the solve before any output is set.
            if (!TryGetData(DA, inputs[j++].Param.Name, out ModelTextureMapping textureMapping)) return;
            if (!TryGetData(DA, inputs[j++].Param.Name, out int? channel)) return;
            if (!TryGetData(DA, inputs[j++].Param.Name, out string name)) return;
            if (!TryGetData(DA, inputs[j++].Param.Name, out GH_Mesh geometry)) return;
            // The integer arrives as a nullable Projection and is validated next: a value that is
            // not a defined member, or is below ClosestPoint, produces a warning and stops the
            // solve.
            if (!TryGetData(DA, inputs[j++].Param.Name, out Projection? projection)) return;

            // Validate inputs
            if (projection.HasValue) if (!Enum.IsDefined(typeof(Projection), projection) || projection < Projection.ClosestPoint) { AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "The projection type is invalid."); return; }

            // Set attributes
            var attributes = textureMapping?.ToAttributes() ?? new ModelTextureMapping.Attributes();
            // Forced regardless of the incoming mapping's kind, so a mapping of another type that
            // is fed in comes out as a mesh mapping that keeps its name and channel.
            attributes.MappingType = Rhino.Render.TextureMappingType.MeshMappingPrimitive;

            // TextureSpace and Capped don't apply to custom meshes, but they must have some value to 
            // avoid errors while creating the data holder.
            attributes.TextureSpace = Rhino.Render.TextureSpace.Single;
            attributes.Capped = false;

            // Variable or default values
            if (name != null) attributes.Name = name;
            // Supplied inputs override values copied from the incoming mapping, and unsupplied
            // inputs leave those values, or the defaults, in place.
            if (channel.HasValue) attributes.Channel = channel;
            if (projection.HasValue) attributes.Projection = projection;
            // A missing or invalid mesh is ignored, and the existing geometry is kept. The mesh is
            // duplicated so that the mapping does not hold the same instance as the input.
            if (geometry?.IsValid ?? false) attributes.Geometry = geometry.Value.DuplicateMesh();

            // Pass the attributes to the texture mapping object.
            textureMapping = attributes.ToModelData() as ModelTextureMapping;

            // Set the outputs.
            j = 0;
            // If ToModelData does not produce a ModelTextureMapping, the cast yields null and
            // every output below receives null through the conditional access.
            TrySetData(DA, outputs[j++].Param.Name, () => textureMapping);
            TrySetData(DA, outputs[j++].Param.Name, () => textureMapping?.Channel);
            TrySetData(DA, outputs[j++].Param.Name, () => textureMapping?.Name);
            // Yields null when the stored geometry is not a Mesh.
            TrySetData(DA, outputs[j++].Param.Name, () => textureMapping?.Geometry as Mesh);
            TrySetData(DA, outputs[j++].Param.Name, () => textureMapping?.Projection);
        }
        #endregion
    }
}
