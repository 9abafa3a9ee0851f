using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Execution
{
  public class SourceLibrary : Library<SourceCode>, IEnumerable<SourceCode>
  {
    /// <summary>
    /// Any by default, so libraries built without a spec list every code.
    /// </summary>
    public LanguageSpec LanguageSpec { get; set; } = LanguageSpec.Any;

    #region Constructors

    /// <summary>
    /// Initializes a new instance of the <see cref="SourceLibrary"/> class.
    /// </summary>
    [DataConstructor]
    protected SourceLibrary() { }

    /// <inheritdoc />
    public SourceLibrary(Uri baseUri, bool isReadOnly = false)
      : base(baseUri)
    {
      IsReadOnly = isReadOnly;
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="SourceLibrary"/> class.
    /// </summary>
    /// <param name="baseUri">The base URI.</param>
    /// <param name="spec">The language spec of the library.</param>
    public SourceLibrary(Uri baseUri, LanguageSpec spec, bool isReadOnly = false)
      : base(baseUri)
    {
      LanguageSpec = spec;
      IsReadOnly = isReadOnly;
    }

    #endregion

    #region Methods

    /// <summary>
    /// Adds the specified code as a source.
    /// </summary>
    /// <param name="code">The code.</param>
    public virtual void Add(ICode code)
    {
      // Each call wraps the code in a new SourceCode.
      Add(new SourceCode(code));
    }

    public virtual void Add(SourceCode source)
    {
      // Nothing is checked against LanguageSpec here. Codes of other languages are stored but
      // hidden when read.
      LockAndAdd(source);
    }
    #endregion

    protected override IEnumerable<SourceCode> SafeGetCodes()
    {
      // Where is lazy, so LanguageSpec is read when the result is enumerated. Changing it later
      // changes which codes appear.
      return m_codes.Where(c => LanguageSpec.Matches(c.LanguageSpec));
    }

    IEnumerator IEnumerable.GetEnumerator()
    {
      return GetEnumerator();
    }

    public IEnumerator<SourceCode> GetEnumerator()
    {
      return GetCodes().GetEnumerator();
    }
  }
}
