/*
 * Builds a row of linear dimensions from where a set of curves crosses an axis line. SolveInstance
 * reads its inputs in the order of the inputs array and projects the axis onto the base plane. It
 * can rebuild that plane around the axis, then cuts the curves with a plane standing on the axis,
 * sorts the hits along it and dimensions each consecutive pair. Each solution gathers its axis
 * lines in Wires, which BeforeSolveInstance clears. DrawViewportWires draws those lines dashed,
 * with the points output, while the component is selected.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Rhino;
using Rhino.Collections;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;

namespace IOComponents.Rhinoceros.Annotations
{
	public class Component_SerialDimension : ZuiComponent
	{
		/// <summary>
		/// SolveInstance fetches these inputs by position through an incrementing index, so
		/// reordering or inserting an entry here needs the same change to its sequence of
		/// TryGetData calls.
		/// </summary>
		private static readonly ParamDefinition[] inputs = new ParamDefinition[]
		{
			new(new Param_Line { Name = "Line", NickName = "L", Description = "Line to intersect curves with." }),
			new(
				new Param_Curve { Name = "Curves", NickName = "C", Description = "Curves to intersect.", Access = GH_ParamAccess.list }
			),
			new(new Param_Number { Name = "Offset", NickName = "O", Description = "Offset for the base line." }.SetDefaultValue(0d)),
			new(new Param_Boolean { Name = "Extents", NickName = "E", Description = "Offset from extents.", }.SetDefaultValue(true)),
			new(new Param_Boolean { Name = "Aligned", NickName = "A", Description = "Aligned to the axis.\r\nWhen false dimensions are aligned with the Plane" }.SetDefaultValue(true)),
			new(
				new Param_Plane { Name = "Plane", NickName = "P", Description = "Plane that the annotations lie on.", Hidden = true }.SetDefaultValue(Plane.WorldXY)
			),
			new(new Param_String { Name = "Text Override", NickName = "T", Description = "Dimension text. If left empty the length of the dimension will be used.", Optional = true }, ParamRelevance.Secondary),
			new(new Param_ModelAnnotationStyle { Name = "Style", NickName = "As", Description = "The annotation style.", Optional = true }, ParamRelevance.Primary),
			new(new Param_AnnotationTextSettings { Name = "Text Settings", NickName = "Ts", Description = "Text Settings", Optional = true }, ParamRelevance.Secondary),
			new(new Param_AnnotationDimensionSettings { Name = "Dimension Settings", NickName = "Ds", Description = "Dimension Settings", Optional = true }, ParamRelevance.Secondary),
			new(new Param_AnnotationArrowSettings { Name = "Arrow Settings", NickName = "As", Description = "Arrow Settings", Optional = true }, ParamRelevance.Secondary),
			new(new Param_AnnotationUnitsSettings { Name = "Units Settings", NickName = "Us", Description = "Units Settings", Optional = true }, ParamRelevance.Secondary),
			new(new Param_AnnotationToleranceSettings { Name = "Tolerance Settings", NickName = "Ts", Description = "Tolerance Settings", Optional = true }, ParamRelevance.Secondary),
		};
		/// <summary>
		/// Read by position as well: DrawViewportWires expects the points parameter at index 1.
		/// </summary>
		private static readonly ParamDefinition[] outputs = new ParamDefinition[]
		{
			new(
				new Param_LinearDimension { Name = "Dimensions", NickName = "D", Description = "Linear dimensions", Access = GH_ParamAccess.list }, ParamRelevance.Binding
			),
			new(new Param_Point { Name = "Points", NickName = "P", Description = "Intersection points", Access = GH_ParamAccess.list, Hidden = true }, ParamRelevance.Secondary),
		};
		public override GH_Exposure Exposure => GH_Exposure.primary | GH_Exposure.obscure;
		public override Guid ComponentGuid => new Guid("{6451f29c-f6f5-4877-8259-b6a5c644e6e4}");
		protected override System.Drawing.Bitmap Icon => Properties.Resources.SerialDimension_24x24;

		/// <summary>
		/// Holds one projected axis per solved iteration of the current solution, so the preview
		/// can show every axis used.
		/// </summary>
		private readonly List<Line> Wires = new();
		public Component_SerialDimension() : base("Serial Dimension", "S-Dimension", "Create a series of linear dimensions along an intersection line.", ModuleOptions.ComponentsCategory, ModuleOptions.AnnotationsSubcategory) { }

		protected override ParamDefinition[] Inputs => inputs;
		protected override ParamDefinition[] Outputs => outputs;

		/// <summary>
		/// Pairs a point's position in the raw intersection list with its parameter along the axis.
		/// Sorting compares only Param, so points at equal parameters have no defined order.
		/// </summary>
		private class IndexedPoint : IComparable<IndexedPoint>
		{
			public readonly int Index;
			public readonly Point3d Point;
			public readonly double Param;
			public IndexedPoint(int index, Point3d pt, double param)
			{
				Index = index;
				Point = pt;
				Param = param;
			}
			public int CompareTo(IndexedPoint other) => Param.CompareTo(other.Param);
		}
		protected override void BeforeSolveInstance()
		{
			base.BeforeSolveInstance();

			Wires.Clear();
		}
		protected override void SolveInstance(IGH_DataAccess DA)
		{
			var inIndex = 0;
			// A false result ends this iteration with no output; inputs that come back empty are
			// filled with defaults further down.
			if (!TryGetData<Line>(DA, inputs[inIndex++].Param.Name, out var line)) return;
			if (!TryGetDataList<GH_Curve>(DA, inputs[inIndex++].Param.Name, out var curves)) return;
			if (!TryGetData<double>(DA, inputs[inIndex++].Param.Name, out var offset)) return;
			if (!TryGetData<bool>(DA, inputs[inIndex++].Param.Name, out var useExtents)) return;
			if (!TryGetData<bool>(DA, inputs[inIndex++].Param.Name, out var aligned)) return;
			if (!TryGetData<Plane>(DA, inputs[inIndex++].Param.Name, out var plane)) return;
			if (!TryGetData<string>(DA, inputs[inIndex++].Param.Name, out var text)) return;
			if (!TryGetData<ModelAnnotationStyle>(DA, inputs[inIndex++].Param.Name, out var style)) return;
			if (!TryGetData<AnnotationTextSettings>(DA, inputs[inIndex++].Param.Name, out var textSettings)) return;
			if (!TryGetData<AnnotationDimensionSettings>(DA, inputs[inIndex++].Param.Name, out var dimSettings)) return;
			if (!TryGetData<AnnotationArrowSettings>(DA, inputs[inIndex++].Param.Name, out var arrowSettings)) return;
			if (!TryGetData<AnnotationUnitsSettings>(DA, inputs[inIndex++].Param.Name, out var unitsSettings)) return;
			if (!TryGetData<AnnotationToleranceSettings>(DA, inputs[inIndex++].Param.Name, out var tolSettings)) return;

			ModelAnnotationStyle overrides = null;
			// Overrides are built only when at least one settings input has a value, and only the
			// supplied settings are copied into the attributes.
			if (AnyHasValue(textSettings, dimSettings, arrowSettings, unitsSettings, tolSettings))
			{
				var attributes = new ModelAnnotationStyle.Attributes();
				if (textSettings is object) attributes.TextSettings = textSettings;
				if (dimSettings is object) attributes.DimensionSettings = dimSettings;
				if (arrowSettings is object) attributes.ArrowSettings = arrowSettings;
				if (unitsSettings is object) attributes.UnitsSettings = unitsSettings;
				if (tolSettings is object) attributes.ToleranceSettings = tolSettings;
				overrides = (ModelAnnotationStyle)attributes;
			}

			var dimensions = new List<GH_LinearDimension>();

			// With no line, a two-unit axis from -1 to 1 along the plane's X direction is used.
			line ??= new Line(plane.Value.PointAt(-1, 0), plane.Value.PointAt(1, 0));
			if (!line.Value.IsValid) { AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Invalid axis line"); return; }

			offset = offset ?? 0d;

			plane = plane ?? Plane.WorldXY;
			// Both ends are projected onto the plane, so a line from (0,0,5) to (10,0,5) on
			// WorldXY becomes (0,0,0) to (10,0,0).
			line = new Line(plane.Value.ClosestPoint(line.Value.From), plane.Value.ClosestPoint(line.Value.To));

			Wires.Add(line.Value);

			// if aligned to axis set up a plane for intersection
			if (aligned ?? true)
				plane = new Plane((line.Value.From * 0.5) + (line.Value.To * 0.5), line.Value.Direction, Vector3d.CrossProduct(plane.Value.ZAxis, line.Value.Direction));

			// When extents is on, the box holds the curves' bounds in the coordinates of the
			// possibly rebuilt plane. Only its Max.Y is used later, to lift the dimension line
			// clear of the highest curve.
			var extents = BoundingBox.Empty;
			if (useExtents ?? true)
				foreach (var crv in curves.OfType<GH_Curve>().Select(x => x.Value))
					extents.Union(crv.GetBoundingBox(plane.Value));
			// This plane holds the axis and the base plane's normal, so it stands upright on the
			// base plane and cuts each curve where it crosses the axis.
			var cuttingPlane = new Plane(line.Value.From, line.Value.Direction, plane.Value.ZAxis);

			var tol = DocumentTolerance();
			List<Point3d> curveIsects = new();
			foreach (var crv in curves.OfType<GH_Curve>().Select(x => x.Value))
			{
				var crvX = Intersection.CurvePlane(crv, cuttingPlane, tol);
				if (crvX is null) continue;

				var pts = new List<Point3d>(crvX.Count);
				var i = 0;
				for (var j = 0; j < crvX.Count; j++)
				{
					// On a closed curve the first and last hits can both lie at the seam, at
					// opposite domain ends. The last one is dropped so that one crossing is not
					// counted twice.
					if (j > 0 && j == crvX.Count - 1 && AreParametersOnSeam(crv, crvX[0].ParameterA, crvX[j].ParameterA)) continue;

					pts.Add(crvX[j].PointA);
					i++;
					// An overlap event adds both of its ends, so an overlapping stretch is bounded
					// at each side.
					if (!crvX[j].IsOverlap) continue;

					pts.Add(crvX[j].PointA2);
					i++;
				}
				curveIsects.AddRange(pts.Select(p => plane.Value.ClosestPoint(p)));
			}

			var indexed = new List<IndexedPoint>(curveIsects.Count);
			for (var i = 0; i < curveIsects.Count; i++)
			{
				var point = curveIsects[i];
				if (!point.IsValid) continue;

				// The projection is not clamped, so the parameter shows where the point lies along
				// the axis. For a 10-unit axis, a point projecting 12 units along gets 1.2 and is
				// discarded.
				var centre = line.Value.ClosestPoint(point, false);
				var param = line.Value.ClosestParameter(centre);
				// ignore points beyond the line bounds
				if (0 <= param && param <= 1)
					indexed.Add(new IndexedPoint(i, point, param));
			}
			// Ascending parameter orders the points from the axis's From end to its To end.
			indexed.Sort();

			var ptsOut = new List<Point3d>(indexed.Count);
			for (var i = 0; i < indexed.Count; i++)
				ptsOut.Add(curveIsects[indexed[i].Index]);

			// Points within document tolerance collapse to one; fewer than two leave nothing to
			// dimension, and no outputs are set.
			var points = Point3d.CullDuplicates(ptsOut, tol) ?? Array.Empty<Point3d>();
			if (points.Length < 2) return;

			// Only an explicit false takes this path. The extents then come from the points' own
			// plane coordinates, flattened to z = 0.
			if (useExtents == false)
			{
				// extents are relative to base plane
				for (var i = 0; i < points.Length; i++)
				{
					if (plane.Value.ClosestParameter(points[i], out var u, out var v))
						extents.Union(new Point3d(u, v, 0));
				}
			}

			// Consecutive pairs are used, so n points give at most n−1 dimensions.
			for (var i = 0; i < points.Length - 1; i++)
			{
				var ptA = plane.Value.ClosestPoint(points[i]);
				var ptB = plane.Value.ClosestPoint(points[i + 1]);
				if (ptA.DistanceTo(ptB) < RhinoMath.ZeroTolerance) continue;    // skip repeated points

				// The dimension takes plane-local 2D coordinates, so both ends are converted to
				// (u, v) on the plane.
				plane.Value.ClosestParameter(ptA, out var u, out var v);
				var pt_A = new Point2d(u, v);
				plane.Value.ClosestParameter(ptB, out u, out v);
				var pt_B = new Point2d(u, v);

				// The dimension line sits halfway between the two ends, at the top of the extents
				// plus the offset. Ends at u=0 and u=4 with Max.Y 3 and offset 1 give (2, 4).
				var pt = new Point2d((0.5 * (pt_A.X + pt_B.X)), (extents.Max.Y + offset.Value));

				var dim = new LinearDimension(plane.Value, pt_A, pt_B, pt);

				// An invalid dimension is disposed and skipped, so its native resources are
				// released and no gap entry is emitted.
				if (!dim.IsValid) { dim.Dispose(); continue; }

				// Each dimension gets the style, any overrides and the override text; with no text
				// it shows its measured length.
				var goo = new GH_LinearDimension(dim, style);
				if (overrides != null) goo.Overrides = overrides;
				if (text != null) goo.PlainText = text;
				if (goo?.Value?.TextIsWrapped ?? false) goo.Value.WrapText();

				dimensions.Add(goo);
			}

			var outIndex = 0;
			// return outputs
			TrySetDataList(DA, outputs[outIndex++].Param.Name, () => dimensions);
			TrySetDataList(DA, outputs[outIndex++].Param.Name, () => points);
		}
		/// <summary>
		/// Returns true only for a closed curve when both parameters lie within ZeroTolerance of
		/// either domain end. With domain [0,1], t0=0 and t1=1 gives true, while t1=0.5 gives
		/// false.
		/// </summary>
		private static bool AreParametersOnSeam(Curve curve, double t0, double t1)
		{
			if (!curve.IsClosed) return false;

			var domain = curve.Domain;
			var t0EndDistance = Math.Min(Math.Abs(domain.T0 - t0), Math.Abs(domain.T1 - t0));
			var t1EndDistance = Math.Min(Math.Abs(domain.T0 - t1), Math.Abs(domain.T1 - t1));
			if (t0EndDistance > RhinoMath.ZeroTolerance) return false;

			if (t1EndDistance > RhinoMath.ZeroTolerance) return false;

			return true;
		}

		/// <summary>
		/// Axes are drawn only while the component is selected, in the locked-object colour. The
		/// dash pattern is 15 on and 15 off, measured in screen units rather than world units.
		/// </summary>
		public override void DrawViewportWires(IGH_PreviewArgs args)
		{
			base.DrawViewportWires(args);

			if (Attributes.Selected)
			{
				foreach (var wire in Wires)
				{
					using LineCurve ln = new LineCurve(wire);
					DisplayPen pen = new DisplayPen
					{
						Color = Rhino.ApplicationSettings.AppearanceSettings.LockedObjectColor,
						Thickness = (float)args.DefaultCurveThickness,
						PatternBySegment = false,
						PatternLengthInWorldUnits = false
					};
					pen.SetPattern(new float[] { 15f, 15f });
					args.Display.DrawCurve(ln, pen);
				}
				// The points output is drawn only if the component has a second output of that
				// type.
				if (Params.Output.Count > 1) (Params.Output[1] as Param_Point)?.DrawViewportWires(args);
			}
		}
	}
}
