/*
 * Lays out right-aligned Back, Next and Finish buttons wired to the view model's navigation
 * commands. Callers choose whether Back and Next start enabled, and Finish keeps its default.
 */
using Commands.ViewModels;

using Eto.Forms;

using Rhino.UI;

namespace Commands.UI.MeshRepair
{
  class NextBackButtons : Panel
  {
    public NextBackButtons(MeshRepairWizardViewModel dataContext, bool isBackEnabled, bool isNextEnabled)
    {
      // Commands are assigned, not bound, so each button keeps the command instance that exists at
      // construction.
      var layout = new StackLayout
      {
        Padding = 0,
        Spacing = MeshRepairWizardPanel.Spacing,
        Orientation = Orientation.Horizontal,
        HorizontalContentAlignment = HorizontalAlignment.Right,

        Items =
        {
          null,
          new Button
          {
            Text = Localization.LocalizeString("Back", 1230),
            Command = dataContext.BackCommand,
            Enabled = isBackEnabled,
          },
          new Button
          {
            Text = Localization.LocalizeString("Next", 1231),
            Command = dataContext.NextCommand,
            Enabled = isNextEnabled,
          },
          new Button
          {
            Text = Localization.LocalizeString("Finish", 1232),
            Command = dataContext.FinishCommand,
          }
        }
      };

      Content = layout;
    }
  }
}
