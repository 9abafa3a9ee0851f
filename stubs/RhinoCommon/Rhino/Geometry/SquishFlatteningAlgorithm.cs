// Stand-in for the host's squish (flattening) methods: an affine mapping of each face, or a model of a stiff material.
namespace Rhino.Geometry
{
  public enum SquishFlatteningAlgorithm { AffineJacobian = 0, MaterialModel = 1 }
}
