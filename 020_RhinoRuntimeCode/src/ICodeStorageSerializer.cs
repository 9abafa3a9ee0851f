/*
 * Adds a read that turns a storage state and code into a code state.
 */
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code
{
  public interface ICodeStorageSerializer : IStorableSerializer<Code>
  {
    #region Methods
    CodeState Read(StorageState currentState, ICode code);
    #endregion
  }
}
