using System;
using System.Collections.Generic;
using Rhino.Geometry;
namespace Commands.Commands.ArrayCurveAdvanced;

/// <summary>
/// Follow the maximal smooth chain of edges of one <see cref="GeometryBase"/>
/// through an edge the user picked. One pick on a brep / extrusion / SubD
/// yields the whole chain.
/// </summary>
/// <remarks>
/// The brep walk is purely geometric (continue through the neighbour whose tangent is
/// most collinear with the running heading, stop once the turn angle exceeds the
/// tolerance, stop at dead-ends). The SubD walk continues straight through
/// ordinary vertices.
///
/// Mesh and loose-curve picks are not walked; the seed is returned unchanged.
/// </remarks>
internal static class EdgeChainWalker
{
    /// <summary>
    /// Return every edge in the smooth chain containing <paramref name="seed"/>,
    /// including the seed itself, ordered along the chain. Components that the
    /// walker doesn't understand (mesh edges, loose-curve pseudo-components)
    /// just echo the seed through unchanged.
    /// </summary>
    public static ComponentIndex[] Walk(GeometryBase geom, ComponentIndex seed, double angleToleranceRadians)
    {
        switch (seed.ComponentIndexType)
        {
            case ComponentIndexType.BrepEdge:
            {
                var brep = geom as Brep ?? (geom as Extrusion)?.ToBrep();
                return brep is null
                    ? new[] { seed }
                    : WalkBrep(brep, seed.Index, angleToleranceRadians);
            }
            case ComponentIndexType.SubdEdge:
            {
                if (geom is not SubD subd)
                    return new[] { seed };
                return WalkSubD(subd, seed);
            }
            default:
                return new[] { seed };
        }
    }

    private static ComponentIndex[] WalkBrep(Brep brep, int seedIndex, double angleTol)
    {
        if (seedIndex < 0 || seedIndex >= brep.Edges.Count)
            return new[] { new ComponentIndex(ComponentIndexType.BrepEdge, seedIndex) };

        // Acceptance threshold as a cosine; the 1e-4 floor avoids a zero tolerance, which would
        // accept no turn at all.
        double cosTol = Math.Cos(Math.Max(angleTol, 1e-4));

        var chain = new LinkedList<int>();
        chain.AddFirst(seedIndex);
        var visited = new HashSet<int> { seedIndex };

        BrepEdge seed = brep.Edges[seedIndex];
        // Extend forward through End, then backward through Start.
        ExtendBrep(brep, chain, visited, cosTol, seed.EndVertex, seed.TangentAtEnd, append: true);
        ExtendBrep(brep, chain, visited, cosTol, seed.StartVertex, -seed.TangentAtStart, append: false);

        var result = new List<ComponentIndex>(chain.Count);
        foreach (int idx in chain)
            result.Add(new ComponentIndex(ComponentIndexType.BrepEdge, idx));
        return result.ToArray();
    }

    private static void ExtendBrep(Brep brep, LinkedList<int> chain, HashSet<int> visited,
        double cosTol, BrepVertex vertex, Vector3d heading, bool append)
    {
        while (vertex is not null)
        {
            int best = -1;
            // Starting bestCos at the threshold means only neighbours within the angle tolerance
            // can win.
            double bestCos = cosTol;
            Vector3d bestTangent = Vector3d.Unset;
            BrepVertex bestVertex = null;

            foreach (int ei in vertex.EdgeIndices())
            {
                // Visited edges are excluded so closed loops end and no edge is added twice.
                if (visited.Contains(ei)) continue;
                BrepEdge e = brep.Edges[ei];

                // Tangent pointing outward from `vertex`, along the chain direction.
                Vector3d outward;
                Vector3d arrivalNext;
                BrepVertex otherEnd;
                // The orientation of each neighbour is tested per vertex index, so edges stored in
                // either direction continue the heading correctly.
                if (e.StartVertex is not null && e.StartVertex.VertexIndex == vertex.VertexIndex)
                {
                    outward = e.TangentAtStart;
                    otherEnd = e.EndVertex;
                    arrivalNext = e.TangentAtEnd;
                }
                else
                {
                    outward = -e.TangentAtEnd;
                    otherEnd = e.StartVertex;
                    arrivalNext = -e.TangentAtStart;
                }

                double c = heading * outward;
                if (c > bestCos)
                {
                    bestCos = c;
                    best = ei;
                    bestTangent = arrivalNext;
                    bestVertex = otherEnd;
                }
            }

            // A dead end or a sharp corner ends this direction.
            if (best < 0) break;
            visited.Add(best);
            if (append) chain.AddLast(best);
            else        chain.AddFirst(best);
            vertex = bestVertex;
            heading = bestTangent;
        }
    }

