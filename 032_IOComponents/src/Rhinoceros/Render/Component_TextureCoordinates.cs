/*
 * Grasshopper component that takes a mesh and, if a point list is given, replaces its texture
 * coordinates with those points, then outputs the mesh and its resulting coordinates. The static
 * constructor defines the inputs and outputs once, and SolveInstance looks them up by parameter
 * name in the order they were declared. Without coordinates, the mesh passes through and its
 * existing coordinates are reported.
 */
using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;
using System.Linq;

using ZUIParam = IOComponents.ZuiComponent.ParamDefinition;
namespace IOComponents.Rhinoceros.Render
{
	public class Component_TextureCoordinates : ZuiComponent
	{
		#region UI
		public override GH_Exposure Exposure => GH_Exposure.senary | GH_Exposure.obscure;
		public override Guid ComponentGuid => new Guid("{2b4b1caa-1b57-4a0a-b543-6de92acff851}");
		protected override System.Drawing.Bitmap Icon => Properties.Resources.TextureCoordinates_24x24;

		static readonly ZUIParam[] inputs;
		protected override ZUIParam[] Inputs => inputs;
		static readonly ZUIParam[] outputs;
		protected override ZUIParam[] Outputs => outputs;

		public Component_TextureCoordinates()
			: base("Mesh Texture Coordinates", "Texture Coordinates", "Get or set the texture coordinates of a mesh", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory) { }
		#endregion

		static Component_TextureCoordinates()
		{
			inputs = new[]
			{
				new ZUIParam(new Param_Mesh()
				{
					Name = "Mesh",
					NickName = "M",
					Description = "Base mesh"
				}, ParamRelevance.Binding),
				new ZUIParam(new Param_Point()
				{
					Name = "Coordinates",
					NickName = "C",
					Description = "The list of 2D texture coordinates to assign to the mesh",
					Optional = true,
					Access = GH_ParamAccess.list
				}, ParamRelevance.Primary),
			};
			outputs = new[]
			{
				new ZUIParam(new Param_Mesh()
				{
					Name = "Mesh",
					NickName = "M",
					Description = "Base mesh"
				}, ParamRelevance.Binding),
				new ZUIParam(new Param_Point()
				{
					Name = "Coordinates",
					NickName = "C",
					Description = "The list of 2D texture coordinates assigned to the mesh",
					Access = GH_ParamAccess.list
				}, ParamRelevance.Primary),
			};
		}

		protected override void SolveInstance(IGH_DataAccess DA)
		{
			int iKey = 0;

			// Both key counters step through the static arrays in declaration order, so reordering
			// the parameters changes which name each call reads or writes.
			if (!TryGetData(DA, inputs[iKey++].Param.Name, out Mesh baseMesh))
				return;
			TryGetDataList(DA, inputs[iKey++].Param.Name, out Point3d[] coordinateList);

			// An invalid mesh leaves both outputs unset.
			if (!baseMesh.IsValid)
				return;

			// Edits go to a duplicate so the incoming mesh is not modified.
			var mesh = baseMesh.DuplicateMesh();

			if (coordinateList is not null && coordinateList.Length > 0)
			{
				mesh.TextureCoordinates.Clear();
				for (int i = 0; i < mesh.Vertices.Count; ++i)
				{
					// The list is cycled across vertices. With 5 vertices and 2 coordinates, the
					// vertices take indices 0, 1, 0, 1, 0.
					var index = GH_MathUtil.WrapInteger(i, coordinateList.Length);

					mesh.TextureCoordinates.Add(coordinateList[index]);
				}
			}

			int oKey = 0;

			TrySetData(DA, outputs[oKey++].Param.Name, () => mesh);
			// This reads the duplicate, so it reports either the newly assigned coordinates or the
			// mesh's original ones.
			TrySetDataList<Point2f>(DA, outputs[oKey++].Param.Name, () => mesh.TextureCoordinates.ToArray());
		}
	}
}
