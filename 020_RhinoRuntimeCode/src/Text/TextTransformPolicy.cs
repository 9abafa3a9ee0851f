namespace Rhino.Runtime.Code.Text
{
  /// <summary>
  /// When a text container runs its transformers over new text.
  /// </summary>
  public enum TextTransformPolicy
  {
    NeverTransform,
    OnlyTransformOnSet,
    OnlyTransformOnPatch,
    AlwaysTransform,
  }
}
