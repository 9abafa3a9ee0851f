/*
 * Holds continuity results for evaluation dots placed on edges between surfaces, and shows each
 * dot as a clickable text dot in Rhino viewports. An EvalDot keeps parallel lists of sample points
 * and deviations (distance, angle, absolute, relative). It reduces them to minima, maxima and
 * where they occur, and can sit in a static list shared by all dots. Each EvalDot builds a UIDot
 * that points back to it; on every draw and click the UIDot asks the view model's current profile
 * whether to show, what colour to use and which dot becomes current. Fill the deviation lists
 * before CalculateMinMaxDeviations, and call that before CalculateMinMaxPoints.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using Eto.Forms;
using Rhino;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.Commands
{
    /// <summary>
    /// One sample on an edge: its location, its four deviation values and the normal there.
    /// </summary>
    record struct EvaluationPoint(
        Point3d Location,
        double Distance,
        double Angle,
        double AbsoluteDeviation,
        double RelativeDeviation,
        Vector3d Normal);

    /// <summary>
    /// Groups a dot's samples with the two surfaces and two edges it compares, plus the continuity
    /// level they reached.
    /// </summary>
    record struct EvaluationDot(
        int Id,
        List<EvaluationPoint> EvaluationPoints,
        Surface SurfaceA,
        Surface SurfaceB,
        Curve EdgeA,
        Curve EdgeB,
        ContinuityType Level = ContinuityType.None);

    /// <summary>
    /// Dots are linked to their display object by the constructor; the lists below are read index
    /// by index, so entry i of each deviation list belongs to EvalPoints[i].
    /// </summary>
    class EvalDot
    {
        public UIDot UIDot;
        public ContinuityType Level = ContinuityType.None;

        public int id;
        public List<Point3d> EvalPoints = [];
        public List<Curve> Edges = [];

        /// <summary>
        /// Dists, Angles and Abs start out null and must be assigned before TryMakeTextDot or the
        /// min/max methods run.
        /// </summary>
        public List<double> Dists;
        public List<double> Angles;
        public List<double> Abs;
        public List<double> Rels = [];

        public int DMin;
        public int DMax;
        public int AMin;
        public int AMax;
        public int CRMin;
        public int CRMax;

        public Point3d Position;
        public Point3d MinG0, MinG1, MinG2;
        public Point3d MaxG0, MaxG1, MaxG2 = Point3d.Unset;

        public double MinDist, MinAngle, MinAbs, MinRel;
        public double MaxDist, MaxAngle, MaxAbs, MaxRel = 0;

        public List<Vector3d> Normals = [];
        public List<Brep> Surfaces = [];

        public bool hasKink;

        /// <summary>
        /// Counts the shared registry, not dots built so far; the constructor never adds to it, so
        /// only dots passed to AddDot are counted.
        /// </summary>
        public static int dotsAmount { get => EvaluationDots.Count; }

        public EvalDot(GlobalEdgeContinuityViewModel model, Point3d pt, int index)
        {
            id = index;
            Position = pt;
            // The dot's label is its index as text; UIDot.OnMouseDown parses this text back to
            // select the dot.
            UIDot = new UIDot(model, pt, index.ToString());
            UIDot.ParentEvalDot = this;
        }

        public static List<EvalDot> EvaluationDots = [];

        public static void AddDot(EvalDot dot) => EvaluationDots.Add(dot);

        public bool TryMakeTextDot(out TextDot textDot)
        {
            textDot = null;

            // Fewer than three samples in any list gives no label, so the middle index below
            // always has samples on both sides.
            if (EvalPoints.Count < 3) return false;
            if (Dists.Count < 3) return false;
            if (Angles.Count < 3) return false;
            if (Abs.Count < 3) return false;

            // Picks the middle sample: 5 points give index 2, and 4 points also give index 2.
            var midIndex = EvalPoints.Count / 2;

            // The label shows the deviation that matches the reached level; any other level shows
            // a dash.
            string formatted = Level switch
            {
                ContinuityType.G0 => Dists[midIndex].ToString(CultureInfo.InvariantCulture),
                ContinuityType.G1 => Angles[midIndex].ToString(CultureInfo.InvariantCulture),
                ContinuityType.G2 => Abs[midIndex].ToString(CultureInfo.InvariantCulture),
                _ => "-"
            };

            textDot = new TextDot(formatted, EvalPoints[midIndex]);
            return true;
        }

        /// <summary>
        /// Empties the registry shared by every dot.
        /// </summary>
        public static void Reset() => EvaluationDots.Clear();

        public void CalculateMinMaxDeviations()
        {
            // Min and Max throw on an empty list; the catch then leaves this and later fields with
            // their old values.
            try
            {
                MinDist = Dists.Min();
                MinAngle = Angles.Min();
                MinAbs = Abs.Min();
                MinRel = Rels.Min();

                MaxDist = Dists.Max();
                MaxAngle = Angles.Max();
                // MaxAbs is not the largest Abs but the Abs at the sample with the largest Rels:
                // Rels [0.1, 0.4, 0.2] gives MaxRel 0.4 at index 1, so MaxAbs is Abs[1]. IndexOf
                // takes the first match if values tie.
                MaxRel = Rels.Max();
                var index = Rels.IndexOf(MaxRel);
                MaxAbs = Abs[index];
            }
            catch (Exception e)
            {
                if (System.Diagnostics.Debugger.IsAttached && RhinoApp.IsLoggedInAsTelteRaUser)
                    RhinoApp.WriteLine(e.Message);
            }
        }

        #region other old code
        /// <summary>
        /// Looks up each extreme found by CalculateMinMaxDeviations and stores the sample point
        /// where it occurs; on ties the first index wins.
        /// </summary>
        public void CalculateMinMaxPoints()
        {
            DMin = Dists.IndexOf(MinDist);
            MinG0 = EvalPoints[DMin];
            DMax = Dists.IndexOf(MaxDist);
            MaxG0 = EvalPoints[DMax];

            AMin = Angles.IndexOf(MinAngle);
            MinG1 = EvalPoints[AMin];
            AMax = Angles.IndexOf(MaxAngle);
            MaxG1 = EvalPoints[AMax];

            CRMin = Rels.IndexOf(MinRel);
            MinG2 = EvalPoints[CRMin];
            CRMax = Rels.IndexOf(MaxRel);
            MaxG2 = EvalPoints[CRMax];
        }
        #endregion
    }

    /// <summary>
    /// Viewport text dot for one EvalDot; its visibility, colour and size come from the view
    /// model's current profile on every draw.
    /// </summary>
    class UIDot : TextDotUserInterfaceObject
    {
        public EvalDot ParentEvalDot { get; set; }
        public GlobalEdgeContinuityViewModel Model { get; }

        Point3d _position;
        readonly Eto.Forms.Label ttLabel = new Eto.Forms.Label();

        public void Draw(DrawEventArgs args) => OnDraw(args);

        public UIDot(GlobalEdgeContinuityViewModel model, Point3d position, string text) : base(position, text)
        {
            Model = model;
            _position = position;
        }

        #region helpers

        /// <summary>
        /// The dot is hidden if the conduit is off or if any surface tagged with an "objectId" user
        /// string maps to a document object that is hidden. Untagged surfaces and ids with no
        /// matching object are skipped, and Guid.Parse throws on a malformed id.
        /// </summary>
        internal bool shouldBeVisible(EvalDot dot)
        {
            if (!Model.CurrentProfile.ConduitVisible) return false;

            var visible = true;
            foreach (var Srf in dot.Surfaces)
            {
                string id = null;
                id = Srf.GetUserString("objectId");

                if (id == null) continue;

                var guid = Guid.Parse(id);

                var rhObj = Model.Doc.Objects.FindId(guid);

                if (rhObj != null)
                {
                    if (!rhObj.Visible)
                    {
                        visible = false;
                        break;
                    }
                }
            }
            return visible;
        }

        public bool DetermineDotVisibility()
        {
            if (!shouldBeVisible(ParentEvalDot))
                return false;

            var profile = Model.CurrentProfile;

            if (!profile.labelsOrGraph.HasFlag(ConduitItems.Labels))
                return false;

            // Colours are set here as a side effect, so both drawing and clicking pick up profile
            // changes without any rebuild.
            base.DotBackgroundColor = ParentEvalDot.Level switch
            {
                ContinuityType.G0 => Model.CurrentProfile.G0Color.ToSystemDrawing(),
                ContinuityType.G1 => Model.CurrentProfile.G1Color.ToSystemDrawing(),
                ContinuityType.G2 => Model.CurrentProfile.G2Color.ToSystemDrawing(),
                ContinuityType.None => Model.CurrentProfile.FailColor.ToSystemDrawing(),
                _ => Color.AliceBlue
            };

            base.DotBorderColor = base.DotBackgroundColor;
            base.TextColor = Color.Black;

            var mode = Model.CurrentProfile.DotMode;
            var showGood = Model.CurrentProfile.ShowGoodEdges;
            var showFiltered = Model.CurrentProfile.ShowFiltered;

            var draw = false;

            // Levels are compared by their numeric enum values. With showGood off, G1 mode draws
            // dots whose level value is at most G0's, and G2 mode at most G1's. If ShowFiltered is
            // off, dots whose worst angle or curvature exceeds the profile limits are dropped. A
            // mode outside G0–G2 draws nothing.
            switch (mode)
            {
                case ContinuityType.G0:
                    draw = showGood
                        ? (int)ParentEvalDot.Level <= (int)mode
                        : ParentEvalDot.Level == ContinuityType.None;
                    break;

                case ContinuityType.G1:
                    if (showGood)
                        draw = (int)ParentEvalDot.Level <= (int)mode;
                    else
                        draw = (int)ParentEvalDot.Level <= (int)ContinuityType.G0;

                    if (draw && !showFiltered)
                        draw = ParentEvalDot.MaxAngle <= Model.CurrentProfile.AMax;
                    break;

                case ContinuityType.G2:
                    if (showGood)
                        draw = (int)ParentEvalDot.Level <= (int)mode;
                    else
                        draw = (int)ParentEvalDot.Level <= (int)ContinuityType.G1;

                    if (draw && !showFiltered)
                        draw = ParentEvalDot.MaxRel <= Model.CurrentProfile.CRMax &&
                               ParentEvalDot.MaxAngle <= Model.CurrentProfile.AMax;
                    break;
            }

            return draw;
        }
        #endregion

        public Point3d Position
        {
            get => _position;
            set => _position = value;
        }

        #region overrides

        protected override void OnDraw(DrawEventArgs args)
        {
            if (!DetermineDotVisibility())
                return;

            // Sizes are re-read on each draw; the hover size is two more than the normal height.
            base.TextHeight = Model.CurrentProfile.TextDotHeight;
            base.MouseOverTextHeight = Model.CurrentProfile.TextDotHeight + 2;

            base.OnDraw(args);
        }

        protected override void OnMouseDown(MouseState args)
        {
            try
            {
                // Clicks with the alternate button and clicks on hidden dots leave the selection
                // unchanged.
                if (Mouse.Buttons == MouseButtons.Alternate)
                    return;
                if (!DetermineDotVisibility())
                    return;

                // Clears the selection first so a label that does not parse leaves no dot
                // selected; only a parsed index triggers a redraw.
                Model.CurrentDotIndex = -1;

                if (int.TryParse(base.Text, out var newCurrentDotIndex))
                {
                    Model.CurrentDotIndex = newCurrentDotIndex;
                    Model.Doc.Views.Redraw();
                }
            }
            catch (Exception e)
            {
                if (System.Diagnostics.Debugger.IsAttached && RhinoApp.IsLoggedInAsTelteRaUser)
                    RhinoApp.WriteLine(e.Message);
            }
        }
        #endregion
    }
}
