/*
 * Shows the results of a 3dm file audit as an Eto panel with two tabs: a summary panel of labels
 * and a read-only text log. The tab control is built in the constructor and built again in
 * OnPreLoad. Both pages get their content from lazily cached properties, so each rebuild places
 * the same summary panel and log area into new tabs. UpdateFileOverviewData copies values from the
 * static Audit3dmFileCommand.Auditor into those controls. Tab selection changes and page clicks
 * are written to the Rhino UI log.
 */
using Eto.Forms;
using Rhino.UI;
using System;

namespace Commands.Commands.Audit3dmFile
{
  public class FileOverview : Panel
  {
    public FileOverview()
    {
      Content = Create();
    }

    /// <summary>
    /// Each rebuild makes a new tab control and pages, but their contents are the cached summary
    /// panel and log area, so the text already in them stays.
    /// </summary>
    protected override void OnPreLoad(EventArgs e)
    {
      base.OnPreLoad(e);
      // Reset whole thing to get rid of stale data
      Content = Create();
    }

    /// <summary>Creates the default content for this panel, containing the default tab control.</summary>
    public Control Create() => DefaultTabs();

    private TabControl DefaultTabs()
    {
      var tabControl = CreateTabControl();
      LogEvents(tabControl);

      // Define controls
      tabControl.Pages.Add(new TabPage { Text = "Audit Summary", Content = TabOne() });
      tabControl.Pages.Add(new TabPage { Text = "Legacy Log", Content = AuditTextLogArea });

      // Runs after both pages are added, so each page gets its click-logging handler.
      foreach (TabPage item in tabControl.Pages)
        LogEvents(item);

      return tabControl;
    }

    /// <summary>Override this to change the type of tab control this panel uses.</summary>
    protected TabControl CreateTabControl() => new TabControl();

    private Control TabOne() => AuditSummaryPanel;

    private Control TabTwo()
    {
      var panel = new Panel();
      return panel;
    }

    private void LogEvents(TabControl control)
    {
      control.SelectedIndexChanged += (a, b) =>
        Log.Write(control, "SelectedIndexChanged, Index: {0}", control.SelectedIndex);
    }

    private void LogEvents(TabPage control)
    {
      control.Click += (a, b) => Log.Write(control, "Click, Item: {0}", control.Text);
    }

    public AuditSummaryPanel AuditSummaryPanel
    {
      // The first get creates the panel and later gets return that same instance, so every rebuilt
      // tab shows one shared summary panel.
      get { return m_auditSummaryPanel ?? (m_auditSummaryPanel = new AuditSummaryPanel()); }
      private set { m_auditSummaryPanel = value; }
    }
    private AuditSummaryPanel m_auditSummaryPanel;
    public TextArea AuditTextLogArea
    {
      get
      {
        return m_auditTextLogArea ?? (m_auditTextLogArea = new TextArea
        {
          ReadOnly = true,
          Text = ""
        });
      }
      private set { m_auditTextLogArea = value; }
    }

    private TextArea m_auditTextLogArea;

    /// <summary>
    /// Reads from the auditor's FileInfo and AuditTextLog at call time, so it gives current values
    /// only after the auditor has filled them; the summary labels are filled first, then the log
    /// text is replaced.
    /// </summary>
    public void UpdateFileOverviewData()
    {
      UpdateAuditSummaryPanel();
      AuditTextLogArea.Text = Audit3dmFileCommand.Auditor.AuditTextLog;
    }

    private void UpdateAuditSummaryPanel()
    {
      AuditSummaryPanel.FileVersionValueLabel.Text =
        Audit3dmFileCommand.Auditor.FileInfo.ArchiveVersion.ToString();
      AuditSummaryPanel.AppNameValueLabel.Text =
        Audit3dmFileCommand.Auditor.FileInfo.AppName.ToString();
      AuditSummaryPanel.AppURLValueLabel.Text =
        Audit3dmFileCommand.Auditor.FileInfo.AppURL.ToString();
      AuditSummaryPanel.AppDetailsValueLabel.Text =
        Audit3dmFileCommand.Auditor.FileInfo.AppDetails.ToString();
      AuditSummaryPanel.CreatedOnValueLabel.Text =
        Audit3dmFileCommand.Auditor.FileInfo.CreatedOn.ToString();
      AuditSummaryPanel.CreatedByValueLabel.Text =
        Audit3dmFileCommand.Auditor.FileInfo.CreatedBy.ToString();
      AuditSummaryPanel.LastEditedOnValueLabel.Text =
        Audit3dmFileCommand.Auditor.FileInfo.LastEditedOn.ToString();
      AuditSummaryPanel.LastEditedByValueLabel.Text =
        Audit3dmFileCommand.Auditor.FileInfo.LastEditedBy.ToString();
      AuditSummaryPanel.RevisionCountValueLabel.Text =
        Audit3dmFileCommand.Auditor.FileInfo.Revision.ToString();

      // Notes fall back to an empty string when FileInfo or its Notes is null.
      var notesText = string.Empty;
      if (Audit3dmFileCommand.Auditor.FileInfo != null && Audit3dmFileCommand.Auditor.FileInfo.Notes != null)
        notesText = Audit3dmFileCommand.Auditor.FileInfo.Notes.ToString();
      // A 600-character note is cut to its first 450 characters; shorter notes are shown whole.
      AuditSummaryPanel.NotesValueLabel.Text = (notesText.Length > 450) ? notesText.Substring(0, 450) : notesText;

      // N0 adds group separators and no decimals, e.g. 1234567 shows as "1,234,567 bytes" under an
      // English culture.
      AuditSummaryPanel.FileSizeValueLabel.Text =
        $"{Audit3dmFileCommand.Auditor.FileInfo.SerializedSizeInBytes:N0} bytes";
      AuditSummaryPanel.LegacyAuditFileSizeValueLabel.Text =
        $"{Audit3dmFileCommand.Auditor.FileInfo.LegacyAuditSizeInBytes:N0} bytes";
      AuditSummaryPanel.AuditFileSizeValueLabel.Text =
        $"{Audit3dmFileCommand.Auditor.FileInfo.AuditSizeInBytes:N0} bytes";

      AuditSummaryPanel.AuditCommandSummaryLabel.Text =
        Audit3dmFileCommand.Auditor.FileInfo.AuditCommandSummary;

      // Find deltas from legacy audit and new audit versions
      var sizeDifferenceLegacyDeltaFromNew = Audit3dmFileCommand.Auditor.FileInfo.SerializedSizeInBytes - Audit3dmFileCommand.Auditor.FileInfo.LegacyAuditSizeInBytes;
      var sizeDifferenceAuditDeltaFromNew = Audit3dmFileCommand.Auditor.FileInfo.SerializedSizeInBytes - Audit3dmFileCommand.Auditor.FileInfo.AuditSizeInBytes;

      // Deltas use plain ToString, without the separators or "bytes" unit of the size labels.
      AuditSummaryPanel.LegacyToFileSizeDeltaValueLabel.Text = sizeDifferenceLegacyDeltaFromNew.ToString();
      AuditSummaryPanel.AuditToFileSizeDeltaValueLabel.Text = sizeDifferenceAuditDeltaFromNew.ToString();
    }

  }
}
