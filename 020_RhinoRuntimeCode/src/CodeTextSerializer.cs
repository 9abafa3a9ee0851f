/*
 * Moves code text to and from character storage, keeping the stored encoding and taking the other
 * fields from the existing code.
 */
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code
{
  public class CodeTextSerializer : CodeStorageSerializer<Code, CodeState>
  {
    public override StorageData Write(Code code, StorageState currentState, StorableSerializerContext context)
    {
      // The encoding comes from the current stored data, so a rewrite keeps it.
      return new StorageCharData(code.Text, StorageCharData.GetEncoding(currentState.Data));
    }

    public override CodeState Read(StorageState currentState, ICode code)
    {
      return new CodeState(
        code.Id,
        code.LanguageSpec,
        code.Title,
        code.Description,
        StorageCharData.GetCharacters(currentState.Data),
        code.Uri,
        code.Inputs,
        code.Outputs,
        code.Signature
      );
    }

    public override void Read(Code code, StorageState currentState)
    {
      // Updates the given code in place rather than building a new state.
      code.Text.Set(StorageCharData.GetCharacters(currentState.Data));
    }
  }
}