    private static ComponentIndex[] WalkSubD(SubD subd, ComponentIndex seedCi)
    {
        if (subd.ComponentFromComponentIndex(seedCi) is not SubDEdge seedEdge)
            return new[] { seedCi };

        var chain = new LinkedList<uint>();
        // Ids are kept with their own ComponentIndex so the chain keeps the caller's seed index
        // exactly.
        chain.AddFirst(seedEdge.Id);
        var visited = new HashSet<uint> { seedEdge.Id };
        var byId    = new Dictionary<uint, ComponentIndex> { [seedEdge.Id] = seedCi };

        ExtendSubD(chain, visited, byId, seedEdge, seedEdge.VertexTo,   append: true);
        ExtendSubD(chain, visited, byId, seedEdge, seedEdge.VertexFrom, append: false);

        var result = new List<ComponentIndex>(chain.Count);
        foreach (uint id in chain)
            result.Add(byId[id]);
        return result.ToArray();
    }

    private static void ExtendSubD(LinkedList<uint> chain, HashSet<uint> visited,
        Dictionary<uint, ComponentIndex> byId, SubDEdge current, SubDVertex vertex, bool append)
    {
        while (vertex != null)
        {
            SubDEdge opposite = OppositeEdge(vertex, current);
            // The visited check stops at a closed loop when the walk returns to the seed.
            if (opposite == null || visited.Contains(opposite.Id))
                break;

            visited.Add(opposite.Id);
            byId[opposite.Id] = opposite.ComponentIndex();
            if (append) chain.AddLast(opposite.Id);
            else        chain.AddFirst(opposite.Id);

            vertex = OtherVertex(opposite, vertex);
            current = opposite;
        }
    }

    /// <summary>
    /// The edge at a vertex that shares no face with the incoming edge — the one
    /// continuing the 4-valence pair — provided the vertex is ordinary (valence 4,
    /// matching face count). Extraordinary vertices are left as chain ends.
    /// </summary>
    private static SubDEdge OppositeEdge(SubDVertex vertex, SubDEdge edge)
    {
        // Only ordinary valence-4 vertices with four faces continue a chain; boundary and
        // extraordinary vertices end it.
        if (vertex == null || vertex.EdgeCount != 4 || vertex.FaceCount != 4)
            return null;

        var faces = FaceIds(edge);
        // An edge with no faces has nothing to compare against, so the chain ends.
        if (faces.Count == 0)
            return null;

        for (int i = 0; i < vertex.EdgeCount; i++)
        {
            SubDEdge e = vertex.EdgeAt(i);
            if (e == null || e.Id == edge.Id)
                continue;
            bool shares = false;
            foreach (uint f in FaceIds(e))
            {
                if (faces.Contains(f)) { shares = true; break; }
            }
            if (!shares)
                return e;
        }
        return null;
    }

    private static HashSet<uint> FaceIds(SubDEdge e)
    {
        var ids = new HashSet<uint>();
        for (int i = 0; i < e.FaceCount; i++)
        {
            SubDFace f = e.FaceAt(i);
            if (f != null)
                ids.Add(f.Id);
        }
        return ids;
    }

    private static SubDVertex OtherVertex(SubDEdge e, SubDVertex v)
    {
        SubDVertex from = e.VertexFrom;
        if (from != null && v != null && from.Id == v.Id)
            return e.VertexTo;
        // If v matches neither end, VertexFrom is returned as a fallback.
        return from;
    }
}
