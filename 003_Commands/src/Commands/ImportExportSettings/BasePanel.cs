using Eto.Forms;

namespace Commands.Commands.ImportExportSettings
{
  /// <summary>The panel a <see cref="WizardDialog"/> shows its current page in.</summary>
  internal class BasePanel : Panel
  {
  }
}
