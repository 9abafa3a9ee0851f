using System;
using System.IO;
using System.Reflection;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;

namespace Commands.Commands.Developer
{
  // Runs three RhinoScript helpers twice each. The first run proves that the
  // call creates an object. The second run arms an AddRhinoObject handler that
  // deletes the new object while it is still being added.
  [CommandStyle(Style.Hidden)]
  public class TestRH98373 : Command
  {
    public override string EnglishName { get { return "TestRH98373"; } }

    /// <summary>
    /// The log sits in its own folder under the temp path, so Log creates that folder before every
    /// append.
    /// </summary>
    static readonly string LogPath = Path.Combine(
      Path.Combine(Path.GetTempPath(), "rh98373"), "rh98373_command.log");

    static void Log(string message)
    {
      RhinoApp.WriteLine(message);
      // Logging must never stop a run, so file errors are swallowed; the message has already gone
      // to the command line by then.
      try
      {
        Directory.CreateDirectory(Path.GetDirectoryName(LogPath));
        File.AppendAllText(LogPath,
          DateTime.Now.ToString("HH:mm:ss.fff") + "  " + message + Environment.NewLine);
      }
      catch { }
    }

    // While armed, the handler runs inside AddRhinoObject and deletes the
    // object that is being added.
    bool _armed;
    bool _handlerRan;
    bool _deleteOk;

    void OnAddRhinoObject(object sender, RhinoObjectEventArgs e)
    {
      // The handler acts once per armed call: only the first object added after arming is deleted,
      // and later adds pass through.
      if (!_armed || _handlerRan)
        return;
      _handlerRan = true;
      _deleteOk = _doc.Objects.Delete(e.TheObject, true);
      _doc.ClearUndoRecords(true);
    }

    RhinoDoc _doc;

    /// <summary>
    /// The plug-in object is late bound, so methods are called by name through reflection, and the
    /// arguments travel as one object array.
    /// </summary>
    static object Invoke(object rhinoScript, string method, params object[] args)
    {
      return rhinoScript.GetType().InvokeMember(
        method, BindingFlags.InvokeMethod, null, rhinoScript, args);
    }

    static int CountObjects(RhinoDoc doc)
    {
      // Default enumerator settings decide which objects count; both counts in RunCase use the
      // same settings, so only the difference matters.
      return doc.Objects.ObjectCount(new Rhino.DocObjects.ObjectEnumeratorSettings());
    }

    int RunCase(RhinoDoc doc, string label, Func<object> call)
    {
      int failures = 0;

      // Positive: the call must create something. Otherwise a call that
      // bails before reaching the Add returns nothing, no object is created,
      // and the negative below proves nothing.
      _armed = false;
      _handlerRan = false;
      int before = CountObjects(doc);
      object positive = call();
      // For example, 3 objects before and 4 after gives created = 1; zero or less fails the
      // positive run.
      int created = CountObjects(doc) - before;
      if (created <= 0 || positive == null)
      {
        Log(string.Format("  {0}: POSITIVE FAIL - {1} object(s) created, result {2}",
          label, created, positive == null ? "null" : positive.ToString()));
        failures++;
      }
      else
      {
        Log(string.Format("  {0}: positive ok, {1} object(s) created", label, created));
      }

      // Negative: the same call again, with the handler armed so that the
      // object is deleted while it is being added.
      _handlerRan = false;
      _deleteOk = false;
      // Subscribe before arming, and disarm and unsubscribe in finally, so a throwing call never
      // leaves this instance attached to the static event.
      RhinoDoc.AddRhinoObject += OnAddRhinoObject;
      _armed = true;
      try { call(); }
      finally
      {
        _armed = false;
        RhinoDoc.AddRhinoObject -= OnAddRhinoObject;
      }

      // A handler that never ran is checked before a refused delete, because _deleteOk stays false
      // when the handler did not run.
      if (!_handlerRan)
      {
        Log(string.Format("  {0}: INCONCLUSIVE - the handler never ran, so nothing was proved", label));
        failures++;
      }
      else if (!_deleteOk)
      {
        Log(string.Format("  {0}: INCONCLUSIVE - Delete was refused, so the object was never destroyed", label));
        failures++;
      }
      else
      {
        Log(string.Format("  {0}: negative ok, survived with the object destroyed mid-add", label));
      }

      return failures;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      _doc = doc;
      Log("TestRH98373 - helpers reachable only through a command or RhinoScript");

      // This is null when the RhinoScript plug-in cannot be loaded, and every case depends on it.
      object rs = RhinoApp.GetPlugInObject("RhinoScript");
      if (rs == null)
      {
        Log("TestRH98373: the RhinoScript plug-in object is not available");
        return Result.Failure;
      }

      int failures = 0;

      failures += RunCase(doc, "AddTextObject", delegate
      {
        return Invoke(rs, "AddText", new object[] { "RH98373", new double[] { 0, 0, 0 }, 1.0 });
      });

      failures += RunCase(doc, "AddLeaderObject", delegate
      {
        return Invoke(rs, "AddLeader", new object[] { new object[] { new double[] { 0, 0, 0 }, new double[] { 5, 5, 0 } } });
      });

      failures += RunCase(doc, "AddCurveObject(ON_BezierCurve)", delegate
      {
        // The line is added inside the call so that each run has a fresh curve to convert.
        // The handler is held off while the line is added, so only the converted curve is deleted.
        bool armed = _armed;
        _armed = false;
        var id = doc.Objects.AddLine(Rhino.Geometry.Point3d.Origin, new Rhino.Geometry.Point3d(10, 10, 0));
        _armed = armed;
        return Invoke(rs, "ConvertCurveToBezier", new object[] { id.ToString(), false });
      });

      Log(failures == 0
        ? "TestRH98373: all three passed both directions"
        : string.Format("TestRH98373: {0} failure(s)", failures));
      doc.Views.Redraw();
      return failures == 0 ? Result.Success : Result.Failure;
    }
  }
}
