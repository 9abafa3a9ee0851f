/*
 * Hidden command that clears Rhino's saved icon-theme settings by deleting every app-settings
 * entry whose key begins with the icon-theme prefix.
 */
using System;
using Rhino;
using Rhino.Commands;



namespace Commands.Commands.TestCommands;

[CommandStyle(Style.Hidden)]
public class TestResetIconThemesCommand : Command
{
    const string Key = "Rhino.Options.TabPanels.IconTheme";
    public override string EnglishName => "TestResetIconThemes";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
        var settings = PersistentSettings.RhinoAppSettings;
        foreach (var key in settings.Keys)
        {
            if (!key.StartsWith(Key))
                continue;
            // A matching key may hold a nested settings group, a plain value, or both, so both
            // deletions run for each key.
            settings.DeleteChild(key);
            settings.DeleteItem(key);
        }
        return Result.Success;
    }
}
