/*
 * Opens the online scripting guides through RCE.OpenUrl; enablement comes from WithEnabledCommand,
 * as no state handling is overridden.
 */
using Rhino.UI;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.CommandId("editor.openScriptingGuides")]
internal sealed class OpenScriptingGuidesCommands : WithEnabledCommand
{
  public OpenScriptingGuidesCommands()
  {
    Title = Localization.LocalizeString("Scripting Guide...", 531);
    Description = Localization.LocalizeString("Open online scripting guides in browser", 624);
  }

  public override void ExecuteWith(RCE rce) => RCE.OpenUrl("https://developer.scripting.example/guides/scripting/");
}
