/*
 * Stores whether the Eto linetypes options panel is enabled, using a No/Yes toggle prompt bound to
 * the EnableETOLinetypes setting. ShowEtoLinetypes is loaded from the setting when the command
 * object is constructed. RunCommand never updates it.
 */
using Rhino;
using Rhino.UI;


namespace Commands.Commands.TestCommands
{
  [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
  public class TestEnableETOLinetypesOptions : Rhino.Commands.Command
  {
    public static bool ShowEtoLinetypes;
    private static TestEnableETOLinetypesOptions _instance;
    public TestEnableETOLinetypesOptions()
    {
      _instance = this;
      ShowEtoLinetypes = GetEtoLinetypesVisibleState();
    }

    public static TestEnableETOLinetypesOptions Instance => _instance;

    public bool GetEtoLinetypesVisibleState()
    {
      return Settings.GetBool("EnableETOLinetypes", false);
    }

    public override string EnglishName => "TestEnableETOLinetypesOptions";

    protected override Rhino.Commands.Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      var toggle = new Rhino.Input.Custom.OptionToggle(Settings.GetBool("EnableETOLinetypes", false), "No", "Yes");

      var go = new Rhino.Input.Custom.GetOption();
      go.SetCommandPrompt("Enable ETO Linetypes Options panel? (Requires Restart)");
      go.AddOptionToggle("Enable", ref toggle);

      // Only a click on the Enable toggle returns Option and saves the flipped value. Every other
      // result returns Cancel and leaves the setting untouched.
      go.Get();
      if (go.Result() != Rhino.Input.GetResult.Option)
        return Rhino.Commands.Result.Cancel;

      Settings.SetBool("EnableETOLinetypes", toggle.CurrentValue);

      return Rhino.Commands.Result.Success;
    }
  }
}
