using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using Eto.Forms;
using Newtonsoft.Json;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime.InteropWrappers;
using Rhino.UI;
using Application = Eto.Forms.Application;

namespace Commands.Commands.Audit3dmFile
{
  /// <summary>
  /// ScriptRunner style lets this command call RunScript for the scripted fallback.
  /// </summary>
  [CommandStyle(Style.ScriptRunner)]
  public class Audit3dmFileCommand : Rhino.Commands.Command
  {
    /// <summary>
    /// Volatile plus the lock below gives double-checked lazy creation of one shared auditor for
    /// all runs.
    /// </summary>
    static volatile FileAuditor m_auditor;
    static readonly object      m_syncRoot = new object();
    public static FileAuditor Auditor
    {
      get
      {
        if (m_auditor == null)
        {
          lock (m_syncRoot)
          {
            if (m_auditor == null)
            {
              m_auditor = new FileAuditor();
            }
          }
        }

        return m_auditor;
      }
    }

    private static MainInterface m_mainInterface;
    public AuditProgressForm ProgressForm;

    public static Audit3dmFileCommand Instance { get; private set; }
    public bool AuditThisDocument { get; private set; }

    public override string EnglishName => LOC.COMMANDNAME("Audit3dmFile");

    public Audit3dmFileCommand()
    {
      Instance = this;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Scripted runs are passed to the older text-only command, because this one needs dialogs
      // and a report window.
      if (mode == RunMode.Scripted)
      {
        RhinoApp.RunScript("Audit3dmFileOld", false);
        return Result.Success;
      }

      // Dispose of the mainInterface so a new one can be created.
      m_mainInterface?.Dispose();
      m_mainInterface = null;

      // Prompt the user for the path to the (*.3dm) file they want to analyze
      var pathToFile = String.Empty;
      AuditThisDocument = false;
      using (GetString go = new GetString())
      {
        go.SetCommandPrompt(Localization.LocalizeString("Path to file to Audit", 2706));
        go.AcceptNothing(true);
        int thisDocOption = go.AddOption(Localization.LocalizeCommandOptionName("AuditThisFile", 2710));
        int pathOption = go.AddOption(Localization.LocalizeCommandOptionName("Browse", 2711));

        GetResult res = go.Get();
        if (res == GetResult.String)
        {
          // Surrounding spaces and quotes are stripped so that pasted quoted paths still resolve.
          pathToFile = go.StringResult().Trim(' ', '"');
        }
        else if (res == GetResult.Option)
        {
          if (go.OptionIndex() == thisDocOption)
          {
            pathToFile = doc.Path;
            AuditThisDocument = true;
          }
          else if (go.OptionIndex() == pathOption)
          {
            using (Eto.Forms.OpenFileDialog dlg = new Eto.Forms.OpenFileDialog())
            {
              dlg.Filters.Add(new FileFilter(Localization.LocalizeString("Rhino 3dm Files", 3388), "3dm"));
              var dlgResult = dlg.ShowDialog(Application.Instance.MainForm);
              if (dlgResult == DialogResult.Ok)
              {
                Log.Write(dlg, "Result: {0}, CurrentFilter: {1}, FileName: {2}", dlgResult, dlg.CurrentFilter, dlg.FileName);
                pathToFile = dlg.FileName;
              }
              else
              {
                Log.Write(dlg, "Result: {0}", dlgResult);
              }
            }
          }
          else
          {
            return Result.Cancel;
          }
        }
        else if (res == GetResult.Nothing)
        {
          // Pressing Enter with no input audits the current document, just like the AuditThisFile
          // option.
          pathToFile = doc.Path;
          AuditThisDocument = true;
        }
        else
        {
          return Result.Cancel;
        }
      }

      // Don't allow the audit to proceed until the file exists on the hard drive.
      // This restriction is here because <doc.Path> returns a string equal to the path you typed
      // when you opened the document last, not necessarily the path it currently lives at.
      // Of course you then don't get the opportunity to type the path, since the user should have already saved the file.
      if (String.IsNullOrEmpty(pathToFile) && !AuditThisDocument)
      {
        return Result.Nothing;
      }

      // Confirm the file exists.
      if (!File.Exists(pathToFile))
      {
        RhinoApp.WriteLine("File not found or not yet saved. Please save this file before running an audit.");
        return Result.Nothing;
      }

      // Confirm current unsaved changes have not occurred when auditing current document.
      if ((AuditThisDocument || pathToFile == doc.Path) && doc.Modified)
      {
        RhinoApp.WriteLine(Localization.LocalizeString("File has unsaved changes. Please save this file before running an audit.", 3617));
        return Result.Nothing;
      }

      // Make sure we're referring to the most recently saved version of this file, if it's open in Rhino and it hasn't changed since being saved
      // The alternate case is covered by the confirmation above that the file does not have unsaved changes that would invalidate its path as the source
      if (pathToFile == doc.Path)
      {
        AuditThisDocument = true;
      }

      // Pre-compute invalid object count for current document (must be on UI thread)
      // These values will be passed to FileAuditor to avoid modifying static state on background thread
      if (AuditThisDocument)
      {
        Auditor.PreComputedAuditCommandSummary = ExtractAuditSummary(doc);
        Auditor.PreComputedInvalidObjectCount = Auditor.CountInvalidObjects(doc);
      }
      else
      {
        Auditor.PreComputedAuditCommandSummary = null;
        // -1 marks that there is no precomputed invalid count, because the file is not the open
        // document.
        Auditor.PreComputedInvalidObjectCount = -1;
      }

      var vm = new AuditViewModel(Auditor);
      vm.AuditThisDocument = AuditThisDocument;
      ProgressForm = new AuditProgressForm();
      ProgressForm.Result = Result.Cancel;
      var ctSource = new CancellationTokenSource();
      try
      {
        var ct = ctSource.Token;
        var progressIndicator = new Progress<int>(ReportProgress);

        // 0 means success; any other value, including the unchanged -1, makes the command report
        // failure.
        var auditResult = -1;
        Task auditTask = null;

        // The audit runs on a background task once the progress form has been shown
        ProgressForm.StartAuditAction = () =>
        {
          auditTask = Task.Run(() =>
          {
            try
            {
              auditResult = Auditor.Audit3dmFile(pathToFile, String.Empty, progressIndicator, ct);

              // Exit if cancelled
              if (ct.IsCancellationRequested || auditResult != 0)
              {
                ((IProgress<int>)progressIndicator).Report(1000);
                return;
              }

              MainInterface mainInterface = null;
              // UI objects are created through Invoke on the UI thread, while the worker waits for
              // each step to finish.
              Application.Instance.Invoke(() =>
              {
                // Create a new Main Interface
                mainInterface = new MainInterface();

                // Instantiate the ViewModel with all data gathered about the file
                mainInterface.ViewModel = vm;

                m_mainInterface = mainInterface;
              });

              // Exit if cancelled
              if (ct.IsCancellationRequested)
              {
                return;
              }

              Application.Instance.Invoke(() =>
              {
                // First pass - no object details needed for file item children
                mainInterface.FileNavigatorView.LoadFileDataStore(progressIndicator, ct);
              });

              // Exit if cancelled
              if (ct.IsCancellationRequested)
              {
                return;
              }

              ((IProgress<int>)progressIndicator).Report(95);
              Application.Instance.Invoke(() =>
              {
                // Compute small ModelObjects for ViewModel. It's necessary to call this here
                // because the ModelObjectDetails dialog needs them when it is constructed.
                vm.ComputeSmallerItems(12, 250000);
              });

              // Exit if cancelled
              if (ct.IsCancellationRequested)
              {
                return;
              }

              ((IProgress<int>)progressIndicator).Report(96);
              Application.Instance.Invoke(() =>
              {
                // Second pass - rebuild with object details available for item children
                mainInterface.FileNavigatorView.LoadFileDataStore(null, CancellationToken.None);
              });

              // Exit if cancelled
              if (ct.IsCancellationRequested)
              {
                return;
              }

              ((IProgress<int>)progressIndicator).Report(97);
              Application.Instance.Invoke(() =>
              {
                // Set TreeMapper Data
                mainInterface.TreeMapView.UpdateTreemap();
              });

              // Exit if cancelled
              if (ct.IsCancellationRequested)
              {
                return;
              }

              ((IProgress<int>)progressIndicator).Report(99);
              Application.Instance.Invoke(() =>
              {
                // Update the FileOverview data
                mainInterface.FileOverviewPanel.UpdateFileOverviewData();
              });

              // Since progressIndicator.Report runs asynchronously, it's possible it will cause
              // the process to complete before all the data load for the UI is complete. Set this
              // as the last reported event.
              ((IProgress<int>)progressIndicator).Report(100);
            }
            catch (Exception ex)
            {
              // Any failure is sent as 1000 so the modal dialog never stays open waiting.
              RhinoApp.WriteLine(ex.Message);
              ((IProgress<int>)progressIndicator).Report(1000);
            }
          });
        };

        // Either the Closed event or user clicking "Cancel" will stop the process.
        if (ProgressForm.ShowModal() == Result.Cancel)
        {
          // The token is only checked between steps, so the worker may still be inside a step when
          // this returns.
          ctSource.Cancel();
          // The auditor is reset only after the worker ends, so the running task is not left
          // without its data.
          ReleaseAuditorAfter(auditTask);
          ProgressForm?.Dispose();
          ProgressForm = null;
          // The window the worker may have created is dropped without being shown.
          m_mainInterface = null;
          return Result.Cancel;
        }

        // Check the file audit result
        if (auditResult != 0)
        {
          RhinoApp.WriteLine(String.Format(Localization.LocalizeString("Unable to audit \"{0}\". The file may be damaged or contain no auditable data.", 3656), Path.GetFileName(pathToFile)));
          ReleaseAuditorAfter(auditTask);
          ProgressForm?.Dispose();
          ProgressForm = null;
          m_mainInterface = null;
          return Result.Failure;
        }

        // Details are filled against the live document only when it is the audited file.
        vm.StartDetailsFill(AuditThisDocument ? doc : null);

        if (m_mainInterface != null)
        {
          // Set the Main Interface form title
          m_mainInterface.Title = Localization.LocalizeString("Audit 3dm File", 2045) + ": " + Path.GetFileName(pathToFile);

          // Start Audit3dmFileOld log task while the FileOverview lives.
          m_mainInterface.FileOverviewPanel.LegacyLogControl.BeginGeneratingAnimation(Localization.LocalizeString("Generating Audit3dmFileOld log...", 3390));
          // The legacy log runs on its own task, and its result goes into this interface's
          // overview panel.
          StartLegacyLogTask(pathToFile, m_mainInterface);

          // Show the Main Interface.
          m_mainInterface.Show(doc);
          ProgressForm?.Dispose();
          ProgressForm = null;
        }
        else
        {
          ProgressForm?.Dispose();
          ProgressForm = null;

          RhinoApp.WriteLine(Localization.LocalizeString("Unable to audit 3dm file \"{0}\".", 2709), pathToFile);
          return Result.Failure;
        }

        return Result.Success;
      }
      finally
      {
        ctSource?.Dispose();
      }
    }

