/*
 * Adds an element type to parameter value converters whose target is a collection, in a
 * non-generic form that takes both types explicitly and a generic form that builds the element
 * type from a type argument.
 */
using System;

namespace Rhino.Runtime.Code.Execution
{
  public abstract class ParamValueCollectionConverter : ParamValueConverter, IParamValueCollectionConverter
  {
    public ParamType ElementType { get; protected set; } = ParamType.Any;

    protected ParamValueCollectionConverter(ParamConverterIdentity id, ParamType targetType, ParamType elementType) : base(id, targetType)
    {
      // Only the element type is checked here; the base constructor checks the id.
      if (elementType == null)
        throw new ArgumentNullException(nameof(elementType));
      ElementType = elementType;
    }

  }

  public abstract class ParamValueCollectionConverter<TTarget, TElement> : ParamValueConverter<TTarget>, IParamValueCollectionConverter
  {
    public ParamType ElementType { get; protected set; } = ParamType.Any;
    protected ParamValueCollectionConverter(ParamConverterIdentity id) : base(id)
    {
      ElementType = new ParamType<TElement>();
    }
  }
}
