using System;
using System.Collections.Generic;
using System.Linq;

using Rhino.Geometry;
using Rhino.Geometry.Intersect;


namespace Commands.Commands.GlobalEdgeContinuity
{
	// Read only
	sealed class EdgeEvaluation
	{
		// The sample position
		public Point3d Position { get; }

		// The edge the sample lies on
		public Curve Edge { get; }

		// The matching curve on the partner face
		public Curve PartnerCurve { get; }

		// The two faces sharing the edge
		public IReadOnlyList<BrepFace> Faces { get; }

		// One entry per sample point: gap distance, angle, relative curvature and normal
		public IReadOnlyList<EvaluationPoint> Samples { get; }

		// True when a kink was detected along this edge
		public bool HasKink { get; }

		// Extreme values per measure
		public double MinDist { get; }
		public double MaxDist { get; }
		public double MinAngle { get; }
		public double MaxAngle { get; }
		public double MinRel { get; }
		public double MaxRel { get; }
		// Sample positions of the extreme values per measure
		public Point3d MinG0 { get; }
		public Point3d MaxG0 { get; }
		public Point3d MinG1 { get; }
		public Point3d MaxG1 { get; }
		public Point3d MinG2 { get; }
		public Point3d MaxG2 { get; }


		public static EdgeEvaluation Create(Point3d position, Curve edge, Curve partnerCurve,
			BrepFace partnerFace, BrepFace edgeFace,
			List<Point3d> points, List<double> dists, List<double> angles,
			List<double> rels, List<Vector3d> normals,
			bool hasKink)
		{
			// Fewer than three samples yields null, so callers must check before building markers.
			// Only points, dists and angles are counted, yet rels and normals are indexed per
			// point and must be at least as long.
			if (points.Count < 3 || dists.Count < 3 || angles.Count < 3)
				return null;

			return new EdgeEvaluation(position, edge, partnerCurve, partnerFace, edgeFace, points, dists, angles, rels, normals, hasKink);
		}


		private EdgeEvaluation(Point3d position, Curve edge, Curve partnerCurve,
			BrepFace partnerFace, BrepFace edgeFace,
			List<Point3d> points, List<double> dists, List<double> angles,
			List<double> rels, List<Vector3d> normals, bool hasKink)
		{
			Position = position;
			Edge = edge;
			PartnerCurve = partnerCurve;
			// Partner face comes first, edge face second.
			Faces = new BrepFace[] { partnerFace, edgeFace };
			HasKink = hasKink;

			Samples = points.Select((p, i) => new EvaluationPoint(p, dists[i], angles[i], rels[i], normals[i])).ToList();

			MinDist = dists.Min();
			MaxDist = dists.Max();
			MinAngle = angles.Min();
			MaxAngle = angles.Max();

			// NaN marks samples where relative curvature is undefined; Min and Max would otherwise
			// return NaN whenever any sample is NaN.
			List<double> definedRels = rels.Where(v => !double.IsNaN(v)).ToList();
			MinRel = definedRels.Count > 0 ? definedRels.Min() : 0.0;
			MaxRel = definedRels.Count > 0 ? definedRels.Max() : 0.0;

			// IndexOf finds the first sample holding the extreme, so ties resolve to the earliest
			// point along the edge.
			MinG0 = points[dists.IndexOf(MinDist)];
			MaxG0 = points[dists.IndexOf(MaxDist)];
			MinG1 = points[angles.IndexOf(MinAngle)];
			MaxG1 = points[angles.IndexOf(MaxAngle)];

			// When every rel is NaN, MinRel falls back to 0.0, which may match no sample; IndexOf
			// then gives -1 and the middle sample is used, e.g. 7 points give index 3.
			int minRelIndex = rels.IndexOf(MinRel);
			MinG2 = points[minRelIndex < 0 ? points.Count / 2 : minRelIndex];

			int maxRelIndex = rels.IndexOf(MaxRel);
			MaxG2 = points[maxRelIndex < 0 ? points.Count / 2 : maxRelIndex];
		}
	}
}
