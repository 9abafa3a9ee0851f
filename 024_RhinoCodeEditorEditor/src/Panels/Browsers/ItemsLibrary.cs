/*
 * Fast stored library whose entries are templates, with each code item wrapped in a
 * StoredTemplate.
 */
using Rhino.Runtime.Code.Storage;

namespace RhinoCodeEditor.Editor.Panels.Browsers;

using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Languages;

sealed class ItemsLibrary : StoredFastLibrary<StoredTemplate>
{
  public ItemsLibrary(IStorageSite site, Uri baseUri, LanguageSpec languageSpec)
    : base(site, baseUri, languageSpec)
  {
  }

  protected override StoredTemplate CreateEntry(ICode code)
  {
    return new StoredTemplate(code);
  }
}
