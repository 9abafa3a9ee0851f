/*
 * Lets the user pick one mesh and runs a draft-angle session on it through a view model. The start
 * and end angles are kept in command settings between runs. The document's selection is recorded
 * first, because UnselectAll after picking clears it. After a successful dialog or command-line
 * session, the angles and mode are saved. A switch then adds border lines or extracts or copies
 * faces. In select mode it restores the earlier selection before selecting the result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
  public class ExtractMeshFacesByDraftAngleCommand : Command
  {
    /// <summary>
    /// Subclasses set this before RunCommand. After a successful run it keeps the mode the user
    /// ended with.
    /// </summary>
    protected CommandMode Mode;

    public override string EnglishName
    {
      get { return LOC.COMMANDNAME("ExtractMeshFacesByDraftAngle"); }
    }

    /// <summary>
    /// Defaults of 0 and 89 degrees are used until values have been saved.
    /// </summary>
    double StartDraftAngleInDegrees
    {
      get { return Settings.GetDouble("StartDraftAngleInDegrees", 0.0); }
      set { Settings.SetDouble("StartDraftAngleInDegrees", value); }
    }
    double EndDraftAngleInDegrees
    {
      get { return Settings.GetDouble("EndDraftAngleInDegrees", 89.0); }
      set { Settings.SetDouble("EndDraftAngleInDegrees", value); }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      ObjectEnumeratorSettings settings = new ObjectEnumeratorSettings();
      settings.SelectedObjectsFilter = true;
      settings.ObjectTypeFilter = Rhino.DocObjects.ObjectType.AnyObject;
      var selected_objects = doc.Objects.GetObjectList(settings).ToList();
      // Copies the objects that were selected before the command started, for the select branch to
      // restore.
      var selected_objects_to_restore = new List<RhinoObject>(selected_objects.Count);
      for(int i=0; i<selected_objects.Count; i++)
      {
        RhinoObject rhObj = selected_objects[i];
        selected_objects_to_restore.Add(rhObj);
      }

      // get selected       
      GetObject go = new GetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Select mesh", 358));
      go.GeometryFilter = Rhino.DocObjects.ObjectType.Mesh;
      GetResult getRc = go.Get();
      ObjRef objref;
      Mesh mesh;
      if (getRc != GetResult.Object)    
        return Result.Cancel;
      else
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


      var idx_array = new List<int>(mesh.Faces.Count);

      RhinoApp.SetCommandPrompt("");

      var vm = new ExtractMeshFacesByDraftAngleViewModel(doc, objref, mesh, idx_array,
        StartDraftAngleInDegrees, EndDraftAngleInDegrees, Mode);
      vm.SetRefresh();
      var rc = (RunMode.Scripted == mode) ? vm.CommandLine() : vm.Dialog();
      if (rc != Rhino.Commands.Result.Success)
        return rc;

      StartDraftAngleInDegrees = vm.StartDraftAngleInDegrees;
      EndDraftAngleInDegrees = vm.EndDraftAngleInDegrees;
      Mode = vm.Mode;

      switch (Mode)
      {
        case CommandMode.Border:
          rc = vm.AddDisplayLinesToDoc(objref.Object().Attributes);
          break;
        case CommandMode.Extract:
        case CommandMode.CopyFaces:
          rc = ExtractMeshFacesByEdgeLengthCommand.ExtractMeshFaces(doc, objref, idx_array, Mode, false);
          break;
        case CommandMode.SelectFaces:
          var rh_obj = objref.Object();
          // now restore the originally selected objects in document
          foreach (RhinoObject obj in selected_objects_to_restore)
          {
            // The picked mesh is not reselected as a whole object.
            if (obj.Id != rh_obj.Id)
              obj.Select(true);
          }
          rc = vm.SelectResultsInDoc();
          break;
        // There is no Collapse branch here, so that mode ends in failure.
        default:
          rc = Result.Failure;
          break;
      }
      
      return rc;
    }

  }
}
