/*
 * Runs the native 3D convex hull on a fixed random point set, with a weld toggle and a
 * cancellation callback. The user sets two toggles, then 20,000 points are generated and the
 * cancellation token is exposed to native code as a function pointer. On success the hull is added
 * and its face and vertex counts are printed. On failure the native error code is reported
 * instead.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime.InteropWrappers;

using System;
using System.Runtime.InteropServices;
using System.Threading;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestQuasarenConvexHull3dCt : Command
  {
    // The call site marshals via Marshal.GetFunctionPointerForDelegate.
    [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
    private delegate int CancelCallback(long id);

    public override string EnglishName { get { return "TestQuasarenConvexHull3dCt"; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var weld = new OptionToggle(true, "Off", "On");
      var cancelImmediately = new OptionToggle(false, "No", "Yes");

      var go = new GetOption();
      go.SetCommandPrompt("Convex hull weld / cancellation test");
      go.AcceptNothing(true);
      GetResult res;
      // The options are re-added on each pass so that toggled values are shown. Enter (Nothing)
      // accepts them; any other result cancels the command.
      do
      {
        go.ClearCommandOptions();
        go.AddOptionToggle("Weld", ref weld);
        go.AddOptionToggle("CancelImmediately", ref cancelImmediately);
        res = go.Get();
      } while (res == GetResult.Option);
      if (res != GetResult.Nothing) return Result.Cancel;

      bool useWeld = weld.CurrentValue;
      bool presetCancelled = cancelImmediately.CurrentValue;

      // Seed 1 gives the same point cloud on every run, so face and vertex counts can be compared
      // between runs.
      var rnd = new Random(1);
      var pts = new Point3d[20000];
      for (int j = 0; j < pts.Length; j++)
        pts[j] = new Point3d(rnd.NextDouble(), rnd.NextDouble(), rnd.NextDouble());

      var cts = new CancellationTokenSource();
      // Cancelling before the call makes the callback answer 1 on its first query, which exercises
      // the cancelled path.
      if (presetCancelled)
        cts.Cancel();

      var token = cts.Token;
      CancelCallback cb = _ => token.IsCancellationRequested ? 1 : 0;
      var cbPtr = System.Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate(cb);

      Mesh hull = null;
      int errorCode = 0;
      using (var simpleArray = new Rhino.Runtime.InteropWrappers.SimpleArrayInt())
      using (var simpleArray2 = new Rhino.Runtime.InteropWrappers.SimpleArrayInt())
      {
        IntPtr ptr_mesh = UnsafeNativeMethods.RHC_ConvexHull3dMesh_R900(
          pts, pts.Length, doc.ModelAbsoluteTolerance, doc.ModelAngleToleranceRadians,
          simpleArray.NonConstPointer(), simpleArray2.NonConstPointer(), ref errorCode,
          useWeld, cbPtr, 0);
        // Keeps the delegate reachable until the native call has returned; if it were collected
        // earlier, the function pointer would dangle.
        GC.KeepAlive(cb);
        if (ptr_mesh != IntPtr.Zero)
          hull = Rhino.Runtime.Interop.CreateFromNativePointer(ptr_mesh) as Mesh;
      }
      cts.Dispose();

      if (hull == null)
      {
        // Error code -6 is labelled as cancellation in the message.
        RhinoApp.WriteLine($"TestQuasarenConvexHull3dCt: no mesh (errorCode {errorCode}{(errorCode == -6 ? " = cancelled" : "")}).");
        return Result.Nothing;
      }

      doc.Objects.AddMesh(hull);
      doc.Views.Redraw();
      RhinoApp.WriteLine($"TestQuasarenConvexHull3dCt: {pts.Length} points -> {hull.Faces.Count} faces, {hull.Vertices.Count} vertices, weld={useWeld}.");
      return Result.Success;
    }
  }
}
