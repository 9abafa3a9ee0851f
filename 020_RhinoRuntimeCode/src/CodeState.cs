using System;
using System.Collections.Generic;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code
{
  /// <summary>
  /// Describes information about <see cref="Code"/> at a point in time.
  /// Implements a mostly immutable <see cref="ICode"/> that isn't associated
  /// with an <see cref="ICodeResolver"/>.
  /// </summary>
  public partial class CodeState : ICode, ISerializable
  {
    /// <summary>
    /// Creates a new <see cref="CodeState"/>.
    /// </summary>
    /// <param name="id"><inheritdoc cref="Id"/></param>
    /// <param name="spec"><inheritdoc cref="LanguageSpec"/></param>
    /// <param name="title"><inheritdoc cref="Title"/></param>
    /// <param name="description"><inheritdoc cref="Description"/></param>
    /// <param name="text"><inheritdoc cref="Text"/></param>
    /// <param name="uri"><inheritdoc cref="Uri"/></param>
    /// <param name="inputs"><inheritdoc cref="Inputs"/></param>
    /// <param name="outputs"><inheritdoc cref="Outputs"/></param>
    /// <param name="signature"><inheritdoc cref="Signature"/></param>
    public CodeState(Guid id, LanguageSpec spec, string title, string description, string text,
      Uri uri,
      IEnumerable<Param> inputs,
      IEnumerable<Param> outputs,
      string signature)
    {
      Id = id;
      // A null spec becomes LanguageSpec.Any, so LanguageSpec is never null.
      LanguageSpec = spec ?? LanguageSpec.Any;
      // Title, Description and Text are never null; a null argument becomes an empty string.
      Title = title ?? string.Empty;
      Description = description ?? string.Empty;
      Text = text ?? string.Empty;
      // Uri and Signature are kept as given and may be null.
      Uri = uri;
      // Each sequence is enumerated once into a new list, so later changes to the caller's
      // collection do not alter this state. A null inputs or outputs throws ArgumentNullException
      // from the List constructor.
      Inputs = new List<Param>(inputs);
      Outputs = new List<Param>(outputs);
      Signature = signature;
    }

    /// <summary>
    /// Copy constructor.
    /// </summary>
    protected CodeState(ICode code)
      : this(code.Id,
        code.LanguageSpec,
        code.Title,
        code.Description,
        code.Text,
        code.Uri,
        code.Inputs,
        code.Outputs,
        code.Signature)
    { }

    /// <inheritdoc cref="Code.Id" />
    public Guid Id { get; }

    /// <inheritdoc cref="Code.LanguageSpec" />
    public LanguageSpec LanguageSpec { get; }

    /// <inheritdoc cref="Code.Title" />
    public string Title { get; }

    /// <inheritdoc cref="Code.Description" />
    public string Description { get; }

    /// <inheritdoc cref="Code.Text" />
    public string Text { get; }

    /// <inheritdoc cref="Code.Uri" />
    public Uri Uri { get; }

    /// <inheritdoc cref="Code.Inputs" />
    public IEnumerable<Param> Inputs { get; }

    /// <inheritdoc cref="Code.Outputs" />
    public IEnumerable<Param> Outputs { get; }

    /// <inheritdoc cref="Code.Signature" />
    public string Signature { get; }
  }
}
