/*
 * A hidden command run in steps across an undo: Setup, then Replace, then a user Undo, then Check.
 * Setup removes any leftover marker points and recreates two block definitions that each hold one
 * line and have one instance. Replace adds a marker point, then replaces the line with a circle by
 * two routes: it calls Add again with the override flag on one name, and ModifyGeometry on the
 * other. Check treats the marker's absence as proof that the undo ran, then reports whether each
 * definition holds a line again and whether both routes agree. The only state passed between runs
 * is document content found by these names.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer.Bill
{
  [CommandStyle(Style.Hidden)]
  public class TestBillRh90203OverrideUndo : Command
  {
    public override string EnglishName => "TestOverrideUndo";

    /// <summary>
    /// These names are how separate runs of the command find the same definitions and marker.
    /// </summary>
    const string NameOverride = "RH90203_UNDO";
    const string NameModify = "RH90203_UNDO_M";
    const string MarkerName = "RH90203_MARKER";

    /// <summary>
    /// Returns the verdict so callers can fold it with &amp;=; because that operator does not
    /// short-circuit, every check still runs and prints.
    /// </summary>
    static bool Check(string name, bool pass)
    {
      RhinoApp.WriteLine("  {0} -> {1}", name, pass ? "PASS" : "FAIL");
      return pass;
    }

    static GeometryBase MakeLine() =>
      new LineCurve(new Point3d(0, 0, 0), new Point3d(0, 1, 0));

    static GeometryBase MakeCircle() =>
      new ArcCurve(new Circle(Point3d.Origin, 1.0));

    /// <summary>
    /// Gives the geometry type name of a single held object, such as "LineCurve"; otherwise it
    /// gives a count or a sentinel, and neither of those matches the names compared against.
    /// </summary>
    static string Held(RhinoDoc doc, string name)
    {
      var idef = doc.InstanceDefinitions.Find(name);
      if (idef == null) return "no such definition";
      var objects = idef.GetObjects();
      return objects.Length != 1 ? objects.Length + " objects" : objects[0].Geometry.GetType().Name;
    }

    /// <summary>
    /// Counts instance references whose definition index matches; it returns 0 when the definition
    /// does not exist.
    /// </summary>
    static int InstanceCount(RhinoDoc doc, string name)
    {
      var idef = doc.InstanceDefinitions.Find(name);
      if (idef == null) return 0;
      int n = 0;
      foreach (var o in doc.Objects.FindByObjectType(ObjectType.InstanceReference))
      {
        var inst = o as InstanceObject;
        if (inst != null && inst.InstanceDefinition != null && inst.InstanceDefinition.Index == idef.Index) n++;
      }
      return n;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var go = new GetOption();
      go.SetCommandPrompt("Step");
      int iSetup = go.AddOption("Setup");
      int iReplace = go.AddOption("Replace");
      int iCheck = go.AddOption("Check");

      if (go.Get() != GetResult.Option) return Result.Cancel;
      // The chosen option is matched against the indices returned by AddOption.
      int step = go.Option().Index;
      if (step == iSetup) return DoSetup(doc);
      if (step == iReplace) return DoReplace(doc);
      if (step == iCheck) return DoCheck(doc);
      return Result.Cancel;
    }

    Result DoSetup(RhinoDoc doc)
    {
      RhinoApp.WriteLine("{0}: setup", EnglishName);

      // Clear anything left behind by an earlier run, including the marker and
      // any instance of the block, so Replace starts from a known state.
      foreach (var o in doc.Objects.FindByObjectType(ObjectType.Point))
      {
        if (o.Attributes.Name == MarkerName) doc.Objects.Delete(o, true);
      }

      bool allGood = true;
      foreach (var name in new[] { NameOverride, NameModify })
      {
        var existing = doc.InstanceDefinitions.Find(name);
        // Any definition with the same name is deleted first, so Add creates a fresh one holding a
        // line.
        if (existing != null) doc.InstanceDefinitions.Delete(existing.Index, true, true);

        int idx = doc.InstanceDefinitions.Add(name, "", Point3d.Origin,
          new GeometryBase[] { MakeLine() }, null);
        allGood &= Check(name + " created", idx >= 0);

        if (idx >= 0)
        {
          // One instance is placed at x=10, so the definition's contents can be seen.
          doc.Objects.AddInstanceObject(idx, Transform.Translation(10, 0, 0));
          allGood &= Check(name + " holds a line", Held(doc, name) == "LineCurve");
        }
      }

      doc.Views.Redraw();
      RhinoApp.WriteLine("{0}: now run this command again and pick Replace", EnglishName);
      return allGood ? Result.Success : Result.Failure;
    }

    Result DoReplace(RhinoDoc doc)
    {
      bool allGood = true;
      RhinoApp.WriteLine("{0}: replace", EnglishName);

      var modifyDef = doc.InstanceDefinitions.Find(NameModify);
      // Both definitions must exist from Setup.
      if (doc.InstanceDefinitions.Find(NameOverride) == null || modifyDef == null)
      {
        RhinoApp.WriteLine("{0}: run Setup first", EnglishName);
        return Result.Failure;
      }

      // The marker is added in the same command as both replacements, so one undo should remove it
      // along with them.
      doc.Objects.AddPoint(new Point3d(42, 42, 0), new ObjectAttributes { Name = MarkerName });

      // Add is called again with a name that already exists and a trailing true; the check below
      // expects this to leave the definition holding a circle.
      int result = doc.InstanceDefinitions.Add(
        NameOverride, "", "", "", Point3d.Origin,
        new GeometryBase[] { MakeCircle() }, null, true);

      bool modified = doc.InstanceDefinitions.ModifyGeometry(
        modifyDef.Index, new GeometryBase[] { MakeCircle() });

      // The checks come after both calls, so both replacements are attempted even if one of them
      // fails.
      allGood &= Check("override returned an index", result >= 0);
      allGood &= Check("ModifyGeometry succeeded", modified);
      allGood &= Check("override block holds a circle", Held(doc, NameOverride) == "ArcCurve");
      allGood &= Check("ModifyGeometry block holds a circle", Held(doc, NameModify) == "ArcCurve");

      doc.Views.Redraw();
      RhinoApp.WriteLine("{0}: now type _Undo, then run this command again and pick Check", EnglishName);
      return allGood ? Result.Success : Result.Failure;
    }

    Result DoCheck(RhinoDoc doc)
    {
      RhinoApp.WriteLine("{0}: check", EnglishName);

      bool markerPresent = false;
      foreach (var o in doc.Objects.FindByObjectType(ObjectType.Point))
      {
        if (o.Attributes.Name == MarkerName) markerPresent = true;
      }

      string held = Held(doc, NameOverride);
      string heldModify = Held(doc, NameModify);

      RhinoApp.WriteLine("  marker point still present: {0}", markerPresent);
      RhinoApp.WriteLine("  {0} (override) holds {1}, {2} instance(s)", NameOverride, held, InstanceCount(doc, NameOverride));
      RhinoApp.WriteLine("  {0} (ModifyGeometry) holds {1}, {2} instance(s)", NameModify, heldModify, InstanceCount(doc, NameModify));

      // A marker that is still present means this command was not undone, so comparing definitions
      // would prove nothing.
      if (markerPresent)
      {
        RhinoApp.WriteLine("{0}: INCONCLUSIVE - the undo record never took effect", EnglishName);
        return Result.Failure;
      }

      bool allGood = true;
      allGood &= Check("override restored by undo", held == "LineCurve");
      allGood &= Check("ModifyGeometry restored by undo", heldModify == "LineCurve");
      // RH-90203: the override should be held to the same undo contract as the
      // ModifyInstanceDefinitionGeometry path, not left outside it.
      allGood &= Check("override and ModifyGeometry agree", held == heldModify);

      // A failure where both routes hold the same thing is put down to the shared native behavior,
      // not to the override route.
      if (!allGood && held == heldModify)
      {
        RhinoApp.WriteLine("{0}: both paths behave alike, so this is native ModifyInstanceDefinitionGeometry behavior", EnglishName);
      }

      doc.Views.Redraw();
      RhinoApp.WriteLine("{0}: {1}", EnglishName, allGood ? "ALL PASS" : "FAILED");
      return allGood ? Result.Success : Result.Failure;
    }
  }
}
