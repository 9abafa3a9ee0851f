/*
 * Builds a query template from a code item or a URI; both constructors set fields first, then
 * ReadText loads the URI's stored data as characters only when no text exists yet.
 */
using System;

using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Languages
{
  internal sealed class LanguageSpecQuery : Template
  {
    public LanguageSpecQuery(ICode icode)
    {
      if (icode == null)
      {
        throw new ArgumentNullException("icode");
      }

      Text = icode.Text;
      Title = icode.Title;
      Uri = icode.Uri;

      ReadText();
    }

    public LanguageSpecQuery(Uri uri)
    {
      if (uri == null)
      {
        throw new ArgumentNullException("uri");
      }

      Uri = uri;

      ReadText();
    }

    private void ReadText()
    {
      if ((!this.HasText() &&
        this.HasUri()))
      {
        // Text copied from a code item is kept; storage is read only to fill in missing text.
        var data = Uri.GetStorage().Load().Data;

        Text = StorageCharData.GetCharacters(data, null);
      }
    }
  }
}
