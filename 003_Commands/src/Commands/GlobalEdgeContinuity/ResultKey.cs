using System;

namespace Commands.Commands.GlobalEdgeContinuity;

// The identity of a comparison between two faces.
//
// Keyed by **both** faces rather than by the seam between them, because a
// face can take part in more comparisons than it has boundary edges: a
// vertex on the shared seam belongs to all of them.
//
// `Of` normalises the order so that the same two faces read in the other
// order map to the same key, or the results would be duplicated.
internal record struct ResultKey(Guid ObjectA, int FaceA, Guid ObjectB, int FaceB)
{
    internal static ResultKey Of(Guid objectA, int faceA, Guid objectB, int faceB)
    {
        // Ordered by object Guid, then by face index within one object. Example: faces 4 and 2 of
        // one object become (2, 4) whichever is passed first.
        var order = objectA.CompareTo(objectB);
        if (order > 0 || (order == 0 && faceA > faceB))
        {
            return new ResultKey(objectB, faceB, objectA, faceA);
        }

        return new ResultKey(objectA, faceA, objectB, faceB);
    }
}