    void StartLegacyLogTask(string pathToFile, MainInterface mainInterface)
    {
      if (String.IsNullOrEmpty(pathToFile) || mainInterface == null)
      {
        return;
      }

      // The token belongs to the report window, so closing that window stops the legacy log from
      // updating it.
      var token = mainInterface.LegacyLogCancellationToken;
      Task.Run(() =>
      {
        string output;
        bool success;
        try
        {
          using (var sw = new StringWrapper())
          {
            success = CommandsUnsafeNativeMethods.RhCmn_Audit3dmFileLegacyLog(pathToFile, false, sw.NonConstPointer);
            output = sw.ToString();
          }
        }
        catch (Exception ex)
        {
          RhinoApp.WriteLine(ex.Message);
          success = false;
          output = String.Empty;
        }

        // When cancelled, the UI dispatch is skipped; the native call itself cannot be
        // interrupted.
        if (token.IsCancellationRequested)
        {
          return;
        }

        Application.Instance.AsyncInvoke(() =>
        {
          // Checked again on the UI thread, because the window may close between queuing and
          // running.
          if (token.IsCancellationRequested) return;
          var textArea = mainInterface.FileOverviewPanel?.LegacyLogArea;
          var control = mainInterface.FileOverviewPanel?.LegacyLogControl;
          if (textArea == null) return;
          control?.StopGeneratingAnimation();
          // Empty output shows a placeholder, even when the native call reported success.
          textArea.Text = !String.IsNullOrEmpty(output) ? output : Localization.LocalizeString("Legacy log unavailable.", 3391);
          // The log is marked ready only on success, so a failed run leaves the control not ready.
          if (success && control != null)
          {
            control.IsLogReady = true;
          }
        });
      }, token);
    }

