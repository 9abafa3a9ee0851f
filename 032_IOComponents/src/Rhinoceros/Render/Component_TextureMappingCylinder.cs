/*
 * Builds or edits a Rhino cylinder texture mapping from optional inputs. An incoming mapping is
 * converted to attributes, or new ones are created, and the type is forced to cylinder mapping.
 * Supplied name, channel, capping, projection and texture space values then overwrite the copied
 * values. When an extrusion is given, it must resolve to a finite cylinder. The plane at its
 * mid-height and its bounding box in that plane are decomposed into the offset, size and rotation
 * that are written to the attributes. The rebuilt mapping feeds the outputs, and the cylinder is
 * reconstructed as an extrusion that is capped according to the mapping's Capped value.
 */
using System;
using System.Linq;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Parameters;

using Rhino.Render;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;

using IOComponents.Properties;

using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Grasshopper;

namespace IOComponents.Rhinoceros.Render
{
    /// <summary>
    /// Exposes the cylinder mapping attributes, and SolveInstance walks its input and output tables
    /// by position.
    /// </summary>
    public class Component_TextureMappingCylinder : ZuiComponent
    {
        #region Global Properties
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.septenary | GH_Exposure.obscure; }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("{a5b5f260-125d-4faa-8a8b-31efbe5de0e1}"); }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get { return Resources.UVMapping_Cylinder_24x24; }
        }
        #endregion

        #region Instance Members
        public Component_TextureMappingCylinder() : base("Cylinder Texture Mapping", "Cylinder Mapping", "Modify or inspect the attributes of a cylinder texture mapping", ModuleOptions.ComponentsCategory, ModuleOptions.ObjectRenderAttributes) { }
        #endregion
        #region Inputs & Outputs
        /// <summary>
        /// SolveInstance reads these in array order with matching types (mapping, int, string,
        /// extrusion, bool, projection, texture space), so reordering them requires the same change
        /// there.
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
            new ParamDefinition(new Param_Extrusion()
            {
                Name = "Cylinder",
                NickName = "C",
                Description = "The cylinder geometry in world space used to define a cylindrical coordinate system. The angular parameter maps (0,2pi) to texture \"u\" (0,1), The height parameter maps (height[0],height[1]) to texture \"v\" (0,1), and the radial parameter maps (0,r) to texture \"w\" (0,1).",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "Capped",
                NickName = "C",
                Description = "If true, the box is treated as a finite capped cylinder",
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
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Texture Space",
                NickName = "Ts",
                Description =
                    "Texture space: \r\n" +
                    $"{TextureSpace.Single:D}) Single\r\n" +
                    $"{TextureSpace.Divided:D}) Divided",
                Optional = true
            }, ParamRelevance.Secondary)
        };

        /// <summary>
        /// Written in this order by SolveInstance. The cylinder output is hidden so it is not
        /// previewed.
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
            new ParamDefinition(new Param_Extrusion()
            {
                Name = "Cylinder",
                NickName = "C",
                Description = "The cylinder geometry in world space used to define a cylindrical coordinate system. The angular parameter maps (0,2pi) to texture \"u\" (0,1), The height parameter maps (height[0],height[1]) to texture \"v\" (0,1), and the radial parameter maps (0,r) to texture \"w\" (0,1).",
                Hidden = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "Capped",
                NickName = "C",
                Description = "If true, the box is treated as a finite capped cylinder"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Projection",
                NickName = "P",
                Description =
                    "Projection type: \r\n" +
                    $"{Projection.ClosestPoint:D}) Closest Point\r\n" +
                    $"{Projection.Ray:D}) Ray"
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Texture Space",
                NickName = "Ts",
                Description =
                    "Texture space: \r\n" +
                    $"{TextureSpace.Single:D}) Single\r\n" +
                    $"{TextureSpace.Divided:D}) Divided"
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

            // Adds enum-based named values to the Projection input when it is present, clearing
            // any old ones first so they do not pile up.
            var projIndex = Params.IndexOfInputParam("Projection");
            if (projIndex >= 0)
            {
                if (Params.Input[projIndex] is Param_Integer param)
                {
                    param.ClearNamedValues();
                    param.AddNamedValue("Closest Point", (int)Projection.ClosestPoint);
                    param.AddNamedValue("Ray", (int)Projection.Ray);
                }
            }

            // Does the same for Texture Space, using the Single and Divided members.
            var texSpaceIndex = Params.IndexOfInputParam("Texture Space");
            if (texSpaceIndex >= 0)
            {
                if (Params.Input[texSpaceIndex] is Param_Integer param)
                {
                    param.ClearNamedValues();
                    param.AddNamedValue("Single", (int)TextureSpace.Single);
                    param.AddNamedValue("Divided", (int)TextureSpace.Divided);
                }
            }
        }

        #region Solver
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Access inputs
            int j = 0;
            // Any failed read returns before anything is validated or output.
            if (!TryGetData(DA, inputs[j++].Param.Name, out ModelTextureMapping textureMapping)) return;  // Input
            if (!TryGetData(DA, inputs[j++].Param.Name, out int? channel)) return;                       // Variable optional
            if (!TryGetData(DA, inputs[j++].Param.Name, out string name)) return;                         // Locals
            if (!TryGetData(DA, inputs[j++].Param.Name, out Extrusion geometry)) return;                  // Primary optional
            if (!TryGetData(DA, inputs[j++].Param.Name, out bool? capped)) return;                        // Primary optional
            if (!TryGetData(DA, inputs[j++].Param.Name, out Projection? projection)) return;              // Secondary optional
            if (!TryGetData(DA, inputs[j++].Param.Name, out TextureSpace? textureSpace)) return;          // Secondary optional

            // Validate inputs
            if (projection.HasValue) if (!Enum.IsDefined(typeof(Projection), projection) || projection < Projection.ClosestPoint) { AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "The projection type is invalid."); return; }
            // Texture space is only checked for being a defined enum member, with no lower-bound
            // test as used for projection. An invalid value warns and stops the solve.
            if (textureSpace.HasValue) if (!Enum.IsDefined(typeof(TextureSpace), textureSpace)) { AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "The texture space value is invalid."); return; }

            // Set attributes
            var attributes = textureMapping?.ToAttributes() ?? new ModelTextureMapping.Attributes();
            // Overrides whatever type the incoming mapping had, while its other attributes are
            // kept.
            attributes.MappingType = TextureMappingType.CylinderMapping;

            // Variable or default values
            if (name != null) attributes.Name = name;
            if (channel.HasValue) attributes.Channel = channel;
            // Each assignment happens only for a supplied input, so unsupplied ones keep the
            // values from the incoming mapping.
            if (capped.HasValue) attributes.Capped = capped;
            if (projection.HasValue) attributes.Projection = projection;
            if (textureSpace.HasValue) attributes.TextureSpace = textureSpace;

            // Set IndependentAxes directly to data holder (more control over the independent axes)
            if (geometry != null)
            {
                // Uses the active document's absolute tolerance to decide whether the extrusion is
                // a finite cylinder.
                if (geometry.TryGetFiniteCylinder(out Cylinder cylinder, Instances.ActiveRhinoDoc.ModelAbsoluteTolerance))
                {
                    // Get the cylinder center and orientation
                    Plane center = cylinder.BasePlane;
                    // Moves the base plane half the total height along the unit axis, so a
                    // cylinder 10 units tall has its plane origin shifted 5 units toward the
                    // middle. The box built from it is then centred on the cylinder.
                    center.Transform(Transform.Translation(cylinder.Axis * (cylinder.TotalHeight * 0.5)));

                    // Compute the cylinder's local bbox
                    var bbox = geometry.GetBoundingBox(center);

                    // Create a box based on the cylinder
                    Box box = new Box(center, bbox);

                    // Get the world to box plane transform
                    Transform C = Transform.PlaneToPlane(box.Plane, Plane.WorldXY);
                    // The scale part of the decomposition is discarded, because the size is taken
                    // from the box extents instead.
                    C.DecomposeTextureMapping(out Vector3d xyzOffset, out Vector3d _, out Vector3d xyzRotation);

                    // Update the independent axes
                    attributes.XYZOffset = xyzOffset;
                    // Size comes from the box's interval lengths in the cylinder's own plane. For
                    // example, radius 2 and height 10 give about (4, 4, 10).
                    attributes.XYZSize = new Vector3d(box.X.Length, box.Y.Length, box.Z.Length);
                    attributes.XYZRotation = xyzRotation;
                }
                else
                {
                    // An extrusion that is not a finite cylinder stops the solve after this
                    // warning, so no outputs are set.
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Input geometry is not a cylinder."); return;
                }
            }

            // Pass the attributes to the texture mapping object.
            textureMapping = attributes.ToModelData() as ModelTextureMapping;

            // Set the outputs.
            j = 0;
            // If the conversion does not produce a ModelTextureMapping, the cast gives null and
            // every output is null.
            TrySetData(DA, outputs[j++].Param.Name, () => textureMapping);
            TrySetData(DA, outputs[j++].Param.Name, () => textureMapping?.Channel);
            TrySetData(DA, outputs[j++].Param.Name, () => textureMapping?.Name);
            // Rebuilds the cylinder as an extrusion only when the stored geometry is a Cylinder.
            // Both ends are capped only when Capped is true, with null treated as false, and any
            // other geometry outputs null.
            TrySetData(DA, outputs[j++].Param.Name, () => textureMapping?.Geometry is Cylinder cylinder ? Extrusion.CreateCylinderExtrusion(cylinder, textureMapping?.Capped == true, textureMapping?.Capped == true) : null);
            TrySetData(DA, outputs[j++].Param.Name, () => textureMapping?.Capped);
            TrySetData(DA, outputs[j++].Param.Name, () => textureMapping?.Projection);
            TrySetData(DA, outputs[j++].Param.Name, () => textureMapping?.TextureSpace);
        }
        #endregion
    }
}
