/*
 * Extends ICode with synchronous and asynchronous ways to read its language spec or its whole
 * content.
 */
using System.Threading.Tasks;

using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code
{
  public interface ICodeDeferred : ICode
  {
    #region Methods
    Task<bool> TryReadLanguageSpecAsync();

    bool TryReadLanguageSpec();

    Task<bool> TryReadAsync();

    bool TryRead();

    Task ReadAsync();

    void Read();
    #endregion
  }
}
