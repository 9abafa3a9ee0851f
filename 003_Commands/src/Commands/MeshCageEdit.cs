/*
 * Morphs picked objects from the shape of a reference mesh cage to a target mesh cage and records
 * history so the results follow later edits. RunCommand gathers the captives, both cages, a
 * PreserveStructure flag and a tolerance, then morphs duplicates and adds them to the document
 * with a record filled by WriteHistory. ReplayHistory reads the same slots back through
 * ReadHistory, rebuilds the morph and pushes each re-morphed geometry into the matching replay
 * result. The slot layout and HISTORY_VERSION must agree between writer and reader.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Geometry.Morphs;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
  [System.Runtime.InteropServices.Guid("C9BE439B-CABF-4B60-808E-1D48181D0B7E")]
  [CommandStyle(Style.Hidden)]
  public class MeshCageEdit : Command
  {
    /// <summary>
    /// Stored in each history record; ReadHistory refuses records of any other version, so changing
    /// the slot layout needs a new value.
    /// </summary>
    const int HISTORY_VERSION = 20250916;
    public override string EnglishName => "MeshCageEdit";

    /// <summary>
    /// AnyObject puts no type limit on the captive prompt; whether a type can be morphed is left to
    /// SpaceMorph.Morph.
    /// </summary>
    static ObjectType SpaceMorphObjectFilter()
    {
      return ObjectType.AnyObject;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {

      ObjRef[] captiveObjRefs;
      ObjectType captiveFilter = SpaceMorphObjectFilter();
      Result gmc = RhinoGet.GetMultipleObjects(
        Localization.LocalizeString("Select captive objects", 2866),
        true, captiveFilter, out captiveObjRefs);
      // A cancel or other non-success result is passed back unchanged.
      if (gmc != Result.Success || captiveObjRefs == null)
      {
        return gmc;
      }

       Mesh mesh;
       Mesh targetMesh;

      GetObject go = new GetObject();
      go.EnablePreSelect(false, true);
      go.SetCommandPrompt(
        Localization.LocalizeString("Select a reference mesh cage", 2867));
      go.Get();
      // Only the first pick is used; a non-mesh pick or an empty selection gives null and cancels
      // the command.
      mesh = go.Object(0)?.Mesh();
      if(null == mesh)
      {
        return Result.Cancel;
      }

      GetObject go2 = new GetObject();
      go2.EnablePreSelect(false, true);
      go2.SetCommandPrompt(
        Localization.LocalizeString("Select a target mesh cage", 2868));
      go2.Get();
      targetMesh = go2.Object(0)?.Mesh();
      if(null == targetMesh)
      {
        return Result.Cancel;
      }

      // GetBool takes the false label first and the true label second, so "Yes" sets the flag,
      // which starts true.
      bool bPreserveStructure = true;
      Result gb = RhinoGet.GetBool(
        Localization.LocalizeString("PreserveStructure", 2869),
        true,
        Localization.LocalizeString("No", 2870),
        Localization.LocalizeString("Yes", 2871),
        ref bPreserveStructure
        );
      if (gb != Result.Success)
      {
        return gb;
      }

      // Defaults to 1, and the prompt accepts values from 0 to 1000.
      double tol = 1;
      Result gn = RhinoGet.GetNumber(
        Localization.LocalizeString("Tolerance", 2872),
        true, ref tol, 0, 1000);
      if (gn != Result.Success)
      {
        return gn;
      }

        // An angle tolerance of pi radians welds shared edges whatever the angle between their
        // faces, merging coincident vertices in both cages.
        mesh.Weld(System.Math.PI);
        targetMesh.Weld(System.Math.PI);

        SpaceMorph spaceMorph = new MeshCageMorph(mesh, targetMesh);
        spaceMorph.Tolerance = tol;
        spaceMorph.PreserveStructure = bPreserveStructure;

      System.Collections.Generic.List<GeometryBase> morphed = new System.Collections.Generic.List<GeometryBase>();
      System.Collections.Generic.List<ObjRef> morphedRefs = new System.Collections.Generic.List<ObjRef>();

      for (int i = 0; i < captiveObjRefs.Length; i++)
      {
        // Morph changes geometry in place, so it works on a duplicate and leaves the captive
        // untouched; extrusions become breps first.
        GeometryBase geo = captiveObjRefs[i].Geometry().Duplicate();

        if (geo.ObjectType == ObjectType.Extrusion)
        {
          geo = (geo as Extrusion).ToBrep();
        }

        // Rejected objects are dropped from both lists together, keeping them index-aligned so
        // history lists only captives that produced output.
        if(spaceMorph.Morph(geo))
        {
          morphed.Add(geo);
          morphedRefs.Add(captiveObjRefs[i]);
        }
      }

      HistoryRecord history = new HistoryRecord(this, HISTORY_VERSION);
      WriteHistory(history, morphedRefs.ToArray(), go.Object(0),
        go2.Object(0), bPreserveStructure);

      foreach (GeometryBase morphedGeo in morphed)
      {
        doc.Objects.Add(morphedGeo, null, history, false);
      }
      doc.Views.Redraw();
      return Result.Success;
    }

    /// <summary>
    /// Slot layout: 0 reference cage, 1 target cage, 2 preserve flag, 3 captive count, then
    /// captives from slot 4; three captives fill slots 4, 5 and 6. Returns false as soon as an
    /// ObjRef cannot be stored.
    /// </summary>
    bool WriteHistory(
      HistoryRecord history,
      ObjRef[] captiveObjs,
      ObjRef referenceMesh,
      ObjRef targetMesh,
      bool preserve)
    {
      if (!history.SetObjRef(0, referenceMesh)) { return false; }
      if (!history.SetObjRef(1, targetMesh)) { return false; }
      history.SetBool(2, preserve);
      history.SetInt(3, captiveObjs.Length);

      if(captiveObjs != null)
      {
        for (int i = 0; i < captiveObjs.Length; i++)
        {
          if (!history.SetObjRef(4 + i, captiveObjs[i])) { return false; }
        }
      }
      return true;
    }

    bool ReadHistory(
      ReplayHistoryData replay,
      ObjRef[] captiveObjs,
      ref ObjRef referenceMeshObjRef,
      ref ObjRef targetMeshObjRef,
      ref bool preserve
      )
    {
      // A record of another version, or one whose cage references cannot be resolved, is refused,
      // and the ref values may then be partly set.
      if (HISTORY_VERSION != replay.HistoryVersion) { return false; }

      referenceMeshObjRef = replay.GetRhinoObjRef(0);
      if (null == referenceMeshObjRef) { return false; }

      targetMeshObjRef = replay.GetRhinoObjRef(1);
      if (null == targetMeshObjRef) { return false; }

      replay.TryGetBool(2, out preserve);

      if(captiveObjs != null)
      {
        int selCount;
        // The caller sized captiveObjs from this same slot, so the loop fills the array exactly.
        replay.TryGetInt(3, out selCount);
        for(int i = 0; i < selCount; i++)
        {
          captiveObjs[i] = replay.GetRhinoObjRef(4 + i);    
        }
      }
      return true;
    }

    /// <summary>
    /// Called when a recorded input changes: the count is read first to size the captive array,
    /// then each current captive is re-morphed between cages rebuilt from the stored references.
    /// </summary>
    protected override bool ReplayHistory(ReplayHistoryData replay)
    {
      int selCount;
      replay.TryGetInt(3, out selCount);
      ObjRef[] captiveObjs = new ObjRef[selCount];

      ObjRef referenceMeshObjRef = null;
      ObjRef targetMeshObjRef = null;
      bool preserve = false;

      if (!ReadHistory(
        replay, captiveObjs, ref referenceMeshObjRef,
        ref targetMeshObjRef, ref preserve))
      {
        return false;
      }

      Mesh mesh = referenceMeshObjRef.Mesh();
      Mesh targetMesh = targetMeshObjRef.Mesh();

      SpaceMorph spaceMorph = new MeshCageMorph(mesh, targetMesh);
      spaceMorph.PreserveStructure = preserve;

      for (int i = 0; i < captiveObjs.Length; i++)
      {
        GeometryBase geo = captiveObjs[i].Geometry().Duplicate();

        if (geo.ObjectType == ObjectType.Extrusion)
        {
          geo = (geo as Extrusion).ToBrep();
        }

        // Index i pairs each recorded captive with the result at the same position; a failed morph
        // or an unlisted geometry type leaves that result unchanged.
        if(spaceMorph.Morph(geo))
        {
          if (geo.ObjectType == ObjectType.Mesh)
            replay.Results[i].UpdateToMesh(geo as Mesh, null);
          else if (geo.ObjectType == ObjectType.Brep)
            replay.Results[i].UpdateToBrep(geo as Brep, null);
          else if (geo.ObjectType == ObjectType.Surface)
            replay.Results[i].UpdateToSurface(geo as Surface, null);
          else if (geo.ObjectType == ObjectType.SubD)
            replay.Results[i].UpdateToSubD(geo as SubD, null);
          else if (geo.ObjectType == ObjectType.Curve)
            replay.Results[i].UpdateToCurve(geo as Curve, null);
          else if (geo.ObjectType == ObjectType.Point)
            replay.Results[i].UpdateToPoint((geo as Point).Location, null);
          else if (geo.ObjectType == ObjectType.Extrusion)
            replay.Results[i].UpdateToExtrusion(geo as Extrusion, null);
          else if (geo.ObjectType == ObjectType.Hatch)
            replay.Results[i].UpdateToHatch(geo as Hatch, null);
          else if (geo.ObjectType == ObjectType.TextDot)
            replay.Results[i].UpdateToTextDot(geo as TextDot, null);
        }
      }
      return true;
    }
  }
}
