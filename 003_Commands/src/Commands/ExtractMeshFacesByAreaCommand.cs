/*
 * Prompts for one mesh and hands it, with the stored area limits, to a view-model that highlights
 * the faces whose area lies between them. It then acts on those faces according to the chosen
 * mode. The limits persist in command settings between runs. The mode comes from the Mode field,
 * which subclasses set before calling the base RunCommand. The face index list is created here,
 * filled by the view-model, and read afterwards by the extract and select actions.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
  public class ExtractMeshFacesByAreaCommand : Command
  {
    protected CommandMode Mode;

    /// <summary>
    /// A stored value of -1, the default when nothing was saved, makes the view-model compute fresh
    /// limits from the mesh instead.
    /// </summary>
    public double GreaterThanFaceArea
    {
      get { return Settings.GetDouble("GreaterThanFaceArea", -1.0); }
      set { Settings.SetDouble("GreaterThanFaceArea", value); }
    }

    public double LessThanFaceArea
    {
      get { return Settings.GetDouble("LessThanFaceArea", -1.0); }
      set { Settings.SetDouble("LessThanFaceArea", value); }
    }

    public override string EnglishName => LOC.COMMANDNAME("ExtractMeshFacesByArea");  

    #region CollapseFacesByArea
    private Result CollapseFacesByArea(RhinoDoc doc, ObjRef obj, double greaterThanFaceArea, double lessThanFaceArea)
    {
      if (null == doc || null == obj) return Result.Failure;
      Rhino.Geometry.Mesh mesh = obj.Mesh();
      if (null == mesh) return Result.Failure;
      
      // The upper limit is passed first, then the lower one. The document object is replaced only
      // when some faces were collapsed and the mesh is still valid; otherwise the document is left
      // unchanged and Failure is returned.
      int faces_processed = mesh.CollapseFacesByArea(lessThanFaceArea, greaterThanFaceArea);
      if (mesh.IsValid && 0 < faces_processed)
      {
        ExtractMeshFacesByEdgeLengthCommand.ReportDetailsToUser(faces_processed, CommandMode.Collapse);
        doc.Objects.Replace(obj.ObjectId, mesh);
        doc.Views.Redraw();
        return Result.Success;
      }
      return Result.Failure;
    }

    #endregion

    protected override Result RunCommand( RhinoDoc doc, RunMode mode )
    {
      GetObject go = new GetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Select mesh", 309));
      go.GeometryFilter = Rhino.DocObjects.ObjectType.Mesh;
      if (Rhino.Input.GetResult.Object != go.Get() || go.Objects().Length < 1)
        return Result.Cancel;

      ObjRef obj_ref = go.Object(0);
      if (null == obj_ref) return Result.Failure;
      Rhino.Geometry.Mesh mesh = obj_ref.Mesh();
      if (null == mesh) return Result.Failure;
      doc.Objects.UnselectAll();
      doc.Views.Redraw();

      List<int> face_indices = new List<int>(mesh.Faces.Count);

      RhinoApp.SetCommandPrompt("");
      var vm = new ExtractMeshFacesByAreaViewModel(doc, mesh, face_indices, Mode, GreaterThanFaceArea, LessThanFaceArea);

      vm.UpdateView();

      // Scripted runs use command-line options and other runs the semi-modal dialog; the limits
      // and mode are applied and saved only on Success.
      Result rc = RunMode.Scripted == mode ? vm.CommandLine() : vm.Dialog();
      if (Result.Success == rc)
      {
        GreaterThanFaceArea = vm.GreaterThanFaceArea;
        LessThanFaceArea = vm.LessThanFaceArea;
        Mode = vm.Mode;

        switch (Mode)
        {
          case CommandMode.Collapse:
            rc = CollapseFacesByArea(doc, obj_ref, GreaterThanFaceArea, LessThanFaceArea);
            break;
          case CommandMode.Border:
            var att = obj_ref.Object().Attributes;
            // For a reference object, the added border lines get the document's default attributes
            // instead of the object's own.
            if (obj_ref.Object().IsReference)
              att = doc.CreateDefaultAttributes();
            rc = vm.AddDisplayLinesToDoc(att);
            break;
          case CommandMode.Extract:
          case CommandMode.CopyFaces:
            rc = ExtractMeshFacesByEdgeLengthCommand.ExtractMeshFaces(doc, obj_ref, face_indices, Mode, false);
            break;
          case CommandMode.SelectFaces:
            rc = ExtractMeshFacesByEdgeLengthCommand.SelectMeshFaces(doc, obj_ref, face_indices);
            break;
          default:
            rc = Result.Failure;
            break;
        }
      }
      return rc;
    }

  }
}
