/*
 * Shows the results of a 3dm file audit in three tabs: a summary, the legacy log text and a
 * legend, all filled from ViewModel. The tab contents are created lazily the first time their
 * properties are read, and the constructor reads them while building the tabs.
 * UpdateFileOverviewData must be called after ViewModel is set. It copies the ArchiveInfo fields
 * into the summary labels and copies the audit text into the log area. DisposeResources releases
 * the legend only if it was ever created.
 */
using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.FileIO;
using Rhino.UI;

namespace Commands.Commands.Audit3dmFile;

public class FileOverviewPanel : Panel
{
  private AuditSummaryPanel m_auditSummaryPanel;
  public AuditViewModel ViewModel { get; set; }
  public AuditSummaryPanel AuditSummaryPanel
  {
    // Creates the summary panel on first access, so it exists before DefaultTabs places it in a
    // tab page.
    get => m_auditSummaryPanel ?? (m_auditSummaryPanel = new());
    private set => m_auditSummaryPanel = value;
  }
  private LegacyLogControl m_legacyLogControl;
  public LegacyLogControl LegacyLogControl => m_legacyLogControl ?? (m_legacyLogControl = new());
  private LegendControl m_legendControl;
  public LegendControl LegendControl => m_legendControl ?? (m_legendControl = new());
  public TextArea LegacyLogArea => LegacyLogControl.TextArea;

  public FileOverviewPanel()
  {
    Content = Create();
  }

  public Control Create()
  {
    return DefaultTabs();
  }

  private TabControl DefaultTabs()
  {
    TabControl control = new();
    // Adds logging for tab changes. Each page gets its own click logging once all three pages have
    // been added.
    LogEvents(control);
    control.Pages.Add(new TabPage { Text = Localization.LocalizeString("Audit Summary", 3530), Content = AuditSummaryPanel });
    control.Pages.Add(new TabPage { Text = Localization.LocalizeString("Legacy Log", 3531), Content = LegacyLogControl });
    control.Pages.Add(new TabPage { Text = Localization.LocalizeString("Legend", 3936), Content = LegendControl });

    foreach (TabPage page in control.Pages)
    {
      LogEvents(page);
    }

    return control;
  }

  private void LogEvents(TabControl control)
  {
    control.SelectedIndexChanged += (a, b) => Log.Write(control, "SelectedIndexChanged, Index: {0}", control.SelectedIndex);
  }

  private void LogEvents(TabPage control)
  {
    control.Click += (a, b) => Log.Write(control, "Click, Item: {0}", control.Text);
  }

  /// <summary>
  /// If ViewModel is null, the log area is cleared but the summary labels keep whatever they showed
  /// before.
  /// </summary>
  public void UpdateFileOverviewData()
  {
    UpdateAuditSummaryPanel();
    LegacyLogArea.Text = ViewModel?.AuditTextLog ?? string.Empty;
  }

