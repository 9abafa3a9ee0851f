using Eto.Forms;

namespace Commands.Commands.ImportExportSettings
{
  /// <summary>
  /// One page of a <see cref="WizardDialog"/>: it knows the page before it and makes the page
  /// after it.
  /// </summary>
  internal abstract class NewWizardPage : Panel
  {
    protected NewWizardPage(NewWizardPage previousPage)
    {
      PreviousPage = previousPage;
    }

    public NewWizardPage PreviousPage { get; }

    internal abstract bool HasNextPage();
    internal abstract bool CanAdvanceToNextPage();
    internal abstract NewWizardPage GetNextPage();
  }
}
