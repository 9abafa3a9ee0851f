/*
 * Closes the editor through RCE.Close and keeps the command disabled whenever the editor options
 * say it is embedded.
 */
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.CommandId("editor.closeEditor", null, Eto.Forms.Keys.None, true, false)]
internal sealed class CloseCommand : WithInitCommand
{
  #region Initialization

  public CloseCommand()
  {
    Title = Localization.LocalizeString("Close Editor", 192);
    Description = Localization.LocalizeString("Close editor", 193);
  }

  #endregion Initialization

  #region Methods

  public override void ExecuteWith(RCE rce) => rce.Close();

  public override void UpdateState(RCE rce)
  {
    base.UpdateState(rce);
    // Starts from the base result and can only narrow it, so an embedded editor stays disabled
    // even when the base enables it.
    Enabled &= !rce.Options.Embedded;
  }

  #endregion Methods
}