  private void UpdateAuditSummaryPanel()
  {
    // Returning early leaves the summary labels from the previous update unchanged, rather than
    // blanking them.
    if (ViewModel?.ArchiveInfo == null)
    {
      return;
    }

    AuditSummaryPanel.FileVersionValueLabel.Text = ViewModel.ArchiveInfo.ArchiveVersion.ToString();
    AuditSummaryPanel.AppNameValueLabel.Text = ViewModel.ArchiveInfo.AppName ?? string.Empty;
    AuditSummaryPanel.AppURLValueLabel.Text = ViewModel.ArchiveInfo.AppURL ?? string.Empty;
    AuditSummaryPanel.AppDetailsValueLabel.Text = ViewModel.ArchiveInfo.AppDetails ?? string.Empty;
    AuditSummaryPanel.CreatedOnValueLabel.Text = ViewModel.ArchiveInfo.CreatedOn.ToString();
    AuditSummaryPanel.CreatedByValueLabel.Text = ViewModel.ArchiveInfo.CreatedBy ?? string.Empty;
    AuditSummaryPanel.LastEditedOnValueLabel.Text = ViewModel.ArchiveInfo.LastEditedOn.ToString();
    AuditSummaryPanel.LastEditedByValueLabel.Text = ViewModel.ArchiveInfo.LastEditedBy ?? string.Empty;
    AuditSummaryPanel.RevisionCountValueLabel.Text = ViewModel.ArchiveInfo.Revision.ToString();
    var notes = string.Empty;
    if (ViewModel.ArchiveInfo.Notes != null)
    {
      notes = ViewModel.ArchiveInfo.Notes.ToString();
    }

    // Notes are cut to their first 450 characters. For example, notes of 600 characters show only
    // characters 0 to 449.
    AuditSummaryPanel.NotesValueLabel.Text = notes.Length > 450 ? notes.Substring(0, 450) : notes;
    AuditSummaryPanel.FileSizeValueLabel.Text =
      string.Format(Localization.LocalizeString("{0:N0} bytes", 803), ViewModel.ArchiveInfo.SerializedSizeInBytes);
    AuditSummaryPanel.LegacyAuditFileSizeValueLabel.Text =
      string.Format(Localization.LocalizeString("{0:N0} bytes", 939), ViewModel.ArchiveInfo.LegacyAuditSizeInBytes);
    AuditSummaryPanel.AuditFileSizeValueLabel.Text =
      string.Format(Localization.LocalizeString("{0:N0} bytes", 1454), ViewModel.ArchiveInfo.AuditSizeInBytes);
    var auditCommandSummary = ViewModel.ArchiveInfo.AuditCommandSummary;
    // A null summary shows an italic note in the disabled text colour in place of the issue list.
    if (auditCommandSummary == null)
    {
      var defaultFont = SystemFonts.Default();
      AuditSummaryPanel.AuditCommandSummaryLabel.Text = 
        Localization.LocalizeString("Issues only available when auditing the currently open document.", 3657);
      AuditSummaryPanel.AuditCommandSummaryLabel.Font = 
        new Font(defaultFont.FamilyName, defaultFont.Size, FontStyle.Italic);
      AuditSummaryPanel.AuditCommandSummaryLabel.TextColor = SystemColors.DisabledText;
    }
    else
    {
      var invalid = ViewModel.ArchiveInfo.InvalidObjectCount;
      string invalidMsg = null;
      if (invalid == 1)
      {
        invalidMsg = Localization.LocalizeString("1 invalid object found", 2974);
      }
      else if (invalid > 1)
      {
        invalidMsg = string.Format(Localization.LocalizeString("{0} invalid objects found", 2975), invalid);
      }

      // Combines the summary with the invalid-object message. A summary "S" with 3 invalid objects
      // gives "S", a new line, then "3 invalid objects found". A blank summary with 0 invalid
      // objects gives "No errors found."
      var text = !string.IsNullOrWhiteSpace(auditCommandSummary)
        ? invalidMsg != null ? auditCommandSummary + Environment.NewLine + invalidMsg : auditCommandSummary
        : invalidMsg ?? Localization.LocalizeString("No errors found.", 3658);
      AuditSummaryPanel.AuditCommandSummaryLabel.Text = text;
      // The default font and colour are set again because an earlier update may have left the
      // label italic and greyed out.
      AuditSummaryPanel.AuditCommandSummaryLabel.Font = SystemFonts.Default();
      AuditSummaryPanel.AuditCommandSummaryLabel.TextColor = SystemColors.ControlText;
    }
    // Each delta is the file size minus an audit size. For example, 10000 minus 9000 gives 1000.
    // The result can be negative and is shown as a raw number with no "bytes" formatting.
    var legacyLogToFileDeltaSizeInBytes =
      ViewModel.ArchiveInfo.SerializedSizeInBytes - ViewModel.ArchiveInfo.LegacyAuditSizeInBytes;
    var auditFileToFileDeltaSizeInBytes =
      ViewModel.ArchiveInfo.SerializedSizeInBytes - ViewModel.ArchiveInfo.AuditSizeInBytes;
    AuditSummaryPanel.LegacyToFileSizeDeltaValueLabel.Text = legacyLogToFileDeltaSizeInBytes.ToString();
    AuditSummaryPanel.AuditToFileSizeDeltaValueLabel.Text = auditFileToFileDeltaSizeInBytes.ToString();
  }

  public void DisposeResources()
  {
    // The null check means a legend that was never accessed is not created just to be disposed.
    m_legendControl?.DisposeResources();
  }
}
