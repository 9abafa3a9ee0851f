/*
 * Shows, hides or toggles a tab panel container. Interactive runs open the container browser.
 * Scripted runs go through Script, which asks for a container name, looks it up first as a dock
 * bar id and then by name, and prompts for visibility with Toggle as the default. The dock bar is
 * shown or hidden, and the layout recalculated, only when the requested state differs from the
 * current one; the result is always echoed to the command line.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Internal.TabPanels;

namespace Commands.Commands.TabPanels
{
    [CommandStyle(Style.Hidden)]
    public class ShowContainersCommand : Command
    {
        public override string EnglishName => LOC.COMMANDNAME("ShowContainers");

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            if (mode == RunMode.Interactive)
                return Rhino.UI.Internal.TabPanels.Controls.TabPanelBrowser.Browse();

            return Script(doc);
        }

        /// <summary>
        /// Use this command in scripts
        /// </summary>
        /// <param name="doc"></param>
        /// <returns></returns>
        Result Script(RhinoDoc doc)
        {
            string name = string.Empty;

            Result rc = RhinoGet.GetString(LOC.STR("Container name", this), false, ref name);
            if (rc != Result.Success)
                return rc;

            Guid id;
            // The parse result is not checked: whenever the id lookup returns null, the ?? falls
            // back to a lookup by name.
            Guid.TryParse(name, out id);

            TabPanelCollection collection = TabPanelCollections.FromDockBarId(id) ?? TabPanelCollections.FromName(name);

            if (collection == null)
            {
                RhinoApp.WriteLine(LOC.STR("Container not found", this));
                return Result.Failure;
            }

            GetOption gate = new GetOption();
            gate.SetCommandPrompt(LOC.STR("Container visibility", this));
            // AcceptNothing lets Enter end the prompt; that result, like typed text, is treated as
            // Toggle below.
            gate.AcceptNothing(true);
            gate.SetDefaultString(LOC.STR("Toggle", this));

            int idx_show = gate.AddOption(LOC.STR("Show", this));
            int idx_hide = gate.AddOption(LOC.STR("Hide", this));
            int idx_toggle = gate.AddOption(LOC.STR("Toggle", this));

            gate.Get();
            if (gate.CommandResult() != Result.Success)
                return gate.CommandResult();

            bool isVisible = collection.IsVisible;

            // Example: picking Show on a hidden container sets isVisible to true, while Toggle or
            // Enter on a visible container sets it to false.
            if (gate.Result() == GetResult.Option)
            {
                if (gate.OptionIndex() == idx_show)
                    isVisible = true;
                else if (gate.OptionIndex() == idx_hide)
                    isVisible = false;
                else if (gate.OptionIndex() == idx_toggle)
                    isVisible = !isVisible;
                else
                    return Result.Nothing;
            }
            else if (gate.Result() == GetResult.String || gate.Result() == GetResult.Nothing)
            {
                isVisible = !isVisible;
            }
            else
                return Result.Nothing;

            // The dock bar and the layout are touched only when the state changes, but the message
            // below is written in either case.
            if (isVisible != collection.IsVisible)
            {
                TabPanelDockBars.Show(collection.DockBarId, isVisible);
                TabPanelDockBars.RecalculateRhinoLayout();
            }

            if (isVisible)
                RhinoApp.WriteLine(string.Format(LOC.STR("Container '{0}' shown", this), collection.Name));
            else
                RhinoApp.WriteLine(string.Format(LOC.STR("Container '{0}' hidden", this), collection.Name));

            return Result.Success;
        }
    }
}
