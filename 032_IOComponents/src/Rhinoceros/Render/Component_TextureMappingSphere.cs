/*
 * Builds or edits a spherical texture mapping from optional inputs. An existing mapping supplies
 * the starting attributes, and the channel, name and projection inputs override them. A sphere
 * surface sets the offset, size and rotation. Every solve forces the sphere mapping type, a single
 * texture space and no capping, then converts the attributes back into a mapping and sends its
 * parts to the outputs. SolveInstance reads the static input and output definitions by position,
 * so their order must match the order of the TryGetData and TrySetData calls.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino.Geometry;
using Rhino.Render;
using System;
using System.Drawing;

namespace IOComponents.Rhinoceros.Render
{
	public class Component_TextureMappingSphere : ZuiComponent
	{
		/// <summary>
		/// Shared by every instance. SolveInstance walks these in array order through inIndex, so
		/// inserting or reordering an entry changes which name each typed TryGetData call asks for.
		/// </summary>
		private static readonly ParamDefinition[] inputs = {
			new ParamDefinition(
				new Param_ModelTextureMapping
				{
					Name = "Texture Mapping",
					NickName = "Tm",
					Description = "The object texture mapping",
					Optional = true
				},
				ParamRelevance.Binding
			),
			new ParamDefinition(
				new Param_Integer
				{
					Name = "Channel",
					NickName = "Ch",
					Description = "The mapping channel",
					Optional = true
				},
				ParamRelevance.Secondary
			),
			new ParamDefinition(
				new Param_String
				{
					Name = "Name",
					NickName = "N",
					Description = "The name of the texture mapping",
					Optional = true
				},
				ParamRelevance.Secondary
			),
			new ParamDefinition(
				new Param_Surface
				{
					Name = "Sphere",
					NickName = "S",
					Description = "The sphere geometry in world space used to define a spherical coordinate system. " +
								  "The longitude parameter maps (0,2pi) to texture \"u\" (0,1). " +
								  "The latitude parameter maps (-pi/2,+pi/2) to texture \"v\" (0,1). " +
								  "The radial parameter maps (0,r) to texture \"w\" (0,1).",
					Optional = true
				},
				ParamRelevance.Primary
			),
			new ParamDefinition(
				new Param_Integer
				{
					Name = "Projection",
					NickName = "P",
					Description = $"Projection type: \r\n{Projection.ClosestPoint:D}) Closest Point\r\n{Projection.Ray:D}) Ray",
					Optional = true
				},
				ParamRelevance.Secondary
			)
		};

		private static readonly ParamDefinition[] outputs = {
			new ParamDefinition(
				new Param_ModelTextureMapping
				{
					Name = "Texture Mapping",
					NickName = "Tm",
					Description = "The object texture mapping"
				},
				ParamRelevance.Binding
			),
			new ParamDefinition(
				new Param_Integer
				{
					Name = "Channel",
					NickName = "Ch",
					Description = "The mapping channel"
				},
				ParamRelevance.Secondary
			),
			new ParamDefinition(
				new Param_String
				{
					Name = "Name",
					NickName = "N",
					Description = "The name of the texture mapping"
				},
				ParamRelevance.Secondary
			),
			new ParamDefinition(
				new Param_Surface
				{
					Name = "Sphere",
					NickName = "S",
					Description = "The sphere geometry in world space used to define a spherical coordinate system. " +
								  "The longitude parameter maps (0,2pi) to texture \"u\" (0,1). " +
								  "The latitude parameter maps (-pi/2,+pi/2) to texture \"v\" (0,1). " +
								  "The radial parameter maps (0,r) to texture \"w\" (0,1).",
					Hidden = true
				},
				ParamRelevance.Primary
			),
			new ParamDefinition(
				new Param_Integer
				{
					Name = "Projection",
					NickName = "P",
					Description = $"Projection type: \r\n{Projection.ClosestPoint:D}) Closest Point\r\n{Projection.Ray:D}) Ray"
				},
				ParamRelevance.Secondary
			)
		};

		public override GH_Exposure Exposure =>
			GH_Exposure.septenary | GH_Exposure.obscure;

		public override Guid ComponentGuid =>
			new Guid("{68b61393-78e3-4a50-bb58-d2f7eb758983}");

		protected override Bitmap Icon =>
			Properties.Resources.UVMapping_Sphere_24x24;

		public Component_TextureMappingSphere() : base("Sphere Texture Mapping", "Sphere Mapping", "Modify or inspect the attributes of a sphere texture mapping", ModuleOptions.ComponentsCategory, ModuleOptions.ObjectRenderAttributes)
		{
		}

		protected override ParamDefinition[] Inputs =>
			inputs;

		protected override ParamDefinition[] Outputs =>
			outputs;

		public override void VariableParameterMaintenance()
		{
			base.VariableParameterMaintenance();

			// The parameter is found by name, not by position. If Projection has been removed or
			// is not an integer parameter, nothing is changed.
			var projectionIndex = Params.IndexOfInputParam("Projection");

			if (projectionIndex >= 0)
			{
				if (Params.Input[projectionIndex] is Param_Integer projection)
				{
					// Cleared first so repeated maintenance calls replace the two named values
					// instead of adding them again.
					projection.ClearNamedValues();

					projection.AddNamedValue(@"Closest Point", (int)Projection.ClosestPoint);
					projection.AddNamedValue("Ray", (int)Projection.Ray);
				}
			}
		}

		protected override void SolveInstance(IGH_DataAccess DA)
		{
			int inIndex = 0;

			// If TryGetData reports failure, the solve stops before any output is set. inIndex
			// advances once per call, so the five reads follow the inputs array.
			if (!TryGetData(DA, inputs[inIndex++].Param.Name, out ModelTextureMapping texMap))
				return;

			if (!TryGetData(DA, inputs[inIndex++].Param.Name, out int? channel))
				return;

			if (!TryGetData(DA, inputs[inIndex++].Param.Name, out string name))
				return;

			if (!TryGetData(DA, inputs[inIndex++].Param.Name, out Surface sphere))
				return;

			if (!TryGetData(DA, inputs[inIndex++].Param.Name, out Projection? projection))
				return;

			if (projection != null)
			{
				// Rejects integers that name no Projection member, and any defined member ordered
				// below ClosestPoint.
				if (!Enum.IsDefined(typeof(Projection), projection) || ((Projection)projection < Projection.ClosestPoint))
				{
					AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "The projection type is invalid.");
					return;
				}
			}

			// Starting from the incoming mapping's attributes keeps every value that no input
			// gives. With no mapping, a default attribute set is used.
			var attributes = texMap?.ToAttributes() ?? new ModelTextureMapping.Attributes();

			// These three are overwritten on every solve, whatever the incoming mapping held.
			attributes.MappingType = TextureMappingType.SphereMapping;
			attributes.TextureSpace = TextureSpace.Single;
			attributes.Capped = false;

			if (name != null)
				attributes.Name = name;

			if (channel != null)
				attributes.Channel = channel;

			if (projection != null)
				attributes.Projection = (Projection)projection;

			if (sphere != null)
			{
				if (sphere.TryGetSphere(out var geoSph))
				{
					// The bounding box is measured in the sphere's equatorial plane. For radius r,
					// each axis spans -r to r, and the box is centred on that plane.
					var geoBBox = sphere.GetBoundingBox(geoSph.EquatorialPlane);
					var mapBox = new Box(geoSph.EquatorialPlane, geoBBox);
					// Maps the box frame onto world XY. Decomposing that transform gives the
					// offset and rotation; its scale part is discarded because the size comes from
					// the box edges.
					var mapXform = Transform.PlaneToPlane(mapBox.Plane, Plane.WorldXY);
					mapXform.DecomposeTextureMapping(out var xyzOffset, out _, out var xyzRotation);

					attributes.XYZOffset = xyzOffset;
					// Each edge is the full box extent, so a sphere of radius 5 gives XYZSize (10,
					// 10, 10).
					attributes.XYZSize = new Vector3d(mapBox.X.Length, mapBox.Y.Length, mapBox.Z.Length);
					attributes.XYZRotation = xyzRotation;
				}
				else
				{
					// A surface that is not a sphere ends the solve with an error and no outputs.
					AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Input geometry is not a sphere.");
					return;
				}
			}

			// The as cast leaves texMap null if the converted data is not a ModelTextureMapping.
			// The null-conditional output lambdas then yield null.
			texMap = attributes.ToModelData() as ModelTextureMapping;

			int outIndex = 0;
			TrySetData(DA, outputs[outIndex++].Param.Name, () => texMap);
			TrySetData(DA, outputs[outIndex++].Param.Name, () => texMap?.Channel);
			TrySetData(DA, outputs[outIndex++].Param.Name, () => texMap?.Name);
			// Null when the mapping's geometry is not a Surface.
			TrySetData(DA, outputs[outIndex++].Param.Name, () => texMap?.Geometry as Surface);
			TrySetData(DA, outputs[outIndex++].Param.Name, () => texMap?.Projection);
		}
	}
}
