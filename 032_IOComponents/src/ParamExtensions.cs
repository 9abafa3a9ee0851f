using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;

namespace IOComponents
{
  /// <summary>
  /// Helpers for declaring and finding parameters.
  /// </summary>
  static class ParamExtensions
  {
    /// <summary>
    /// Sets the value the parameter holds when nothing is connected to it, and returns the
    /// parameter, so a declaration can be written as one expression.
    /// </summary>
    public static GH_PersistentParam<T> SetDefaultValue<T>(this GH_PersistentParam<T> param, object value) where T : class, IGH_Goo
    {
      param.SetPersistentData(new object[] { value });
      return param;
    }

    /// <summary>
    /// The parameter named <paramref name="name"/> on the given side, or null.
    /// </summary>
    public static IGH_Param GetParam(this GH_ComponentParamServer server, string name, GH_ParameterSide side)
    {
      if (side == GH_ParameterSide.Input)
      {
        int index = server.IndexOfInputParam(name);
        return index < 0 ? null : server.Input[index];
      }
      else
      {
        int index = server.IndexOfOutputParam(name);
        return index < 0 ? null : server.Output[index];
      }
    }
  }
}