    /// <summary>
    /// Resets the auditor only after any outstanding background work has finished, so
    /// cancellation cannot null interfaces the worker thread is still using.
    /// </summary>
    private static void ReleaseAuditorAfter(Task auditTask)
    {
      // With no task or a finished task, the reset runs at once on the caller's thread.
      if (auditTask == null || auditTask.IsCompleted)
      {
        Auditor.Reset();
        return;
      }

      // The continuation runs on the thread pool, whether the task ended normally or with an
      // error.
      auditTask.ContinueWith(_ => Auditor.Reset(), TaskScheduler.Default);
    }

    /// <summary>
    /// Extracts the "Audit Summary:" section from the audit log text.
    /// </summary>
    private static string ExtractAuditSummary(RhinoDoc doc)
    {
      if (doc == null) return String.Empty;

      using (var log = new TextLog())
      {
        doc.Audit(log, false);
        var logText = log.ToString();
        if (String.IsNullOrEmpty(logText)) return String.Empty;

        // Ordinal search, because the marker text comes from the audit log and is not localized
        // here.
        var summaryStart = logText.IndexOf("Audit Summary:", StringComparison.Ordinal);
        if (summaryStart < 0) return String.Empty;
        summaryStart += "Audit Summary:".Length;

        var tableTallyStart = logText.IndexOf("Table tally:", summaryStart, StringComparison.Ordinal);
        // The summary must be followed by "Table tally:"; without that end marker, an empty string
        // is returned.
        if (tableTallyStart < 0) return String.Empty;

        var summary = logText.Substring(summaryStart, tableTallyStart - summaryStart);
        // Tabs are removed and the ends trimmed; newlines inside the summary stay.
        return summary.Replace("\t", "").Trim();
      }
    }

