using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
namespace Commands.Commands.ArrayCurveAdvanced;
/// <summary>
/// Serializable reference to a curve drive object.  The object may be a plain
/// curve (<see cref="Components"/> empty) or a curve edge on another object type —
/// brep edge, extrusion edge, mesh edge or SubD edge.  Keeps enough information
/// to id the object and (when present) recover the edge that was picked as the
/// drive.
/// </summary>
public readonly struct DriveReference : IEquatable<DriveReference>
{
    public Guid Id { get; }

    /// <summary>
    /// Component indices identifying the picked geometry. Empty when the drive
    /// is a whole curve; one element for a single picked edge; more than one for
    /// edges collected by <see cref="EdgeChainWalker"/> from a single seed
    /// pick.
    /// </summary>
    public ComponentIndex[] Components { get; }

    public DriveReference(Guid id)
        : this(id, Array.Empty<ComponentIndex>()) { }

    public DriveReference(Guid id, ComponentIndex component)
    {
        Id = id;
        // Non-edge components such as a whole-curve pick are dropped, so the reference takes the
        // plain-curve form.
        Components = IsEdgeType(component)
            ? new[] { component }
            : Array.Empty<ComponentIndex>();
    }

    public DriveReference(Guid id, ComponentIndex[] components)
    {
        Id = id;
        // A null array becomes empty so Components is never null for this constructor.
        Components = components ?? Array.Empty<ComponentIndex>();
    }

    public static DriveReference FromObjRef(ObjRef r)
        => r is null
            ? new DriveReference(Guid.Empty)
            : new DriveReference(r.ObjectId, r.GeometryComponentIndex);

    /// <summary>
    /// A default struct also reads as empty, but its Components is null, so use IsEmpty before
    /// touching Components.
    /// </summary>
    public bool IsEmpty => Id == Guid.Empty;

    private static bool IsEdgeType(ComponentIndex ci)
        => ci.ComponentIndexType == ComponentIndexType.BrepEdge
           || ci.ComponentIndexType == ComponentIndexType.MeshTopologyEdge
           || ci.ComponentIndexType == ComponentIndexType.SubdEdge;

    public ObjRef ToObjRef(RhinoDoc doc)
    {
        if (doc is null || Id == Guid.Empty) return null;
        return Components.Length == 0
            ? new ObjRef(doc, Id)
            : new ObjRef(doc, Id, Components[0]);
    }

    /// <summary>
    /// Resolve to the curve to drive with.  Plain-curve form: returns a copy of
    /// the curve.  Edge form: returns the matching sub-curve extracted from the
    /// target object; multi-component form joins the sub-curves end-to-end.
    /// </summary>
    public Curve ResolveCurve(RhinoDoc doc)
    {
        GeometryBase geom = doc?.Objects.FindId(Id)?.Geometry;
        if (geom is null)
            return null;
        // Whole-curve form returns a duplicate, leaving the document object untouched, and gives
        // null if the object is no longer a curve.
        if (Components.Length == 0)
            return (geom as Curve)?.DuplicateCurve();

        // Join tolerance is ten times the model tolerance, floored at 1e-4 before scaling, so a
        // 0.001 model gives 0.01.
        double tol = Math.Max(doc?.ModelAbsoluteTolerance ?? 0.001, 1e-4) * 10.0;
        return JoinComponentCurves(geom, Components, tol);
    }

    /// <summary>
    /// Resolve the curve an <see cref="ObjRef"/> points at: a copy of the whole
    /// curve, or the picked edge when the reference names an edge component.
    /// </summary>
    public static Curve ResolveDriveCurve(ObjRef objRef)
    {
        if (objRef is null)
            return null;

        ComponentIndex ci = objRef.GeometryComponentIndex;
        if (!IsEdgeType(ci))
            return (objRef.Object()?.Geometry as Curve)?.DuplicateCurve();

        return ResolveComponentCurve(objRef.Object()?.Geometry, ci);
    }

    /// <summary>
    /// Join the per-component sub-curves into a single drive for multi-pick.
    /// If joining fails, falls back to the first sub-curve; if the join yields
    /// several pieces, the longest piece is used.
    /// </summary>
    private static Curve JoinComponentCurves(GeometryBase geom, ComponentIndex[] cis, double tolerance)
    {
        var subs = new List<Curve>();
        // Components that no longer resolve, such as stale indices after an edit, are skipped
        // silently.
        foreach (ComponentIndex ci in cis)
        {
            Curve c = ResolveComponentCurve(geom, ci);
            if (c is not null)
                subs.Add(c);
        }
        if (subs.Count == 0)
            return null;
        if (subs.Count == 1)
            return subs[0];

        Curve[] joined = Curve.JoinCurves(subs, tolerance);
        if (joined is null || joined.Length == 0)
            return subs[0];
        if (joined.Length == 1)
            return joined[0];

        // Disconnected pieces are resolved by length, and ties keep the earlier piece.
        Curve best = joined[0];
        double bestLen = best.GetLength();
        for (int i = 1; i < joined.Length; i++)
        {
            double len = joined[i].GetLength();
            if (len > bestLen)
            {
                best = joined[i];
                bestLen = len;
            }
        }
        return best;
    }

    /// <summary>
    /// Serialize the component list as "type:index" pairs joined with semicolons.
    /// </summary>
    public string EncodeComponents()
        => string.Join(";", Components.Select(c => $"{(int)c.ComponentIndexType}:{c.Index}"));

    public static ComponentIndex[] DecodeComponents(string s)
    {
        if (string.IsNullOrEmpty(s))
            return Array.Empty<ComponentIndex>();
        var list = new List<ComponentIndex>();
        // Malformed tokens are skipped instead of failing the whole decode, so a damaged string
        // yields a partial list.
        foreach (string tok in s.Split(';'))
        {
            var parts = tok.Split(':');
            if (parts.Length == 2
                && int.TryParse(parts[0], out int t)
                && int.TryParse(parts[1], out int i))
            {
                list.Add(new ComponentIndex((ComponentIndexType)t, i));
            }
        }
        return list.ToArray();
    }

    private static Curve ResolveComponentCurve(GeometryBase geom, ComponentIndex ci)
    {
        switch (ci.ComponentIndexType)
        {
            case ComponentIndexType.BrepEdge:
            {
                // Extrusions are converted so brep edge indices apply to them too.
                var brep = geom as Brep ?? (geom as Extrusion)?.ToBrep();
                if (brep is not null && ci.Index >= 0 && ci.Index < brep.Edges.Count)
                    return brep.Edges[ci.Index].DuplicateCurve();
                break;
            }
            case ComponentIndexType.MeshTopologyEdge:
            {
                var mesh = geom as Mesh;
                if (mesh is not null && ci.Index >= 0 && ci.Index < mesh.TopologyEdges.Count)
                {
                    Line line = mesh.TopologyEdges.EdgeLine(ci.Index);
                    return new LineCurve(line);
                }
                break;
            }
            case ComponentIndexType.SubdEdge:
            {
                if (geom is SubD subd && subd.ComponentFromComponentIndex(ci) is SubDEdge se)
                    return se.ToNurbsCurve(true);
                break;
            }
        }
        return null;
    }

    public bool Equals(DriveReference other)
    {
        // Order-insensitive compare with duplicates not counted, so {a,a,b} equals {a,b,b};
        // GetHashCode uses XOR so it matches only when order differs, not multiplicity.
        if (!Id.Equals(other.Id) || Components.Length != other.Components.Length)
            return false;
        for (int i = 0; i < Components.Length; i++)
        {
            bool found = false;
            for (int j = 0; j < other.Components.Length; j++)
            {
                if (Components[i].Equals(other.Components[j]))
                {
                    found = true;
                    break;
                }
            }
            if (!found) return false;
        }
        return true;
    }
    public override bool Equals(object obj) => obj is DriveReference r && Equals(r);
    public override int GetHashCode()
    {
        int h = Id.GetHashCode();
        foreach (var ci in Components)
            h ^= ci.GetHashCode();
        return h;
    }
}
