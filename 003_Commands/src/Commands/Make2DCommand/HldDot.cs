using Rhino.DocObjects;
using Rhino.Geometry;

namespace Commands.Commands.Make2DCommand
{
  /// <summary>A text dot copied into the drawing as it is.</summary>
  class HldDot
  {
    public HldDot(TextDotObject dot, uint layerIndex) : this(dot, layerIndex, Transform.Identity) { }
    public HldDot(TextDotObject dot, uint layerIndex, Transform xform) { Dot = dot; LayerIndex = layerIndex; Xform = xform; }
    public TextDotObject Dot { get; }
    public uint LayerIndex { get; }
    public Transform Xform { get; }
  }
}
