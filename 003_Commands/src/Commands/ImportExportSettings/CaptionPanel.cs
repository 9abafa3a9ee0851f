using Eto.Forms;

namespace Commands.Commands.ImportExportSettings
{
  /// <summary>The title and description above the pages of a <see cref="WizardDialog"/>.</summary>
  internal class CaptionPanel : Panel
  {
    public CaptionPanel()
    {
      Content = new StackLayout { Items = { Text, Description } };
    }

    public Label Text { get; } = new Label();
    public Label Description { get; } = new Label();
  }
}
