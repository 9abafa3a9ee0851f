/*
 * Pairs one EdgeEvaluation and its ResultKey with a numbered UIDot at the evaluation's position,
 * adds mutable id, level and occlusion state, and forwards the evaluation's values through
 * read-only properties.
 */
using System.Collections.Generic;

using Rhino.Geometry;


namespace Commands.Commands.GlobalEdgeContinuity
{
	// A marker placed at an evaluation point along an edge
	class EvalDot
	{
        // Read only
        public EdgeEvaluation Evaluation { get; }
        public ResultKey Key { get; }
		public UIDot UIDot { get; }

		
		/// <summary>
		/// Starts as the constructor number; changing it later does not alter the dot's label text,
		/// which was built from that number.
		/// </summary>
		public int id;
		public ContinuityType Level = ContinuityType.None;
		public bool Occluded = false;


		public EvalDot(GecSession model, EdgeEvaluation evaluation, ResultKey key, int number)
		{
			this.Evaluation = evaluation;
			this.Key = key;
			this.id = number;
			// ParentEvalDot links the dot back to this marker.
			UIDot = new UIDot(model, evaluation.Position, number.ToString()) { ParentEvalDot = this };
		}


		/// <summary>
		/// These pass-throughs read the evaluation, so they never differ from it.
		/// </summary>
		public Point3d Position => Evaluation.Position;
		public Curve Edge => Evaluation.Edge;
		public IReadOnlyList<BrepFace> Surfaces => Evaluation.Faces;
		public double MaxDist => Evaluation.MaxDist;
		public double MaxAngle => Evaluation.MaxAngle;
		public double MaxRel => Evaluation.MaxRel;
		public bool HasKink => Evaluation.HasKink;
		public Point3d MinG0 => Evaluation.MinG0;
		public Point3d MaxG0 => Evaluation.MaxG0;
		public Point3d MaxG1 => Evaluation.MaxG1;
		public Point3d MaxG2 => Evaluation.MaxG2;
	}
}
