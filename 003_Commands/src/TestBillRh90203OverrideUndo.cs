// Verification of RH-90203 - '[Bug]: Objects created within block definition
// are not kept after an undo'.
//
// Both blocks are replaced with a circle - one through an override Add, one
// through ModifyGeometry - and after an undo both should hold their line again.

using System;
using System.Linq;

using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

  /// <summary>
  /// Three runs of one command, each picking a step: Setup, then Replace, then _Undo by hand, then
  /// Check.
  /// </summary>
  [CommandStyle(Style.Hidden)]
  public class TestBillRh90203OverrideUndo : Command
  {
    const string NameOverride = "RH90203_UNDO";        // replaced through the override Add
    const string NameModify   = "RH90203_UNDO_M";       // replaced through ModifyGeometry

    // Name of the marker point added together with the replace.
    const string MarkerName = "RH90203_MARKER";

    /// <summary>
    /// Unlike the other commands here, the command name matches the class name.
    /// </summary>
    public override string EnglishName => "TestBillRh90203OverrideUndo";

    static bool Check(string name, bool pass)
    {
      RhinoApp.WriteLine($"  {name} -> {(pass ? "PASS" : "FAIL")}");
      return pass;
    }

    // --- What the definition holds, named and COUNTED -------------------

    // A line and an arc, easy to tell apart by type name.
    static GeometryBase MakeLine() =>
      new LineCurve(new Point3d(0, 0, 0), new Point3d(0, 1, 0));

    static GeometryBase MakeCircle() =>
      new ArcCurve(new Circle(Point3d.Origin, 1.0));

    // What is actually held: the type name of a single object, otherwise the
    // number of objects.
    static string Held(RhinoDoc doc, string name)
    {
      InstanceDefinition def = doc.InstanceDefinitions.Find(name);
      if (def == null) return "no such definition";

      RhinoObject[] objs = def.GetObjects();
      // An empty or multi-object definition reports a count, which never equals a type name, so
      // checks fail on it.
      return objs.Length == 1 ? objs[0].Geometry.GetType().Name
        : $"{objs.Length} objects";
    }

    // How many instance references point at the definition - a definition can hold no
    // geometry yet still have references, so the two are reported separately.
    static int InstanceCount(RhinoDoc doc, string name)
    {
      InstanceDefinition def = doc.InstanceDefinitions.Find(name);
      if (def == null) return 0;

      int count = 0;
      foreach (RhinoObject ro in doc.Objects.FindByObjectType(ObjectType.InstanceReference))
      {
        InstanceObject io = ro as InstanceObject;
        // Compared by index, since a reference to a deleted definition may report no definition.
        if (io != null && io.InstanceDefinition != null && io.InstanceDefinition.Index == def.Index)
          count++;
      }
      return count;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var go = new GetOption();
      go.SetCommandPrompt("Step");

      int iSetup   = go.AddOption("Setup");
      int iReplace = go.AddOption("Replace");
      int iCheck   = go.AddOption("Check");

      // Anything but an option quits.
      if (go.Get() != GetResult.Option) return Result.Cancel;

      int step = go.Option().Index;
      if (step == iSetup)   return DoSetup  (doc);
      if (step == iReplace) return DoReplace(doc);
      if (step == iCheck)   return DoCheck  (doc);

      return Result.Cancel;
    }

    // --- Step 1, Setup: both blocks exist holding a LINE ---------------
    Result DoSetup(RhinoDoc doc)
    {
      RhinoApp.WriteLine(EnglishName + ": setup");

      // Remove any marker left from an earlier run.
      foreach (RhinoObject ro in doc.Objects.FindByObjectType(ObjectType.Point))
        if (ro.Attributes.Name == MarkerName)
          doc.Objects.Delete(ro, true);
      bool ok = true;
      foreach (string blockName in new[] { NameOverride, NameModify })
      {
        InstanceDefinition old = doc.InstanceDefinitions.Find(blockName);
        // Removes any earlier definition first, so Add with the same name creates a fresh one.
        if (old != null) doc.InstanceDefinitions.Delete(old.Index, true, true);

        int idef = doc.InstanceDefinitions.Add(
          blockName, "", Point3d.Origin, new[] { MakeLine() }, null);

        ok &= Check(blockName + " created", idef >= 0);
        if (idef >= 0)
        {
          // An instance is placed so each definition also has a reference to count.
          doc.Objects.AddInstanceObject(idef, Transform.Translation(10, 0, 0));
          ok &= Check(blockName + " holds a line", Held(doc, blockName) == "LineCurve");
        }
      }

      doc.Views.Redraw();
      RhinoApp.WriteLine(EnglishName + ": now run this command again and pick Replace");
      return ok ? Result.Success : Result.Failure;
    }

    // --- Step 2, Replace: a circle on both paths, then an UNDO it can be caught at
    Result DoReplace(RhinoDoc doc)
    {
      RhinoApp.WriteLine(EnglishName + ": replace");

      InstanceDefinition blockModify = doc.InstanceDefinitions.Find(NameModify);
      if (doc.InstanceDefinitions.Find(NameOverride) == null || blockModify == null)
      {
        RhinoApp.WriteLine($"{EnglishName}: run Setup first");
        return Result.Failure;
      }

      // Added in the same command as the replace, so the undo removes it too; its
      // presence afterwards shows that the undo did not take effect.
      doc.Objects.AddPoint(new Point3d(42, 42, 0),
        new ObjectAttributes { Name = MarkerName });

      // The same replacement on both paths, so their results can be compared.
      int idef = doc.InstanceDefinitions.Add(
        NameOverride, "", "", "", Point3d.Origin, new[] { MakeCircle() }, null, true);

      // The index comes from the lookup made before the override Add above.
      bool modified = doc.InstanceDefinitions.ModifyGeometry(
        blockModify.Index, new[] { MakeCircle() });

      bool ok = true;
      ok &= Check("override returned an index", idef >= 0);
      ok &= Check("ModifyGeometry succeeded", modified);
      ok &= Check("override block holds a circle", Held(doc, NameOverride) == "ArcCurve");
      ok &= Check("ModifyGeometry block holds a circle", Held(doc, NameModify) == "ArcCurve");

      doc.Views.Redraw();
      RhinoApp.WriteLine($"{EnglishName}: now type _Undo, then run this command again and pick Check");
      return ok ? Result.Success : Result.Failure;
    }

    // --- Step 3, Check: read what survived the undo ----------------------
    //
    // Type _Undo BEFORE running this.
    Result DoCheck(RhinoDoc doc)
    {
      RhinoApp.WriteLine(EnglishName + ": check");

      // Gone only if the undo actually took effect. If it is still there, the
      // definitions are still edited and this reads as inconclusive rather than passed.
      bool markerPresent = false;
      foreach (RhinoObject ro in doc.Objects.FindByObjectType(ObjectType.Point))
        if (ro.Attributes.Name == MarkerName) markerPresent = true;

      // Replaced through the override Add
      string after1 = Held(doc, NameOverride);
      // Replaced through ModifyGeometry
      string after2 = Held(doc, NameModify);

      RhinoApp.WriteLine($"  marker point still present: {markerPresent}");
      RhinoApp.WriteLine($"  {NameOverride} (override) holds {after1}, {InstanceCount(doc, NameOverride)} instance(s)");
      RhinoApp.WriteLine($"  {NameModify} (ModifyGeometry) holds {after2}, {InstanceCount(doc, NameModify)} instance(s)");

      // The marker still being present means the undo never took effect, so line results here
      // would prove nothing.
      if (markerPresent)
      {
        RhinoApp.WriteLine($"{EnglishName}: INCONCLUSIVE - the undo record never took effect");
        return Result.Failure;
      }

      bool ok = true;
      ok &= Check("override restored by undo",         after1 == "LineCurve");
      ok &= Check("ModifyGeometry restored by undo",    after2 == "LineCurve");
      // The paths are also compared with each other, so a shared failure can be told from one path
      // alone failing.
      ok &= Check("override and ModifyGeometry agree",  after1 == after2);

      // When both fail alike, the fault is attributed to the shared native geometry replacement
      // rather than to either wrapper.
      if (!ok && after1 == after2)
        RhinoApp.WriteLine(
          $"{EnglishName}: both paths behave alike, so this is native "
          + "ModifyInstanceDefinitionGeometry behavior");

      doc.Views.Redraw();
      RhinoApp.WriteLine($"{EnglishName}: " + (ok ? "ALL PASS" : "FAILED"));
      return ok ? Result.Success : Result.Failure;
    }
  }
