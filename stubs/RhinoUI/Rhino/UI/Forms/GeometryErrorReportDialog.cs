// Stand-in for the host's geometry error report: errors are logged with the model file that shows them, and the
// dialog asks whether to send the logged reports. There is no report server here: an accepted report is not sent,
// and the command line says so.
using System;
using System.Collections.Generic;
using Eto.Forms;

namespace Rhino.UI.Forms
{
  public class GeometryErrorReportDialog : Dialog<bool>
  {
    /// <summary>A logged geometry error: the model file to send and where the error came from.</summary>
    public class Report
    {
      public string Filename { get; set; }
      public string Source { get; set; }
      public DateTime Logged { get; set; }
    }

    static readonly List<Report> s_pending = new List<Report>();

    /// <summary>The logged reports not yet offered for sending.</summary>
    public static Report[] PendingReports { get { lock (s_pending) return s_pending.ToArray(); } }

    /// <summary>Logs a geometry error with the "Filename" and "Source" parameters; a report without a file is not logged.</summary>
    public static void LogGeometryError(object sender, Rhino.Runtime.NamedParametersEventArgs args)
    {
      if (args == null || !args.TryGetString("Filename", out var file) || string.IsNullOrEmpty(file)) return;
      args.TryGetString("Source", out var source);
      lock (s_pending) s_pending.Add(new Report { Filename = file, Source = source ?? sender?.GetType().Name, Logged = DateTime.Now });
    }

    /// <summary>Asks whether to send the logged reports; they are taken off the log either way.</summary>
    public static void ShowAndSendGeometryErrors()
    {
      Report[] reports;
      lock (s_pending) { reports = s_pending.ToArray(); s_pending.Clear(); }
      if (reports.Length == 0) return;
      var dialog = new GeometryErrorReportDialog(reports);
      if (!dialog.ShowModal(RhinoEtoApp.MainWindow)) return;
      foreach (var r in reports)
        RhinoApp.WriteLine("Geometry error report for {0} not sent: no report server.", System.IO.Path.GetFileName(r.Filename));
    }

    GeometryErrorReportDialog(Report[] reports)
    {
      Title = "Geometry Error Report";
      Reports = reports;
      var list = new ListBox();
      foreach (var r in reports)
        list.Items.Add(r.Source + ": " + r.Filename);
      var send = new Button { Text = "Send" };
      send.Click += (s, e) => Close(true);
      var cancel = new Button { Text = "Don't Send" };
      cancel.Click += (s, e) => Close(false);
      DefaultButton = send;
      AbortButton = cancel;
      Content = new StackLayout { Items = { list, send, cancel } };
    }

    /// <summary>The reports the dialog offers.</summary>
    public Report[] Reports { get; }
  }
}
