using System;
using System.Collections.Generic;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Serialization
{
  /// <summary>
  /// Implementation of <see cref="CodeSerializer{TCode}"/> that targets the base
  /// <see cref="Code"/> type.
  /// </summary>
  public abstract class CodeSerializer : CodeSerializer<Code>
  {
    protected CodeSerializer(Code code) : base(code)
    {
    }
  }

  /// <summary>
  /// Base `read storage` and `write storage` support for instance of
  /// type <see cref="Code"/>.
  /// </summary>
  /// <typeparam name="TCode"><see cref="Code"/> type.</typeparam>
  public abstract class CodeSerializer<TCode> : ICodeSerializer
    where TCode : Code
  {
    /// <summary>
    /// The code this serializer reads into and writes from; it is set once by the constructor.
    /// </summary>
    protected readonly TCode m_code;

    /// <summary>
    /// Write `source code` to a <see cref="StorageData"/>.
    /// </summary>
    /// <param name="currentState">Currently stored data / signature state.</param>
    public abstract StorageData Serialize(StorageState currentState);

    /// <summary>
    /// Read `source code` from a <see cref="StorageState"/> instance. 
    /// </summary>
    /// <param name="currentState">Currently stored data / signature state.</param>
    /// <returns>A <see cref="CodeState"/> instance.</returns>
    public abstract CodeState Deserialize(StorageState currentState);

    /// <summary>
    /// Load `source code` from a <see cref="StorageState"/> instance.
    /// </summary>
    /// <param name="currentState">Currently stored data / signature state.</param>
    public abstract void Load(StorageState currentState);

    protected CodeSerializer(TCode code)
    {
      m_code = code;
    }
  }

  /// <summary>
  /// A snapshot of a code's fields, made as a Template so that CreateCode can rebuild a live code
  /// from it.
  /// </summary>
  public class CodeState : Template
  {
    /// <inheritdoc />
    public override Code CreateCode()
    {
      return ICodeExtensions.CreateCode(this);
    }

    public CodeState(Guid id, Languages.LanguageSpec languageSpec, string? title, string text, Uri? uri, string? environId,
      IEnumerable<Param> inputs, IEnumerable<Param> outputs)
    {
      Id = id;
      LanguageSpec = languageSpec;
      Title = title;
      Text = text;
      Uri = uri;
      EnvironId = environId;
      Inputs = inputs;
      Outputs = outputs;
    }

    /// <summary>
    /// Copies the values from the given code. Inputs and outputs are kept as the same sequences.
    /// </summary>
    protected CodeState(ICode code) : this(code.Id, code.LanguageSpec, code.Title, code.Text, code.Uri, code.EnvironId, code.Inputs, code.Outputs)
    {
    }
  }
}
