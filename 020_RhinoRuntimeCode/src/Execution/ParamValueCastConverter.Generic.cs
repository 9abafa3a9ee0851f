namespace Rhino.Runtime.Code.Execution
{
  /// <summary>
  /// Accepts only values whose runtime type already fits TTarget; the convert direction is never
  /// consulted.
  /// </summary>
  public abstract class ParamValueCastConverter<TTarget> : ParamValueConverter<TTarget>
  {
    public ParamValueCastConverter(ParamConverterIdentity id) : base(id)
    {
    }

    public override bool Cast(ConvertDirection direction, object data, out object target)
    {
      target = null;
      if (data == null)
        return false;

      if (TargetType.Type.IsAssignableFrom(data.GetType()))
      {
        // The value is used as-is only after the assignability check, so a mismatched value returns false
        // instead of throwing.
        target = data;
        return true;
      }

      return false;
    }
  }
}
