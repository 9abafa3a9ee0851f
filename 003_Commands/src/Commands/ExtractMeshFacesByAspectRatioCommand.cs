/*
 * Lets the user pick one mesh and hands it to a view model that marks every face whose aspect
 * ratio is at or above a threshold. The command owns an empty index list, which the view model
 * fills. After a successful dialog or command-line session, the threshold and mode are written
 * back. A switch then collapses, adds border lines, extracts, copies or selects. The threshold is
 * kept in command settings between runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
  public class ExtractMeshFacesByAspectRatioCommand : Command
  {
    /// <summary>
    /// Subclasses set this before calling RunCommand. After a successful run it holds the mode the
    /// user finished with, which becomes the starting mode for a later run on this instance.
    /// </summary>
    protected CommandMode Mode;

    public override string EnglishName
    {
      get { return LOC.COMMANDNAME("ExtractMeshFacesByAspectRatio"); }
    }

    /// <summary>
    /// A stored value of zero or less, including the -1.0 default, makes the view model estimate a
    /// starting ratio from sampled faces.
    /// </summary>
    public double AspectRatio
    {
      get { return Settings.GetDouble("AspectRatio", -1.0); }
      set { Settings.SetDouble("AspectRatio", value); }
    }

    Result CollapseFacesByAspectRatio(RhinoDoc doc, Rhino.DocObjects.ObjRef obj, double aspectRatio)
    {
      if (doc == null || obj == null)
        return Result.Failure;
      
      var mesh = obj.Mesh();
      if (null == mesh)
        return Result.Failure;
      int faces_processed = mesh.CollapseFacesByByAspectRatio(aspectRatio);
      // Zero processed faces also counts as failure, so a threshold that no face reaches leaves
      // the document unchanged.
      if (mesh.IsValid && 0 < faces_processed)
      {
        ExtractMeshFacesByEdgeLengthCommand.ReportDetailsToUser(faces_processed, CommandMode.Collapse);
        doc.Objects.Replace(obj.ObjectId, mesh);
        doc.Views.Redraw();
        return Result.Success;
      }
      return Result.Failure;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // get selected 
      GetObject go = new GetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Select mesh", 336));
      go.GeometryFilter = Rhino.DocObjects.ObjectType.Mesh;
      GetResult getRc = go.Get();
      Rhino.DocObjects.ObjRef objref;
      Mesh mesh;
      if (getRc == GetResult.Object)    
      {
        if (go.Objects().Length == 0)
          return Result.Cancel;

        objref = go.Object(0);
        if (objref == null)
          return Result.Failure;
        mesh = objref.Mesh();
        if (mesh == null)
          return Result.Failure;

        doc.Objects.UnselectAll();
        doc.Views.Redraw();
      }
      else 
        return Result.Cancel;

      // Starts empty. The view model clears and refills it on each update, so after the session it
      // holds the indices used by the extract and select branches.
      var idx_array = new List<int>(mesh.Faces.Count);

      RhinoApp.SetCommandPrompt("");

      var vm = new ExtractMeshFacesByAspectRatioViewModel(doc, mesh, idx_array, Mode, AspectRatio);
      vm.UpdateView();
      var rc = (RunMode.Scripted == mode) ? vm.CommandLine() : vm.Dialog();
      if (rc != Result.Success)
        return rc;

      AspectRatio = vm.AspectRatio;
      Mode = vm.Mode;

      switch (Mode)
      {
        case CommandMode.Collapse:
          // Collapse works from the saved threshold and the mesh itself, not from the index list.
          rc = CollapseFacesByAspectRatio(doc, objref, AspectRatio);
          break;
        case CommandMode.Border:
          rc = vm.AddDisplayLinesToDoc(objref.Object().Attributes);
          break;
        case CommandMode.Extract:
        case CommandMode.CopyFaces:
          rc = ExtractMeshFacesByEdgeLengthCommand.ExtractMeshFaces(doc, objref, idx_array, Mode, false);
          break;
        case CommandMode.SelectFaces:
          rc = ExtractMeshFacesByEdgeLengthCommand.SelectMeshFaces(doc, objref, idx_array);
          break;
        default:
          rc = Result.Failure;
          break;
      }
      
      return rc;
    }
  }
}
