using System.Collections.Generic;

namespace Rhino.Runtime.Code.Parameters
{
  /// <summary>
  /// The parameters a code takes, by id, before any value is set.
  /// </summary>
  public interface IParamsTemplate
  {
    IEnumerable<string> GetParamIds(Code code);
  }
}
