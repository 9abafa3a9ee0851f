/*
 * Base classes for converters that cast parameter values to or from a target type; they hold the
 * converter's identity and display data, and leave the cast itself to Cast, which reports success
 * and writes the converted value to target.
 */
using Rhino.Runtime.Code.Display;
using System;

namespace Rhino.Runtime.Code.Execution
{
  public abstract class ParamValueConverter : IParamValueConverter
  {
    protected ParamValueConverter(ParamConverterIdentity id, ParamType targetType)
    {
      if (id == null)
        throw new ArgumentNullException(nameof(id));

      Id = id;
      TargetType = targetType;
      // TypeName is copied once from the target type, so targetType must not be null, and later
      // changes to TargetType do not update it.
      TypeName = TargetType.Name;
    }
    public ParamConverterIdentity Id { get; }
    public ParamType TargetType { get; protected set; } = ParamType.Any;
    public ImageSet Image { get; protected set; } = ImageSet.Empty;
    public string Category { get; protected set; } = string.Empty;
    public string Description { get; protected set; } = string.Empty;
    public string TypeName { get; protected set; } = ParamType.Any.Name;
    public abstract bool Cast(ConvertDirection direction, object data, out object target);

  }

  public abstract class ParamValueConverter<TTarget> : ParamValueConverter
  {
    protected ParamValueConverter(ParamConverterIdentity id) : base(id, new ParamType<TTarget>())
    {
    }
  }
}
