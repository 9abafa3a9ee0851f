/*
 * Builds or edits a Rhino point cloud from an optional input cloud plus optional per-point lists
 * of locations, normals, colours, hidden flags and extra values, then splits the result back into
 * those lists. SolveInstance reads the inputs and sizes a new cloud to the longest of the lists
 * and the input cloud. It then writes each supplied attribute per point through the Set* helpers,
 * which turn missing or invalid entries into sentinel values. The Get* helpers turn those same
 * sentinels back into null items, so each output list has one entry per point. When no list input
 * is given, the input cloud passes through unchanged.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Rhino;
using Rhino.Geometry;

namespace IOComponents.Rhinoceros.PointClouds
{
    /// <summary>
    /// Component to edit point cloud data
    /// </summary>
    public class Component_PointCloud : ZuiComponent
    {
        #region Parameters
        /// <summary>The parameter definitions of the inputs</summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_PointCloud()
            {
                Name = "Cloud",
                NickName = "Pc",
                Description = "Point Cloud",
                Optional = true
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Point()
            {
                Name = "Locations",
                NickName = "L",
                Description = "The locations of the points in the point cloud",
                Access = GH_ParamAccess.list,
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Vector()
            {
                Name = "Normals",
                NickName = "N",
                Description = "The normal vectors for the point cloud",
                Access = GH_ParamAccess.list,
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Colour()
            {
                Name = "Colours",
                NickName = "C",
                Description = "The colours for the point cloud",
                Access = GH_ParamAccess.list,
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "Hidden",
                NickName = "H",
                Description = "The visibility flags for the point cloud.",
                Access = GH_ParamAccess.list,
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number()
            {
                Name = "Extra",
                NickName = "E",
                Description = "The extra value can be used to store a user-defined numeric value, such as intensity, with each point in the point cloud",
                Access = GH_ParamAccess.list,
                Optional = true
            }, ParamRelevance.Secondary)
        };
        
        /// <summary>The parameter definitions of the outputs</summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_PointCloud()
            {
                Name = "Cloud",
                NickName = "Pc",
                Description = "Point Cloud"
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Point()
            {
                Name = "Locations",
                NickName = "L",
                Description = "The locations of the points in the point cloud",
                Access = GH_ParamAccess.list,
                Hidden = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Vector()
            {
                Name = "Normals",
                NickName = "N",
                Description = "The normal vectors for the point cloud",
                Access = GH_ParamAccess.list
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Colour()
            {
                Name = "Colours",
                NickName = "C",
                Description = "The colours for the point cloud",
                Access = GH_ParamAccess.list
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Boolean()
            {
                Name = "Hidden",
                NickName = "H",
                Description = "The visibility flags for the point cloud.",
                Access = GH_ParamAccess.list
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number()
            {
                Name = "Extra",
                NickName = "E",
                Description = "The extra value can be used to store a user-defined numeric value, such as intensity, with each point in the point cloud",
                Access = GH_ParamAccess.list
            }, ParamRelevance.Secondary)
        };
        #endregion

        #region Base overrides
        /// <inheritdoc/>
        public override GH_Exposure Exposure => GH_Exposure.quarternary;

        /// <inheritdoc/>
        public override Guid ComponentGuid => new Guid("{2835454D-DC77-459D-A4D4-8F66078D88CA}");

        /// <inheritdoc/>
        protected override Bitmap Icon => BitmapExtension.LoadSVG("PointCloudAttributes");

        /// <summary>
        /// Initializes a new instance of the Component_PointCloud class.
        /// </summary>
        public Component_PointCloud()
            : base("Point Cloud Attributes", "Point Cloud",
                "Point Cloud Attributes",
                "Vector", "Point")
        {
        }

        /// <inheritdoc/>
        protected override ParamDefinition[] Inputs => inputs;

        /// <inheritdoc/>
        protected override ParamDefinition[] Outputs => outputs;

        /// <inheritdoc/>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            #region Inputs
            // inputIndex walks the inputs array in declaration order, so these reads must stay in
            // the same order as the array entries or they will fetch the wrong parameter.
            int inputIndex = 0;
            // If the cloud read reports failure, the component stops with no outputs; a successful
            // read can still leave cloudInput null, which later steps handle with null-conditional
            // access.
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_PointCloud cloudInput)) return;
            // Each list may come back null; null means "leave this attribute alone", while an
            // empty list is treated as a supplied but empty input.
            TryGetDataList(DA, inputs[inputIndex++].Param.Name, out List<GH_Point> locationsInput);
            TryGetDataList(DA, inputs[inputIndex++].Param.Name, out List<GH_Vector> normalsInput);
            TryGetDataList(DA, inputs[inputIndex++].Param.Name, out List<GH_Colour> coloursInput);
            TryGetDataList(DA, inputs[inputIndex++].Param.Name, out List<GH_Boolean> hiddenInput);
            TryGetDataList(DA, inputs[inputIndex++].Param.Name, out List<GH_Number> extraInput);
            #endregion

            #region Solution
            // Default result is the input cloud itself, used whenever no list input at all was
            // supplied.
            GH_PointCloud cloudOutput = cloudInput;
            // MaxCount yields null only when all five lists are null, and a lifted comparison of
            // null with 0 is false, so the rebuild is skipped in that case; any non-null list,
            // even an empty one, enters the block.
            int? maxCount = MaxCount(locationsInput, normalsInput, coloursInput, extraInput, hiddenInput);
            if (maxCount >= 0)
            {
                // The cloud size is the largest of the list lengths and the input cloud's point
                // count, e.g. locations 3, normals 5, input cloud 4 gives 5 points.
                maxCount = Math.Max(maxCount.Value, cloudInput?.Value?.Count ?? 0);
                // Create output point cloud
                PointCloud cloud;
                if (locationsInput != null) // Use locations input if provided
                {
                    // Given locations replace the cloud's positions; null items become
                    // Point3d.Unset and the list is padded with Unset up to maxCount, e.g. 3
                    // locations with maxCount 5 appends 2 unset points.
                    cloud = new PointCloud
                    (
                        locationsInput.Select(x => x?.Value ?? Point3d.Unset).Concat
                        (
                            Enumerable.Repeat(Point3d.Unset, maxCount.Value - locationsInput.Count)
                        )
                    );
                }
                else if (cloudInput?.Value == null) // No input cloud and no locations, default to create unset points
                {
                    // With only attribute lists, e.g. 4 colours and nothing else, the cloud is 4
                    // unset points that just carry the attributes.
                    cloud = new PointCloud(Enumerable.Repeat(Point3d.Unset, maxCount.Value));
                }
                else // Copy point locations from input point cloud
                {
                    // When the size is unchanged, the whole input cloud is copied so attributes
                    // not overwritten below carry over.
                    if (cloudInput.Value.Count == maxCount)
                    {
                        cloud = new PointCloud(cloudInput.Value);
                    }
                    else
                    {
                        // When a list is longer than the input cloud, the cloud is rebuilt from
                        // its locations only and padded with unset points; its existing normals,
                        // colours, flags and values are not carried into this new cloud.
                        cloud = new PointCloud
                        (
                            cloudInput.Value.Select(x => x.Location).Concat
                            (
                                Enumerable.Repeat(Point3d.Unset, maxCount.Value - cloudInput.Value.Count)
                            )
                        );
                    }
                }
                // Add error to conflicting inputs
                if (normalsInput != null && normalsInput.Count != cloud.Count) AddRuntimeMessage
                (
                    normalsInput.Count == 0 ? GH_RuntimeMessageLevel.Error : GH_RuntimeMessageLevel.Warning,
                    $"Number of normal vectors and point locations do not match"
                );
                // As with normals, a count mismatch does not stop the solution: an empty list
                // raises an Error, a non-empty list of the wrong length only a Warning, and the
                // cloud is still produced.
                if (coloursInput != null && coloursInput.Count != cloud.Count) AddRuntimeMessage
                (
                    coloursInput.Count == 0 ? GH_RuntimeMessageLevel.Error : GH_RuntimeMessageLevel.Warning,
                    $"Number of colours and point locations do not match"
                );
                if (extraInput != null && extraInput.Count != cloud.Count) AddRuntimeMessage
                (
                    extraInput.Count == 0 ? GH_RuntimeMessageLevel.Error : GH_RuntimeMessageLevel.Warning,
                    $"Number of extra values and point locations do not match"
                );
                if (hiddenInput != null && hiddenInput.Count != cloud.Count) AddRuntimeMessage
                (
                    hiddenInput.Count == 0 ? GH_RuntimeMessageLevel.Error : GH_RuntimeMessageLevel.Warning,
                    $"Number of hidden values and point locations do not match"
                );
                // Clear flags that will be set by other inputs
                if (normalsInput != null) cloud.ClearNormals();
                // Clearing happens for any non-null list, including an empty one, so an empty
                // input wipes that attribute from the result.
                if (coloursInput  != null) cloud.ClearColors();
                if (extraInput != null) cloud.ClearPointValues();
                if (hiddenInput != null) cloud.ClearHiddenFlags();
                // Only if at least one additional input was set
                if ((MaxCount(normalsInput, coloursInput, extraInput, hiddenInput) ?? 0) > 0)
                {
                    // Iterate through items in point cloud
                    int index = 0;
                    // index follows the enumeration position so the i-th list entry is applied to
                    // the i-th point.
                    foreach (var item in cloud)
                    {
                        // An attribute is only written when its list has items; short lists pass
                        // null for the remaining points, which the Set* helpers turn into
                        // defaults, and entries past the cloud's count are ignored. E.g. 2 normals
                        // on 4 points leaves points 2 and 3 with Vector3d.Unset.
                        if (normalsInput?.Count > 0) item.Normal = SetNormal(index < normalsInput.Count ? normalsInput[index]?.Value : null);
                        if (coloursInput?.Count > 0) item.Color = SetColor(index < coloursInput.Count ? coloursInput[index]?.Value : null);
                        if (hiddenInput?.Count > 0) item.Hidden = SetHidden(index < hiddenInput.Count ? hiddenInput[index]?.Value : null);
                        if (extraInput?.Count > 0) item.PointValue = SetPointValue(index < extraInput.Count ? extraInput[index]?.Value : null);
                        // Must advance once per point, including points where no attribute was
                        // written.
                        index++;
                    }
                }
                // Set cloud output
                cloudOutput = new GH_PointCloud(cloud);
            }
            #endregion

            #region Outputs
            // cloudOutput is null only when the input cloud was null and no lists were given; then
            // nothing is output.
            if (cloudOutput != null)
            {
                // outputIndex walks the outputs array, so these writes must keep the declaration
                // order.
                int outputIndex = 0;
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => cloudOutput);
                // Each derived list yields exactly one item per point, with null where a location
                // or attribute is unset, keeping all outputs index-aligned with the cloud.
                TrySetDataList(DA, outputs[outputIndex++].Param.Name, () => GetPoints(cloudOutput.Value));
                TrySetDataList(DA, outputs[outputIndex++].Param.Name, () => GetNormals(cloudOutput.Value));
                TrySetDataList(DA, outputs[outputIndex++].Param.Name, () => GetColors(cloudOutput.Value));
                TrySetDataList(DA, outputs[outputIndex++].Param.Name, () => GetHidden(cloudOutput.Value));
                TrySetDataList(DA, outputs[outputIndex++].Param.Name, () => GetPointValues(cloudOutput.Value));
            }
            #endregion
        }
        #endregion

        #region Functions
        /// <summary>
        /// Processes input and returns a valid normal vector
        /// </summary>
        /// <param name="value">Value to use</param>
        /// <returns>Valid normal vector</returns>
        private static Vector3d SetNormal(Vector3d? value)
        {
            // A missing or invalid vector becomes Vector3d.Unset, which GetNormals later reports
            // as null.
            if (value != null)
            {
                if (value.Value.IsValid)
                {
                    return value.Value;
                }
            }
            return Vector3d.Unset;
        }

        /// <summary>
        /// Processes input and returns a valid color
        /// </summary>
        /// <param name="value">Value to use</param>
        /// <returns>Valid color</returns>
        private static Color SetColor(Color? value)
        {
            if (value != null)
            {
                // An ARGB value of 0 (fully transparent black, also what an empty Color gives)
                // counts as no colour and is replaced with ModelColors.ColorNone, the same value
                // GetColors maps back to null.
                if (value.Value.ToArgb() != 0)
                {
                    return value.Value;
                }
            }
            return ModelColors.ColorNone;
        }

        /// <summary>
        /// Processes input and returns a valid point value
        /// </summary>
        /// <param name="value">Value to use</param>
        /// <returns>Valid point value</returns>
        private static double SetPointValue(double? value)
        {
            if (value != null)
            {
                // RhinoMath.IsValidDouble rejects values such as NaN; anything rejected becomes
                // NaN, which GetPointValues reports as null.
                if (RhinoMath.IsValidDouble(value.Value))
                {
                    return value.Value;
                }
            }
            return double.NaN;
        }

        /// <summary>
        /// Processes input and returns a valid hidden flag
        /// </summary>
        /// <param name="value">Value to use</param>
        /// <returns>Valid hidden flag</returns>
        private static bool SetHidden(bool? value)
        {
            if (value != null)
            {
                return value.Value;
            }
            // A missing flag leaves the point visible.
            return false;
        }

        /// <summary>
        /// Retrieves the points in the point cloud
        /// </summary>
        /// <param name="cloud">Point cloud to use</param>
        /// <returns>Enumerable of points</returns>
        private static IEnumerable<GH_Point> GetPoints(PointCloud cloud)
        {
            foreach (PointCloudItem item in cloud)
            {
                var location = item.Location;
                // Invalid locations, such as the Unset padding added in SolveInstance, become null
                // items instead of being dropped, so indices stay aligned.
                yield return location.IsValid ? new GH_Point(location) : null;
            }
        }

        /// <summary>
        /// Retrieves the normal vectors in the point cloud
        /// </summary>
        /// <param name="cloud">Point cloud to use</param>
        /// <returns>Enumerable of vectors</returns>
        private static IEnumerable<GH_Vector> GetNormals(PointCloud cloud)
        {
            // Without stored normals the loop still yields Count nulls so the list lines up with
            // the points.
            if (cloud.ContainsNormals)
            {
                foreach (PointCloudItem item in cloud)
                {
                    var normal = item.Normal;
                    yield return normal.IsValid ? new GH_Vector(normal) : null;
                }
            }
            else
            {
                // Counts down from Count to 1, yielding exactly Count nulls; an empty cloud yields
                // none.
                for (int i = cloud.Count; i > 0; --i)
                {
                    yield return null;
                }
            }
        }

        /// <summary>
        /// Retrieves the colors in the point cloud
        /// </summary>
        /// <param name="cloud">Point cloud to use</param>
        /// <returns>Enumerable of colors</returns>
        private static IEnumerable<GH_Colour> GetColors(PointCloud cloud)
        {
            if (cloud.ContainsColors)
            {
                foreach (PointCloudItem item in cloud)
                {
                    var color = item.Color;
                    // ModelColors.ColorNone is the sentinel written by SetColor for missing
                    // colours, so it is reported as null rather than as a colour.
                    yield return color.ToArgb() != ModelColors.ColorNone.ToArgb() ? new GH_Colour(color) : null;
                }
            }
            else
            {
                for (int i = cloud.Count; i > 0; --i)
                {
                    yield return null;
                }
            }
        }

        /// <summary>
        /// Retrieves the hidden flags in the point cloud
        /// </summary>
        /// <param name="cloud">Point cloud to use</param>
        /// <returns>Enumerable of hidden flags</returns>
        private static IEnumerable<GH_Boolean> GetHidden(PointCloud cloud)
        {
            if (cloud.ContainsHiddenFlags)
            {
                foreach (PointCloudItem item in cloud)
                {
                    // Stored hidden flags are always reported as a value, never null, since
                    // SetHidden turns missing flags into false.
                    yield return new GH_Boolean(item.Hidden);
                }
            }
            else
            {
                for (int i = cloud.Count; i > 0; --i)
                {
                    yield return null;
                }
            }
        }

        /// <summary>
        /// Retrieves the point values (aka "extra") in the point cloud
        /// </summary>
        /// <param name="cloud">Point cloud to use</param>
        /// <returns>Enumerable of point values</returns>
        private static IEnumerable<GH_Number> GetPointValues(PointCloud cloud)
        {
            if (cloud.ContainsPointValues)
            {
                foreach (PointCloudItem item in cloud)
                {
                    var value = item.PointValue;
                    // NaN is the sentinel written by SetPointValue for missing or invalid values.
                    yield return !double.IsNaN(value) ? new GH_Number(value) : null;
                }
            }
            else
            {
                for (int i = cloud.Count; i > 0; --i)
                {
                    yield return null;
                }
            }
        }
        #endregion

        /// <summary>
        /// The largest count among the given lists, or null when none is given.
        /// </summary>
        static int? MaxCount(params System.Collections.ICollection[] lists)
        {
            // Null lists are skipped, so the result stays null only if all are null; an empty list
            // sets it to at least 0. E.g. (null, empty, 2 items) gives 2, (null, null) gives null.
            int? max = null;
            foreach (var list in lists)
                if (list != null)
                    max = Math.Max(max ?? 0, list.Count);
            return max;
        }
    }
}
