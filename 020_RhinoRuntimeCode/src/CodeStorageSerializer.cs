using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code
{
  /// <summary>
  /// A <see cref="CodeStorage"/>-specific serializer type to convert between
  /// <typeparamref name="TCode"/> and <typeparamref name="TCodeState"/>.
  /// </summary>
  /// <typeparam name="TCode">The type of source code.</typeparam>
  /// <typeparam name="TCodeState">The type of state the code will persist as.</typeparam>
  public abstract class CodeStorageSerializer<TCode, TCodeState> : ICodeStorageSerializer,
    IStorableSerializer<Code> // forwarding storage implementation to <TCode>-specific versions
    where TCode : Code
    where TCodeState : CodeState
  {
    /// <summary>
    /// Writes the state of <paramref name="code"/> to individual
    /// serializeable properties.
    /// </summary>
    /// <param name="code">The source code to include.</param>
    /// <param name="currentState">The storage state, including any custom data.</param>
    /// <param name="context">Additional information about how the data should be serialized.</param>
    public abstract StorageData Write(TCode code, StorageState currentState, StorableSerializerContext context);

    /// <summary>
    /// Creates a new default state from <paramref name="code"/>.
    /// This does not get passed into <see cref="Read(TCode, StorageState)"/>.
    /// </summary>
    /// <param name="currentState">The storage state, including any custom data.</param>
    /// <param name="code">The source code to include.</param>
    public abstract TCodeState Read(StorageState currentState, ICode code);

    /// <summary>
    /// Optional method to map <paramref name="currentState"/> onto
    /// <paramref name="code"/>, honoring any source overrides that have been
    /// saved.
    /// </summary>
    /// <param name="code">The source code to restore to.</param>
    /// <param name="currentState">The storage state, including any custom data.</param>
    public abstract void Read(TCode code, StorageState currentState);

    #region IStorableSerializer<Code> Members

    /// <summary>
    /// Explicit implementation, so callers holding only IStorableSerializer&lt;Code&gt; reach the
    /// TCode-specific abstract Write while the public surface shows the typed overload alone.
    /// </summary>
    StorageData IStorableSerializer<Code>.Write(Code code,
      StorageState currentState, StorableSerializerContext context)
    {
      // A code that is not a TCode, including null because the as cast yields null, throws
      // ArgumentTypeException naming the parameter and expected type instead of reaching the
      // derived Write.
      return Write((code as TCode) ?? throw new ArgumentTypeException(nameof(code), typeof(TCode)),
        currentState, context);
    }

    #endregion

    #region ICodeStorageSerializer Members
    
    CodeState ICodeStorageSerializer.Read(StorageState currentState, ICode code)
    {
      // The argument order selects the Read(StorageState, ICode) overload, and the returned
      // TCodeState is passed back as its CodeState base.
      return Read(currentState, code);
    }

    void IStorableSerializer<Code>.Read(Code code, StorageState currentState)
    {
      // Same type check as Write: a null or mismatched code throws before the derived Read runs.
      Read((code as TCode) ?? throw new ArgumentTypeException(nameof(code), typeof(TCode)), currentState);
    }

    #endregion
  }
}
