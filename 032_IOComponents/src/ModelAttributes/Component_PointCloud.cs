/*
 * Builds or edits a point cloud from an optional existing cloud and optional per-point lists of
 * locations, normals, colours, extra values and hidden flags, then outputs the cloud and each of
 * its attribute lists. SolveInstance reads the inputs with a running index into the inputs array
 * to get each parameter name, so the array order and the read order must match. The input cloud is
 * duplicated before any change, and supplied locations replace its points completely. Every
 * non-empty attribute list is checked against the point count before any point is written, and the
 * outputs are written with the same index scheme over the outputs array.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;
using System.Linq;

namespace IOComponents.ModelAttributes
{
    /// <summary>
    /// Inputs and outputs carry the same six kinds of data, so one instance can both take a cloud
    /// apart and rebuild it from lists.
    /// </summary>
    public class Component_PointCloud : ZuiComponent
    {
        /// <summary>
        /// SolveInstance reads these by position: Cloud, Locations, Normals, Colours, Extra,
        /// Hidden. Reordering the array changes which value each read gets. Every input is
        /// optional.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new( new Param_PointCloud()
            {
                Name = "Cloud",
                NickName = "Pc",
                Description = "Point Cloud",
                Optional = true
            }, ParamRelevance.Binding ),
            new( new Param_Point()
            {
                Name = "Locations",
                NickName = "L",
                Description = "The locations of the points in the point cloud",
                Access = GH_ParamAccess.list,
                Optional = true
            }  ),
            new( new Param_Vector()
            {
                Name = "Normals",
                NickName = "N",
                Description = "The normal vectors for the point cloud",
                Access = GH_ParamAccess.list,
                Optional = true
            }  ),
            new( new Param_Colour()
            {
                Name = "Colours",
                NickName = "C",
                Description = "The colours for the point cloud",
                Access = GH_ParamAccess.list,
                Optional = true
            }  ),
            new( new Param_Number()
            {
                Name = "Extra",
                NickName = "E",
                Description = "The extra value can be used to store a user-defined numeric value, such as intensity, with each point in the point cloud",
                Access = GH_ParamAccess.list,
                Optional = true
            }  ),
            new( new Param_Boolean()
            {
                Name = "Hidden",
                NickName = "H",
                Description = "The visibility flags for the point cloud.",
                Access = GH_ParamAccess.list,
                Optional = true
            }  )
        };
        /// <summary>
        /// These follow the same order as the inputs and are written by position in SolveInstance.
        /// The Locations output starts hidden.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new( new Param_PointCloud()
            {
                Name = "Cloud",
                NickName = "Pc",
                Description = "Point Cloud"
            }, ParamRelevance.Binding ),
            new( new Param_Point()
            {
                Name = "Locations",
                NickName = "L",
                Description = "The locations of the points in the point cloud",
                Access = GH_ParamAccess.list,
                Hidden = true
            }  ),
            new( new Param_Vector()
            {
                Name = "Normals",
                NickName = "N",
                Description = "The normal vectors for the point cloud",
                Access = GH_ParamAccess.list
            }  ),
            new( new Param_Colour()
            {
                Name = "Colours",
                NickName = "C",
                Description = "The colours for the point cloud",
                Access = GH_ParamAccess.list
            }  ),
            new( new Param_Number()
            {
                Name = "Extra",
                NickName = "E",
                Description = "The extra value can be used to store a user-defined numeric value, such as intensity, with each point in the point cloud",
                Access = GH_ParamAccess.list
            }  ),
            new( new Param_Boolean()
            {
                Name = "Hidden",
                NickName = "H",
                Description = "The visibility flags for the point cloud.",
                Access = GH_ParamAccess.list
            }  )
        };
        public override GH_Exposure Exposure => GH_Exposure.quarternary;

        public override Guid ComponentGuid => new Guid("{2835454d-dc77-459d-a4d4-8f66078d88ca}");
        protected override System.Drawing.Bitmap Icon => UIUtility.LoadSVG("PointCloudAttributes");

        public Component_PointCloud()
          : base("Point Cloud Attributes", "Point Cloud", "Point Cloud Attributes", "Vector", "Point")
        {
        }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Running position into the inputs array. Each read below takes the name at i and then
            // moves i on by one.
            int i = 0;
            // If this read reports failure, the solve ends with no output. A null cloud that gets
            // through is replaced further down by a new empty GH_PointCloud.
            if ( !TryGetData( DA, inputs [ i++ ].Param.Name, out GH_PointCloud m_pointCloud ) )
                return;

            // The results of these reads are not checked. Any list may come back null, and the
            // checks below treat null the same as an empty list.
            TryGetDataList<Point3d>( DA, inputs [ i++ ].Param.Name, out var locations );
            TryGetDataList<Vector3d>( DA, inputs [ i++ ].Param.Name, out var normals );
            TryGetDataList<Color>( DA, inputs [ i++ ].Param.Name, out var colours );
            TryGetDataList<double>( DA, inputs [ i++ ].Param.Name, out var extras );
            TryGetDataList<bool>( DA, inputs [ i++ ].Param.Name, out var hidden );

            // Works on a duplicate when a cloud was supplied, and otherwise starts from a new
            // empty wrapper.
            GH_PointCloud ptCloud = m_pointCloud?.DuplicatePointCloud() ?? new GH_PointCloud();

            // A non-empty Locations list discards the existing points together with their normals,
            // colours, values and flags, because the new PointCloud is built from locations alone.
            // An absent or empty list keeps the duplicated cloud as it is.
            ptCloud.Value = locations is not null && locations.Count() > 0 ? new PointCloud(locations) : ptCloud.Value;

            // Each attribute list must be empty, absent, or hold exactly one entry per point. For
            // example, 3 locations with 4 normals stops here with an error and no outputs. If the
            // cloud has no Value, the count compares against null and never matches, so any
            // non-empty list fails this check.
            if (normals is not null && normals.Count() > 0 && normals.Count() != ptCloud?.Value?.Count)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Must supply the same number of normal vectors as point locations");
                return;
            }

            if (colours is not null && colours.Count() > 0 && colours.Count() != ptCloud?.Value?.Count)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Must supply the same number of colours as point locations");
                return;
            }

            if (extras is not null && extras.Count() > 0 && extras.Count() != ptCloud?.Value?.Count)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Must supply the same number of extra values as point locations");
                return;
            }

            if (hidden is not null && hidden.Count() > 0 && hidden.Count() != ptCloud?.Value?.Count)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Must supply the same number of hidden values as point locations");
                return;
            }

            if (ptCloud?.Value is not null)
            {
                // Index that pairs each point with the list entry at the same position. The checks
                // above ensure every non-empty list has one entry per point.
                var id = 0;
                foreach (var pt in ptCloud?.Value)
                {
                    // An attribute is written when the cloud already carries it or a list was
                    // supplied. Without a list, existing normals that are invalid or Unset become
                    // Vector3d.Zero, while colours, values and flags are given back their own
                    // values.
                    if (ptCloud?.Value.ContainsNormals == true || (normals is not null && normals.Length > 0))
                        pt.Normal = normals is not null ? normals [ id ] : ( !pt.Normal.IsValid || pt.Normal == Vector3d.Unset ) ? Vector3d.Zero : pt.Normal;

                    if (ptCloud?.Value.ContainsColors == true || (colours is not null && colours.Length > 0))
                        pt.Color = colours is not null ? colours [ id ] : pt.Color;

                    if (ptCloud?.Value.ContainsPointValues == true || (extras is not null && extras.Length > 0))
                        pt.PointValue = extras is not null ? extras [ id ] : pt.PointValue;

                    if (ptCloud?.Value.ContainsHiddenFlags == true || (hidden is not null && hidden.Length > 0))
                        pt.Hidden = hidden is not null ? hidden [ id ] : pt.Hidden;

                    id++;
                }
            }

            // Restarts the position for the outputs array.
            i = 0;
            TrySetData( DA, outputs [ i++ ].Param.Name, () => ptCloud );

            // Every list is taken from the final cloud, so it shows supplied values merged with
            // whatever attributes the cloud kept.
            TrySetDataList( DA, outputs [ i++ ].Param.Name, () => ptCloud?.Value?.GetPoints() );
            TrySetDataList( DA, outputs [ i++ ].Param.Name, () => ptCloud?.Value?.GetNormals() );
            TrySetDataList( DA, outputs [ i++ ].Param.Name, () => ptCloud?.Value?.GetColors() );
            TrySetDataList( DA, outputs [ i++ ].Param.Name, () => ptCloud.Value?.GetPointValues() );
            // Hidden flags are collected by enumerating the points in order, one bool per point.
            TrySetDataList( DA, outputs [ i++ ].Param.Name, () => ptCloud.Value?.Select( x => x.Hidden ) );

        }
    }
}
