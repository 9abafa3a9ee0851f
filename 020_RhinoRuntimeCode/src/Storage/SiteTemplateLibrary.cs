using System;
using System.Collections.Generic;
using Rhino.Runtime.Code.Collections;
using Rhino.Runtime.Code.Languages;

namespace Rhino.Runtime.Code.Storage;

/// <summary> A source-code library. </summary>
/// <typeparam name="TCode"> The Code Type </typeparam>
public class SiteTemplateLibrary<TCode> : SiteLibrary<TCode>, IEnumerable<TCode>
    where TCode : Template
{
    //////////////////////////////////////////////////////////////////////////////////////////
    #region static methods...

    /// <summary> Creates a new code library </summary>
    /// <param name="baseUri">          URI of the base. </param>
    public static SiteTemplateLibrary<TCode> Empty(Uri baseUri) { return new(baseUri);  }

    /// <summary> Creates a new code library </summary>
    /// <param name="entrySpec">        The language specification for this site. </param>
    /// <param name="baseUri">          URI of the base. </param>
    public static SiteTemplateLibrary<TCode> Empty(Uri baseUri, LanguageSpec entrySpec) { return new(baseUri, entrySpec); }

    #endregion
    //////////////////////////////////////////////////////////////////////////////////////////
    #region constructors...

    public SiteTemplateLibrary(Uri baseUri)
        : base(baseUri)
    {
    }

    /// <summary>
    /// Starts empty with the given language spec; templates added later go through Add.
    /// </summary>
    public SiteTemplateLibrary(Uri baseUri, LanguageSpec entrySpec)
        : base(baseUri, entrySpec)
    {
    }

    /// <summary>
    /// With only a template given, the library accepts any language, because LanguageSpec.Any is
    /// passed through as the spec.
    /// </summary>
    public SiteTemplateLibrary(Uri baseUri, TCode entry)
        : this(baseUri, LanguageSpec.Any, entry )
    {
    }

    /// <summary>
    /// The entry is handed to the base together with the spec; this overload does no checking of
    /// its own before that.
    /// </summary>
    public SiteTemplateLibrary(Uri baseUri, LanguageSpec entrySpec, TCode entry)
        : base(baseUri, entrySpec, entry )
    {
    }

    /// <summary>
    /// Without a spec, LanguageSpec.Any is used, matching the single-entry overload, so the
    /// language is never narrowed by the entries themselves.
    /// </summary>
    public SiteTemplateLibrary(Uri baseUri, IEnumerable<TCode> entries)
        : base(baseUri, LanguageSpec.Any, entries )
    { 
    }

    /// <summary>
    /// The entries sequence is passed to the base as given, so an empty sequence gives an empty
    /// library.
    /// </summary>
    public SiteTemplateLibrary(Uri baseUri, LanguageSpec entrySpec, IEnumerable<TCode> entries)
        : base(baseUri, entrySpec, entries )
    { 
    }

    #endregion
    //////////////////////////////////////////////////////////////////////////////////////////
    #region methods...

    public virtual void Add(TCode code) { this.LockAndAdd(code); }

    #endregion
    //////////////////////////////////////////////////////////////////////////////////////////
    #region overrides...

    public override bool IsHidden(ILibraryPath path) { return false; }

    /// <summary>
    /// Templates are never hidden, so enumeration and path lookups see every added code; both
    /// overloads must stay false together.
    /// </summary>
    public override bool IsHidden(TCode code) { return false; }

    #endregion
    //////////////////////////////////////////////////////////////////////////////////////////
    #region IEnumerable<IPage> override...

    /// <summary> Gets the enumerator. </summary>
    /// <returns> The enumerator. </returns>
    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return this.GetEnumerator(); }

    /// <summary> Gets the enumerator. </summary>
    /// <returns> The enumerator. </returns>
    public IEnumerator<TCode> GetEnumerator() { return this.GetCodes().GetEnumerator(); }

    #endregion
}
