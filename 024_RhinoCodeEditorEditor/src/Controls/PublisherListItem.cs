/*
 * Presents a publisher identity as a list item, with a shared Empty item standing for no author.
 */
using Eto.Forms;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Projects;
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Controls;

internal sealed class PublisherListItem : IListItem
{
  public static PublisherListItem Empty { get; } = new(PublisherIdentity.Empty);

  #region Properties

  /// <summary>
  /// The key is the publisher's hash code rendered as a decimal string.
  /// </summary>
  public string Key => Publisher.GetHashCode().ToString();

  public string Text
  {
    get
    {
      if (Publisher == PublisherIdentity.Empty)
        return Localization.LocalizeString("No Author", 474);

      // A named publisher shows as name followed by email in parentheses; otherwise only the email
      // appears, in parentheses.
      return Publisher.HasName
          ? string.Format(Localization.LocalizeString("{0} ({1})", 475), Publisher.Name, Publisher.Email)
          : string.Format(Localization.LocalizeString("({0})", 476), Publisher.Email);
    }
    // Text is computed from the publisher, so assigned values are discarded.
    set { }
  }

  public PublisherIdentity Publisher { get; }

  #endregion Properties

  #region Initialization

  public PublisherListItem(PublisherIdentity publisher) => Publisher = publisher;

  #endregion Initialization
}
