// Stand-in for the host's command-line panel settings: the console is the command line here, so the
// Eto command UI is off unless a test turns it on.
namespace Rhino.UI
{
  public static class CommandPanels
  {
    /// <summary>Saved as "UseEtoCommandUI" in the application's advanced settings (the command bar's AdvancedSettings.Settings).</summary>
    public static bool UseEtoCommandUI
    {
      get { return PersistentSettings.RhinoAppSettings.TryGetChild("AdvancedSettings", out var settings) && settings.GetBool("UseEtoCommandUI", false); }
      set { PersistentSettings.RhinoAppSettings.AddChild("AdvancedSettings").SetBool("UseEtoCommandUI", value); }
    }
    public static CommandPromptLocation PromptLocation { get; set; } = CommandPromptLocation.SeparatePanel;
    public static CommandPromptStyle PromptStyle { get; set; } = CommandPromptStyle.Links;
  }
}