    /// <summary>
    /// Report value of 1000 to indicate error/cancellation in the audit process
    /// Report value of 100 to denote this progress form should be closed successfully
    /// </summary>
    /// <param name="value">Percent value to display in the progress indicator</param>
    private void ReportProgress(int value)
    {
      // Late reports can arrive after the form has been disposed and set to null, and are ignored.
      if (ProgressForm == null || ProgressForm.ProgressIndicator == null)
      {
        return;
      }

      // The bands follow audit stages; any value not listed, such as negatives, 100 to 999, or
      // above 1000, is ignored.
      if (value >= 0 && value < 5)
      {
        ProgressForm.ProgressIndicator.Value = value;
        ProgressForm.ProcessingLabel.Text = Localization.LocalizeString("Reading file metadata...", 3449);
      }
      else if (value >= 5 && value < 50)
      {
        ProgressForm.ProgressIndicator.Value = value;
        ProgressForm.ProcessingLabel.Text = Localization.LocalizeString("Scanning archive...", 3450);
      }
      else if (value >= 50 && value < 70)
      {
        ProgressForm.ProgressIndicator.Value = value;
        ProgressForm.ProcessingLabel.Text = Localization.LocalizeString("Loading object details...", 3451);
      }
      else if (value >= 70 && value < 85)
      {
        ProgressForm.ProgressIndicator.Value = value;
        ProgressForm.ProcessingLabel.Text = Localization.LocalizeString("Reading render contents...", 3884);
      }
      else if (value >= 85 && value < 95)
      {
        ProgressForm.ProgressIndicator.Value = value;
        ProgressForm.ProcessingLabel.Text = Localization.LocalizeString("Building file navigator...", 3889);
      }
      else if (value >= 95 && value < 100)
      {
        ProgressForm.ProgressIndicator.Value = value;
        ProgressForm.ProcessingLabel.Text = Localization.LocalizeString("Preparing treemap...", 3890);
      }
      else if (value == 100)
      {
        ProgressForm.ProgressIndicator.Value = 100;
        ProgressForm.ProcessingLabel.Text = Localization.LocalizeString("Done.", 3452);
        ProgressForm.ProcessingProgressLabel.Text = Localization.LocalizeString("Please wait...", 3454);
        ProgressForm.Close(Result.Success);
      }
      else if (value == 1000)
      {
        // Closing with Failure does not match the Cancel check, so the command goes on to check
        // auditResult.
        ProgressForm.Close(Result.Failure);
        RhinoApp.WriteLine(Localization.LocalizeString("Auditing was cancelled", 3455));
      }
    }
  }
}
