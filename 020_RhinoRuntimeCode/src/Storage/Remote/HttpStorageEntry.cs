/*
 * Holds script code whose text is fetched over HTTP. ReadAsync downloads the text from the source
 * URI, which may differ from the entry's own URI, and CreateCode then builds code in the entry's
 * language from that text.
 */
using Rhino.Runtime.Code.Languages;
using System;
using System.Threading.Tasks;

namespace Rhino.Runtime.Code.Storage.Remote
{
  public class HttpStorageEntry : StorageEntry
  {
    protected Uri m_sourceUri;

    public override async Task ReadAsync()
    {
      // The m_read flag keeps the downloaded text, so later calls return without fetching again.
      if (m_read)
        return;
      Text = await RhinoCode.GetStringAsync(m_sourceUri, 10);
      m_read = true;
    }

    public override Code CreateCode()
    {
      // Until ReadAsync has completed, creation falls back to the base behavior.
      if (m_read)
      {
        var code = this.GetLanguage().CreateCode(Id, Text);
        code.Title = Title;
        return code;
      }
      return base.CreateCode();
    }

    protected HttpStorageEntry() : base() => m_sourceUri = StorageExtensions.EmptyUri;

    public HttpStorageEntry(Uri uri) : base(uri) => m_sourceUri = uri;

    public HttpStorageEntry(Uri sourceUri, Uri uri) : base(uri) => m_sourceUri = sourceUri;

    public HttpStorageEntry(LanguageSpec spec, Uri uri) : base(spec, uri) => m_sourceUri = uri;

    public HttpStorageEntry(Uri sourceUri, LanguageSpec spec, Uri uri) : base(spec, uri) => m_sourceUri = sourceUri;

    public HttpStorageEntry(ICode code) : base(code) { m_sourceUri = code.Uri; Inputs = code.Inputs; Outputs = code.Outputs; }

    public HttpStorageEntry(Uri sourceUri, ICode code) : base(code) { m_sourceUri = sourceUri; Inputs = code.Inputs; Outputs = code.Outputs; }


    /// <summary>
    /// Equality compares Id, title and text only; the source URI is not part of the comparison.
    /// </summary>
    public override bool Equals(ICode other)
    {
      if (other == null)
        return false;
      if (Id != other.Id)
        return false;
      return this.EqualsTitle(other) && this.EqualsText(other);
    }
  }
}
