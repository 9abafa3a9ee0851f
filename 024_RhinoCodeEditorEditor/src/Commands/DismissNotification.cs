/*
 * Clears the active notification held by the editor's active state; enablement comes entirely from
 * WithInitCommand, since UpdateState is not overridden here.
 */
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.CommandId("editor.dismissNotification")]
internal sealed class DismissNotification : WithInitCommand
{
  #region Initialization

  public DismissNotification()
  {
    Title = Localization.LocalizeString("Dismiss Notification", 198);
    Description = Localization.LocalizeString("Clear active notification", 199);
  }

  #endregion Initialization

  #region Methods

  public override void ExecuteWith(RCE rce) => rce.ActiveState.DismissNotification();

  #endregion Methods
}
