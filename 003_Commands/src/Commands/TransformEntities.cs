/*
 * Groups selected object references into entities and computes one anchor plane per entity for
 * WorkOnEachCommand. TransformEntityList.Create merges references that share any Rhino group,
 * transitively, into clusters kept in first-seen order, and each surviving cluster becomes a
 * TransformEntity. ComputeAnchors then asks every entity for an anchor on the current construction
 * plane. Depending on the point type, that anchor comes from a cached bounding box, a gumball
 * frame, or an area or curve centroid, with the bounding box middle centre as the fallback.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI.Gumball;

namespace Commands.Commands
{
    /// <summary>
    /// Model object or logical model object group used by Work On Each.
    /// </summary>
    internal sealed class TransformEntity
    {
        /// <summary>
        /// The Members list of the cluster that built the entity, held by reference in the order
        /// Create added the references.
        /// </summary>
        private readonly List<ObjRef> m_members;
        /// <summary>
        /// Never null: a null argument becomes an empty array, which is how an ungrouped entity is
        /// marked.
        /// </summary>
        private readonly int[] m_group_ids;
        private bool m_anchor_valid;
        /// <summary>
        /// Once set, the cached centroid is reused even when it is Unset, so a failed centroid is
        /// not recomputed on later anchor updates.
        /// </summary>
        private bool m_centroid_computed;
        private Plane m_anchor = Plane.Unset;
        private Point3d m_centroid = Point3d.Unset;
        private Box m_world_box = Box.Unset;
        private Plane m_box_cplane = Plane.Unset;

        internal TransformEntity(List<ObjRef> members, int[] groupIds)
        {
            m_members = members;
            m_group_ids = groupIds ?? Array.Empty<int>();
        }

        /// <summary>Members in their original order.</summary>
        public IReadOnlyList<ObjRef> Members => m_members;

        /// <summary>Rhino group IDs represented by the entity; empty for an ungrouped object.</summary>
        public int[] GroupIds => m_group_ids;

        /// <summary>Combined anchor computed for the current construction plane.</summary>
        public Plane Anchor => m_anchor;

        /// <summary>
        /// Unions each member's bounding box taken in cplane and wraps the union in a Box on that
        /// plane; null references and members without geometry are skipped. The box is cached per
        /// plane and reused only while it is valid, so an invalid box is rebuilt on every call.
        /// </summary>
        public Box WorldBox(Plane cplane)
        {
            if (m_box_cplane == cplane && m_world_box.IsValid)
                return m_world_box;

            var bbox = BoundingBox.Empty;
            foreach (var objRef in m_members)
            {
                var geometry = objRef?.Geometry();
                if (geometry != null)
                    bbox.Union(geometry.GetBoundingBox(cplane));
            }

            m_world_box = new Box(cplane, bbox);
            m_box_cplane = cplane;
            return m_world_box;
        }

        public void ComputeAnchor(Plane cplane, WorkOnEachCommand.PeculiarPointType type, Vector3d offset)
        {
            m_anchor = ComputeAnchorCore(cplane, type, offset);
            m_anchor_valid = true;
        }

        private Plane ComputeAnchorCore(Plane cplane,
            WorkOnEachCommand.PeculiarPointType type,
            Vector3d offset)
        {
            switch (type)
            {
                case WorkOnEachCommand.PeculiarPointType.BoundingBoxMiddleCenter:
                    var box0 = WorldBox(cplane);
                    // Box is a struct, so repositioning this copy leaves the cached box untouched;
                    // RepositionBasePlane moves the plane origin to the centre without moving the
                    // box, so Box.Plane carries the centre with the construction plane's axes.
                    box0.RepositionBasePlane(box0.Center);
                    return box0.Plane;

                case WorkOnEachCommand.PeculiarPointType.BoundingBoxBottomCenter:
                    var box1 = WorldBox(cplane);
                    // PointAt takes normalized box parameters: (0.5, 0.5, 0) is the centre of the
                    // face at the box's minimum along the plane's Z axis.
                    box1.RepositionBasePlane(box1.PointAt(0.5, 0.5, 0.0));
                    return box1.Plane;

                case WorkOnEachCommand.PeculiarPointType.AnyBoundingBoxPoint:
                    var box2 = WorldBox(cplane);
                    box2.RepositionBasePlane(box2.Center);
                    // Keeps the centred plane's axes and moves only the origin to the normalized
                    // offset; e.g. (0.5, 0.5, 1) is the centre of the face at maximum Z, and (0,
                    // 0, 0) is the minimum corner.
                    return new Plane(box2.Plane)
                    {
                        Origin = box2.PointAt(offset.X, offset.Y, offset.Z),
                    };

                case WorkOnEachCommand.PeculiarPointType.GumballAnchor:
                    // The gumball frame is used only for single-object entities; groups, and
                    // objects without a frame for the current alignment, fall back to the bounding
                    // box middle centre.
                    if (m_members.Count != 1)
                        goto case WorkOnEachCommand.PeculiarPointType.BoundingBoxMiddleCenter;

                    var rhinoObject = m_members[0].Object();
                    var frame = new GumballFrame();
                    if (rhinoObject is null || !rhinoObject.TryGetGumballFrameForCurrentAlignment(ref frame))
                        goto case WorkOnEachCommand.PeculiarPointType.BoundingBoxMiddleCenter;

                    return frame.Plane;

                case WorkOnEachCommand.PeculiarPointType.Centroid:
                    // Computed at most once per entity, since the centroid does not depend on the
                    // construction plane.
                    if (!m_centroid_computed)
                    {
                        m_centroid = ComputeCentroidPoint();
                        m_centroid_computed = true;
                    }

                    if (!m_centroid.IsValid)
                        goto case WorkOnEachCommand.PeculiarPointType.BoundingBoxMiddleCenter;

                    // Axes come from the construction plane; only the origin moves to the
                    // centroid.
                    return new Plane(cplane) { Origin = m_centroid };

                default:
                    return ComputeAnchorCore(cplane, WorkOnEachCommand.PeculiarPointType.BoundingBoxMiddleCenter, offset);
            }
        }

        /// <summary>
        /// One member goes through SingleObjectCentroid and its fallbacks. Several members must all
        /// be area geometry, and one unsupported member makes the whole result Unset. For example,
        /// a group holding a closed planar curve and an open curve gives Unset, and its anchor
        /// falls back to the bounding box middle centre.
        /// </summary>
        private Point3d ComputeCentroidPoint()
        {
            if (m_members.Count == 1)
                return SingleObjectCentroid(m_members[0]);

            var geometry = new List<GeometryBase>(m_members.Count);
            foreach (var member in m_members)
            {
                var areaGeometry = AreaGeometry(member?.Geometry());
                if (areaGeometry is null)
                    return Point3d.Unset;

                geometry.Add(areaGeometry);
            }

            // The combined mass properties of all members give one centroid; a null result or an
            // invalid centroid also yields Unset.
            var massProperties = AreaMassProperties.Compute(geometry);
            return massProperties is not null && massProperties.Centroid.IsValid
                ? massProperties.Centroid
                : Point3d.Unset;
        }

        private static Mesh SubDAreaMesh(SubD subd)
        {
            if (subd is null)
                return null;

            // A coarse-density mesh is tried first; if that returns null, a mesh built from the
            // control net is used instead.
            return Mesh.CreateFromSubD(subd, SubDDisplayParameters.Density.CoarseDensity)
                ?? Mesh.CreateFromSubDControlNet(subd);
        }

        /// <summary>Normalizes one object for area mass computation; null marks an unsupported member.</summary>
        private static GeometryBase AreaGeometry(GeometryBase geometry)
        {
            // Only closed planar curves count as area geometry; other curves, and types such as
            // points, annotations or blocks, return null.
            switch (geometry?.ObjectType)
            {
                case ObjectType.Mesh:
                case ObjectType.Brep:
                case ObjectType.Surface:
                case ObjectType.Hatch:
                case ObjectType.Extrusion:
                    return geometry;
                case ObjectType.SubD:
                    return SubDAreaMesh((SubD)geometry);
                case ObjectType.Curve:
                    var curve = (Curve)geometry;
                    return curve.IsClosed && curve.IsPlanar() ? geometry : null;
                default:
                    return null;
            }
        }

        /// <summary>Centroid fallback chain for one top-level model object.</summary>
        private Point3d SingleObjectCentroid(ObjRef member)
        {
            // The area centroid is tried first for the area types. If it is missing or invalid,
            // annotations use their plane origin, block instances their insertion point, and
            // everything else the centre of its world bounding box. Curves skip all of this and
            // return their perimeter centroid.
            var geometry = member?.Geometry();
            if (geometry is null)
                return Point3d.Unset;

            AreaMassProperties amp = null;
            switch (geometry.ObjectType)
            {
                case ObjectType.Brep:
                    amp = AreaMassProperties.Compute((Brep)geometry);
                    break;
                case ObjectType.Mesh:
                    amp = AreaMassProperties.Compute((Mesh)geometry);
                    break;
                case ObjectType.Curve:
                    return IntegrateImplementation((Curve)geometry);
                case ObjectType.Surface:
                    amp = AreaMassProperties.Compute((Surface)geometry);
                    break;
                case ObjectType.SubD:
                    var subdMesh = SubDAreaMesh((SubD)geometry);
                    if (subdMesh is not null)
                        amp = AreaMassProperties.Compute(subdMesh);
                    break;
                case ObjectType.Hatch:
                    amp = AreaMassProperties.Compute((Hatch)geometry);
                    break;
                case ObjectType.Extrusion:
                    amp = AreaMassProperties.Compute((Extrusion)geometry);
                    break;
            }

            if (amp is not null)
            {
                var centroid = amp.Centroid;
                if (centroid.IsValid)
                    return centroid;
            }

            switch (geometry.ObjectType)
            {
                case ObjectType.Annotation:
                    var plane = ((AnnotationBase)geometry).Plane;
                    return plane.Origin;
                case ObjectType.InstanceReference:
                    var inst = member.Object() as InstanceObject;
                    if (inst is null)
                        return geometry.GetBoundingBox(true).Center;

                    return inst.InsertionPoint;
                default:
                    return geometry.GetBoundingBox(true).Center;
            }
        }

        /// <summary>Perimeter centroid of a curve by line integration.</summary>
        private static Point3d IntegrateImplementation(Curve curve)
        {
            // Each coordinate's line integral is divided by the length, averaging the points along
            // the curve; e.g. a segment from (0,0,0) to (2,0,0) integrates X to 2, and 2 / 2 gives
            // X = 1, its midpoint. Curves shorter than ZeroTolerance return their start point
            // instead of dividing by nearly zero.
            var perimeter = curve.GetLength();
            if (perimeter < Rhino.RhinoMath.ZeroTolerance)
                return curve.PointAtStart;

            var normalizer = 1.0 / perimeter;
            var middle = new Point3d();
            middle.X = normalizer * IntegratePerimeterCoordinate(curve, 0);
            middle.Y = normalizer * IntegratePerimeterCoordinate(curve, 1);
            middle.Z = normalizer * IntegratePerimeterCoordinate(curve, 2);
            return middle;
        }

        private class IntegrateContext
        {
            public Curve Curve { get; set; }
            public int Coordinate { get; set; }
        }

        /// <summary>Evaluates X*ds, Y*ds, or Z*ds across the curve perimeter.</summary>
        private static double IntegratePerimeterCoordinate(Curve curve, int coordinate)
        {
            var context = new IntegrateContext
            {
                Curve = curve,
                Coordinate = coordinate
            };
            // Returns one coordinate of the point at parameter t; the Point3d indexer maps 0, 1
            // and 2 to X, Y and Z.
            Func<object, int, double, double> callback = (c, d, t) =>
            {
                var ictx = c as IntegrateContext;
                var pt = ictx.Curve.PointAt(t);
                return pt[ictx.Coordinate];
            };
            double error;
            return RhinoMath.Integrate(callback, context, curve, 1e-8, 
                1e-8, out error);
        }
    }

    /// <summary>
    /// Whole entity list.
    /// </summary>
    internal sealed class TransformEntityList : IReadOnlyList<TransformEntity>
    {
        private readonly List<TransformEntity> m_entities;

        private TransformEntityList(List<TransformEntity> entities)
        {
            m_entities = entities;
        }

        /// <summary>Whether all anchors have been calculated for the current construction plane.</summary>
        public bool AnchorsReady { get; private set; }

        public int Count => m_entities.Count;

        public TransformEntity this[int index] => m_entities[index];

        public IEnumerator<TransformEntity> GetEnumerator() => m_entities.GetEnumerator();

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();

        /// <summary>
        /// Groups overlapping Rhino group IDs transitively. When toggled off, every object
        /// remains a distinct entity even if it belongs to one or more Rhino groups.
        /// </summary>
        public static TransformEntityList Create(IReadOnlyList<ObjRef> refs, bool respectGroups)
        {
            var entities = new List<TransformEntity>();
            // Null or empty input yields an empty list, for which AnchorsReady later stays false.
            if (refs is null || refs.Count == 0)
                return new TransformEntityList(entities);

            var clusters = new List<Cluster>();
            var clusterByGroup = new Dictionary<int, Cluster>();
            foreach (var objRef in refs)
            {
                if (objRef is null)
                    continue;

                // With respectGroups off, groups are never read, so every reference becomes its
                // own entity.
                var groups = respectGroups ? objRef.Object()?.GetGroupList() : null;
                if (groups is null || groups.Length == 0)
                {
                    // Order records the creation position, so entities come out in first-seen
                    // order.
                    var ungrouped = new Cluster { Order = clusters.Count };
                    ungrouped.Members.Add(objRef);
                    clusters.Add(ungrouped);
                    continue;
                }

                Cluster current = null;
                foreach (var group in groups)
                {
                    // Among existing clusters holding any of this object's groups, the earliest
                    // created is kept, so a merged entity keeps the place of its oldest member.
                    if (clusterByGroup.TryGetValue(group, out var existing) &&
                        (current is null || existing.Order < current.Order))
                    {
                        current = existing;
                    }
                }

                if (current is null)
                {
                    current = new Cluster { Order = clusters.Count };
                    clusters.Add(current);
                }

                // A late reference can connect previously separate clusters.
                foreach (var group in groups)
                {
                    // Example: A in group 1 and B in group 2 form two clusters. C in groups 1 and
                    // 2 picks A's cluster as the earlier one, absorbs B's members and groups, and
                    // marks B's cluster merged. The result is one entity ordered A, B, C.
                    if (clusterByGroup.TryGetValue(group, out var existing) &&
                        !ReferenceEquals(existing, current))
                    {
                        current.Members.AddRange(existing.Members);
                        current.Groups.UnionWith(existing.Groups);
                        // The absorbed cluster stays in the list but is skipped below, and its
                        // group keys are redirected so later lookups find the survivor.
                        existing.Merged = true;
                        foreach (var mergedGroup in existing.Groups)
                            clusterByGroup[mergedGroup] = current;
                    }
                }

                // Added after the merge, so members taken from absorbed clusters come before this
                // object.
                current.Members.Add(objRef);
                foreach (var group in groups)
                {
                    current.Groups.Add(group);
                    clusterByGroup[group] = current;
                }
            }

            foreach (var cluster in clusters)
            {
                if (cluster.Merged || cluster.Members.Count == 0)
                    continue;

                var gids = cluster.Groups.Count > 0
                    ? cluster.Groups.ToArray()
                    : null;
                entities.Add(new TransformEntity(cluster.Members, gids));
            }

            return new TransformEntityList(entities);
        }

        public void ComputeAnchors(Plane cplane, WorkOnEachCommand.PeculiarPointType type,
            Vector3d offset)
        {
            foreach (var entity in m_entities)
                entity.ComputeAnchor(cplane, type, offset);

            // AnchorsReady turns true only for a non-empty list; drawing, snapping and slider
            // tracking check it before reading Anchor.
            AnchorsReady = m_entities.Count > 0;
        }

        private sealed class Cluster
        {
            public int Order;
            public bool Merged;
            public readonly List<ObjRef> Members = new List<ObjRef>();
            public readonly HashSet<int> Groups = new HashSet<int>();
        }
    }
}
