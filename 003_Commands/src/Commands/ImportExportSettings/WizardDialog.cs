using Eto.Forms;
using Rhino.Commands;
using Rhino.UI.Forms;

namespace Commands.Commands.ImportExportSettings
{
  /// <summary>
  /// Dialog that steps through <see cref="NewWizardPage"/>s with Back and Next; the default
  /// button finishes the wizard on a page that has no next page.
  /// </summary>
  internal abstract class WizardDialog : CommandDialog
  {
    readonly BasePanel m_frame = new BasePanel { ID = "frame" };
    readonly Button m_back = new Button { Text = "Back" };
    readonly Button m_next = new Button { Text = "Next" };

    protected WizardDialog(NewWizardPage firstPage)
    {
      m_back.Click += (s, e) => ShowPage(CurrentPage?.PreviousPage);
      m_next.Click += (s, e) => ShowPage(CurrentPage?.GetNextPage());
      DefaultButton.Text = "Finish";
      DefaultButton.Click += (s, e) => { if (!FinishWizard()) Result = Result.Cancel; };
      PositiveButtons.Insert(0, m_next);
      PositiveButtons.Insert(0, m_back);
      Content = new StackLayout
      {
        HorizontalContentAlignment = HorizontalAlignment.Stretch,
        Items = { new CaptionPanel(), new StackLayoutItem(m_frame, true) }
      };
      ShowPage(firstPage);
    }

    public NewWizardPage CurrentPage { get; private set; }

    void ShowPage(NewWizardPage page)
    {
      if (page == null)
        return;
      // Each page after the first works on the data context its caller handed it.
      CurrentPage = page;
      m_frame.Content = page;
      UpdateButtons();
    }

    /// <summary>
    /// Back shows while there is a page before this one; Next while the page can go on; Finish on
    /// the last page.
    /// </summary>
    protected void UpdateButtons()
    {
      var page = CurrentPage;
      m_back.Enabled = page?.PreviousPage != null;
      var hasNext = page != null && page.HasNextPage();
      m_next.Enabled = hasNext && page.CanAdvanceToNextPage();
      DefaultButton.Enabled = page != null && !hasNext;
    }

    /// <summary>Called when Finish is pressed; false closes the wizard as cancelled.</summary>
    protected abstract bool FinishWizard();
  }
}
