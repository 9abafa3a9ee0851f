using System;
using Eto.Forms;
using Eto.Drawing;
using Rhino.UI;
using Rhino.Commands;

namespace Commands.Commands.Audit3dmFile
{
  /// <summary>
  /// Modal Eto dialog class to display a progress bar and label
  /// </summary>
  public class AuditProgressForm : Dialog<Result>
  {
    /// <summary>
    /// Evaluated once per process, so the layout assumes the glass appearance cannot change while
    /// the application runs.
    /// </summary>
    static readonly bool s_isLiquidGlass = DetectLiquidGlass();
    public ProgressBar ProgressIndicator;
    public Label ProcessingLabel;
    public Label ProcessingProgressLabel;

    // --------------------------------------------------------------------------------------------
    /// <summary>
    /// Property used to forward the action to invoke after the progress form is initialized.
    /// </summary>
    public Action StartAuditAction { get; set; }

    /// <summary>
    /// Constructor for AuditProgressForm
    /// </summary>
    public AuditProgressForm()
    {
      Title = Localization.LocalizeString("Audit3dmFile in progress", 2054);
      Resizable = false;
      // The glass appearance needs 15 extra pixels of height, for example 165 instead of 150, to
      // fit the padded Cancel row.
      Size = new Size(500, s_isLiquidGlass ? 165 : 150);
      // Starts as Cancel so that closing the window by any means other than a success report
      // counts as cancellation.
      Result = Result.Cancel;

      ProcessingLabel = new Label { Text = Localization.LocalizeString("Starting Audit3dmFile...", 2814) };
      ProcessingLabel.TextAlignment = TextAlignment.Left;

      ProgressIndicator = new ProgressBar
      {
        MaxValue = 100,
        Width = 200
      };

      ProcessingProgressLabel = new Label { Text = "" };
      ProcessingProgressLabel.TextAlignment = TextAlignment.Left;

      // An empty default button keeps Enter from triggering Cancel.
      DefaultButton = new Button();

      // Add Cancel button
      AbortButton = new Button { Text = Localization.LocalizeString("Cancel", 3387) };
      AbortButton.Click += (sender, e) =>
      {
        Close(Result.Cancel);
      };

      // Under glass the button row and the panel get extra right and bottom padding.
      var buttonsPadding = s_isLiquidGlass ? new Padding(0, 0, 10, 0) : new Padding(0);
      var panelPadding = s_isLiquidGlass ? new Padding(10, 10, 10, 20) : new Padding(10);

      TableLayout buttonsTable = new TableLayout
      {
        Padding = buttonsPadding,
        Spacing = new Size(5, 5),
        Rows = { new TableRow(null, AbortButton)}
      };

      Content = new TableLayout
      {
        Padding = panelPadding,
        Spacing = new Size(5, 5),
        Rows = { ProcessingLabel, ProgressIndicator, ProcessingProgressLabel, null, buttonsTable }
      };

      // Start the loading process after the form has shown
      Shown += (sender, e) =>
      {
        // The audit starts only after the dialog is visible, so progress reports always have a
        // shown form to update and close.
        StartAuditAction?.Invoke();
      };
    }

    /// <summary>
    /// Determines whether the Mac platform reports the glass appearance.
    /// </summary>
    private static bool DetectLiquidGlass()
    {
      // Any reflection failure, including a missing Mac assembly or type, is swallowed and treated
      // as no glass.
      try
      {
        foreach (var a in AppDomain.CurrentDomain.GetAssemblies())
        {
          if (a.GetName().Name.StartsWith("Eto.Mac", StringComparison.OrdinalIgnoreCase))
          {
            var t = a.GetType("Eto.Mac.MacVersion");
            // The property is read only if it is public, static and returns a bool; otherwise the
            // search goes on to the next assembly.
            if (t?.GetProperty("IsUsingGlass", System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Static)?.GetValue(null) is bool v) return v;
          }
        }
      }
      catch { }
      return false;
    }
  }
}
