namespace Rhino.Runtime.Code.Display
{
  /// <summary>
  /// An image set of SVG documents.
  /// </summary>
  public sealed class SvgSet : ImageSet
  {
    public SvgSet(Svg light, Svg dark) : base(light, dark) { }
  }
}
