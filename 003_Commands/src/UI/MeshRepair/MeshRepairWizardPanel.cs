/*
 * Base class for the mesh repair wizard pages. It holds each page's view model and shares spacing
 * and a help path through IHelp.
 */
using Commands.ViewModels;

using Eto.Drawing;
using Eto.Forms;

using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.UI.MeshRepair
{
  abstract class MeshRepairWizardPanel : Panel, IHelp
  {
    protected MeshRepairWizardPanel(MeshRepairWizardViewModel dataContext)
    {
      ViewModel = dataContext;
    }

    protected MeshRepairWizardViewModel ViewModel { get; }

    public static int Spacing => RhinoLayout.Spacing(RhinoLayout.SpacingType.WizardFormButtons).Height;

    /// <summary>
    /// Computed once when the type initializes, unlike Spacing, which is read on each call.
    /// </summary>
    public static Size SpacingSize = new Size(Spacing, Spacing);

    public string HelpUrl => "commands/meshrepair.htm";
  }
}
