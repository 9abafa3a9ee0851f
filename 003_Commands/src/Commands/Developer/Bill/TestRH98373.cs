using System;
using System.IO;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Commands.Commands.Developer.Bill
{
  // Adds text, a leader and a Bezier-converted curve through RhinoScript,
  // first plainly and then with a handler that deletes the new object while
  // it is being added. Each case must create something in the plain run, and
  // in the armed run the handler must run and its Delete be accepted.
  [CommandStyle(Style.Hidden)]
  public class TestRH98373 : Command
  {
    /// <summary>
    /// The file sits under the temp folder in its own subfolder, and every message is appended
    /// across runs.
    /// </summary>
    static readonly string LogPath = System.IO.Path.Combine(
      System.IO.Path.Combine(System.IO.Path.GetTempPath(), "rh98373"),
      "rh98373_command.log");

    public override string EnglishName { get { return "TestRH98373"; } }

    static void Log(string message)
    {
      RhinoApp.WriteLine(message);
      try
      {
        Directory.CreateDirectory(System.IO.Path.GetDirectoryName(LogPath));
        File.AppendAllText(LogPath, DateTime.Now.ToString("HH:mm:ss.fff") + "  " + message + Environment.NewLine);
      }
      catch { }
    }

    RhinoDoc _doc;
    bool _armed;
    bool _handlerRan;
    bool _deleteOk;

    void OnAddRhinoObject(object sender, RhinoObjectEventArgs e)
    {
      // Runs once per armed call: deletes the object being added, records
      // whether the delete was accepted, and clears the undo records.
      if (!_armed || _handlerRan)
        return;
      _handlerRan = true;

      _deleteOk = _doc.Objects.Delete(e.TheObject, true);
      // The undo records are cleared after the mid-add delete.
      _doc.ClearUndoRecords(true);
    }

    static object Invoke(object rhinoScript, string method, params object[] args)
    {
      return rhinoScript.GetType().InvokeMember(
        method,
        System.Reflection.BindingFlags.InvokeMethod,
        null,
        rhinoScript,
        args);
    }

    static int CountObjects(RhinoDoc doc)
    {
      return doc.Objects.ObjectCount(new ObjectEnumeratorSettings());
    }

    // Both ends around one call: a plain run must create something, then a
    // run with the handler armed must see the handler run and its Delete
    // accepted. Returns the number of ways this case failed to prove anything.
    int RunCase(RhinoDoc doc, string label, Func<object> call)
    {
      int failures = 0;

      // POSITIVE first, with the handler off.
      _armed = false;
      _handlerRan = false;
      int before = CountObjects(doc);
      object result = call();
      int created = CountObjects(doc) - before;

      if (created <= 0 || null == result)
      {
        // Nothing created or a null result: the negative end below would
        // prove nothing, so this counts against the command.
        Log(string.Format("  {0}: POSITIVE FAIL - {1} object(s) created, result {2}",
          label, created, null == result ? "null" : result.ToString()));
        failures++;
      }
      else
        Log(string.Format("  {0}: positive ok, {1} object(s) created", label, created));

      // NEGATIVE, handler armed.
      _handlerRan = false;
      _deleteOk = false;
      // The handler is attached only for the armed call and removed in finally, so an exception
      // cannot leave it attached to later adds.
      RhinoDoc.AddRhinoObject += OnAddRhinoObject;
      _armed = true;
      try
      {
        // The result of the armed call is not checked; this run only has to return, with the
        // handler having run and its Delete accepted.
        call();
      }
      finally
      {
        _armed = false;
        RhinoDoc.AddRhinoObject -= OnAddRhinoObject;
      }

      // A handler that never ran, or a refused Delete, counts against the command.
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
        Log(string.Format("  {0}: negative ok, survived with the object destroyed mid-add", label));
      return failures;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      _doc = doc;
      Log("TestRH98373 - helpers reachable only through a command or RhinoScript");

      object rs = RhinoApp.GetPlugInObject("RhinoScript");
      if (null == rs)
      {
        Log("TestRH98373: the RhinoScript plug-in object is not available");
        return Result.Failure;
      }

      int failures = 0;

      failures += RunCase(doc, "AddTextObject", () => Invoke(rs, "AddText", "RH98373", new double[] { 0, 0, 0 }, 1.0));
      // The point list is cast to object so that params passes it as one argument and does not
      // spread it into separate ones.
      failures += RunCase(doc, "AddLeaderObject", () => Invoke(rs, "AddLeader", (object)new object[] { new double[] { 0, 0, 0 }, new double[] { 5, 5, 0 } }));
      failures += RunCase(doc, "AddCurveObject(ON_BezierCurve)", () =>
      {
        // A new source line is added on each call, so the armed run has its own curve to convert.
        bool armed = _armed;
        _armed = false;
        Guid src = doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(10, 10, 0));
        _armed = armed;
        return Invoke(rs, "ConvertCurveToBezier", src.ToString(), false);
      });

      Log(0 == failures
        ? "TestRH98373: all three passed both directions"
        : string.Format("TestRH98373: {0} failure(s)", failures));
      doc.Views.Redraw();
      return 0 == failures ? Result.Success : Result.Failure;
    }
  }
}
