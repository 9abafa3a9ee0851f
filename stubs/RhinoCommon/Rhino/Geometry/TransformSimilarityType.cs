// Stand-in for the host's transform similarity kinds.
namespace Rhino.Geometry
{
  public enum TransformSimilarityType
  {
    OrientationReversing = -1,
    NotSimilarity = 0,
    OrientationPreserving = 1
  }
}
