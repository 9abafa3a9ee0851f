/*
 * Adds constructors that take a ParamValue instead of a type and pass on the runtime type of its
 * value, or null when the value is null or missing.
 */
using System.Reflection;

namespace Rhino.Runtime.Code.Execution
{
  public partial class ParamConvertException
  {
    public ParamConvertException(ParamValue paramValue, IParamValueConverter converter)
      : this(GetValueType(paramValue), converter)
    {
    }

    public ParamConvertException(string paramName, ParamValue paramValue, IParamValueConverter converter)
      : this(paramName, GetValueType(paramValue), converter)
    {
    }

    // A parameter without a value (Missing.Value) has no type to name.
    static System.Type GetValueType(ParamValue paramValue)
      => paramValue.Value is null || paramValue.Value == Missing.Value ? null : paramValue.Value.GetType();
  }
}
