/*
 * Flips the layout option that shows the browser side panel and mirrors that option as the
 * command's highlight. It declares layout options as its options scope and any editor as its state
 * scope.
 */
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.CommandId("editor.toggleBrowser", null, Eto.Forms.Keys.Application | Eto.Forms.Keys.B)]
internal sealed class BrowserToggleCommand : BaseCommand
{
  #region Properties

  public override OptionsScope OptionsScope { get; } = OptionsScope.LayoutOptions;
  public override StateScope StateScope { get; } = StateScope.AnyEditor;

  #endregion Properties

  #region Initialization

  public BrowserToggleCommand()
  {
    Title = Localization.LocalizeString("Toggle Browser", 120);
    Description = Localization.LocalizeString("Toggle browser side panel", 121);
  }

  #endregion Initialization

  #region Methods

  public override void ExecuteWith(RCE rce) => rce.ActiveOptions.ShowBrowser = !rce.ActiveOptions.ShowBrowser;
  public override void UpdateOptions(RCE rce) => Highlighted = rce.ActiveOptions.ShowBrowser;

  /// <summary>
  /// Only the Unloaded state disables this command; Unloading and every other state leave it
  /// enabled, unlike the console toggle.
  /// </summary>
  public override void UpdateState(RCE rce)
  {
    if (rce.ActiveState.CurrentState == EditorState.Unloaded)
    {
      Enabled = false;
      return;
    }

    Enabled = true;
  }

  #endregion Methods
}
