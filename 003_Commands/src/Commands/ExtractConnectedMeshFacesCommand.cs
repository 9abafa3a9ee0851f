/*
 * Runs the connected-mesh-face commands. RunCommand keeps only mesh-face subobjects selected and
 * builds an ExtractConnectedMeshFacesViewModel from values stored in the command's Settings. The
 * user then refines the choice on the command line, and interactive runs of the connected-faces
 * variants also get a dialog. After a successful run the chosen values are written back to
 * Settings. The command then either restores the prior selection and selects the result faces, or
 * adds the results to the document, and the subclasses only preset ExtractMeshPart or Mode before
 * calling the base RunCommand.
 */
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Commands.Commands
{
  /// <summary>
  /// Select/Extract
  /// </summary>
  public class ExtractConnectedMeshFacesCommand : Rhino.Commands.Command
  {
    /// <summary>
    /// Set by the mesh-part subclasses before the base run: it enables the disjoint-part and join
    /// options, forces select-by value 2 and skips the dialog.
    /// </summary>
    public bool ExtractMeshPart { get; set; }

    public override string EnglishName => LOC.COMMANDNAME("ExtractConnectedMeshFaces");

    bool WholeDisjointParts { get => Settings.GetBool("WholeDisjointParts", false); set => Settings.SetBool("WholeDisjointParts", value); }
    bool JoinOutput { get => Settings.GetBool("JoinOutput", false); set => Settings.SetBool("JoinOutput", value); }
    double AngleBetween { get => Settings.GetDouble("AngleBetween", 0.0); set => Settings.SetDouble("AngleBetween", value); }
    bool SelectFacesBy { get => Settings.GetBool("SelectFacesBy", false); set => Settings.SetBool("SelectFacesBy", value); }
    protected virtual CommandMode Mode { get => (CommandMode)Settings.GetInteger("Mode", 0); set => Settings.SetInteger("Mode", (int)value); }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      const Rhino.DocObjects.ObjectType object_type_kept_selected = Rhino.DocObjects.ObjectType.MeshFace;
      var settings = new ObjectEnumeratorSettings()
      {
        SelectedObjectsFilter = true,
        ObjectTypeFilter = Rhino.DocObjects.ObjectType.AnyObject
      };
      var selectedobjects = doc.Objects.GetObjectList(settings).ToList();
      var selected_objects_to_restore = new List<RhinoObject>(selectedobjects.Count);
      // Copies the whole selection for the later restore, while deselecting everything that is not
      // a mesh-face subobject, so only picked faces stay selected going into the command line.
      foreach (var selobj in selectedobjects)
      {
        selected_objects_to_restore.Add(selobj);
        if (object_type_kept_selected != selobj.ObjectType)
          doc.Objects.Select(selobj.Id, false);
      }

      // Select-by value is 2 for mesh parts, otherwise 1 when SelectFacesBy is true (Greater than)
      // and 0 when false (Less than), matching the dialog's drop-down order.
      var model = new ExtractConnectedMeshFacesViewModel(doc, AngleBetween, ExtractMeshPart? WholeDisjointParts : false, ExtractMeshPart? JoinOutput : false, ExtractMeshPart? 2 : (SelectFacesBy? 1 : 0), Mode);

      var rc = model.CommandLine();
      if (rc == Result.Success && !ExtractMeshPart && RunMode.Interactive == mode)
        rc = model.Dialog();
      
      // Highlights are turned off before the result check, so a cancelled or failed run clears
      // them too.
      model.DisableHighlights();

      if (rc != Result.Success)
        return rc;

      AngleBetween = model.AngleBetweenDegrees;
      SelectFacesBy = model.SelectFacesBy != 0;
      Mode = model.Mode;
      if (ExtractMeshPart)
      {
        WholeDisjointParts = model.WholeDisjoint;
        JoinOutput = model.JoinOutput;
      }

      if (CommandMode.SelectFaces == Mode)
      {
        // Clears the selection and reselects every object captured at the start, including those
        // deselected above, before the model selects its results.
        doc.Objects.UnselectAll();
        foreach (var item in selected_objects_to_restore)
          item.Select(true);

        rc = model.SelectResultsInDoc();
      }
      else
        rc = model.AddResultsToDoc();

      return rc;
    }

  }
  
  public class SelectConnectedMeshFacesCommand : ExtractConnectedMeshFacesCommand
  {
    public override string EnglishName => LOC.COMMANDNAME("SelConnectedMeshFaces");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Mode = CommandMode.SelectFaces;
      return base.RunCommand(doc, mode);
    }
  }

  public class ExtractMeshPartCommand : ExtractConnectedMeshFacesCommand
  {
    public override string EnglishName => LOC.COMMANDNAME("ExtractMeshPart");
    protected override CommandMode Mode { get => (CommandMode)Settings.GetInteger("Mode", 0); set => Settings.SetInteger("Mode", (int)value); }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      ExtractMeshPart = true;
      return base.RunCommand(doc, mode);
    }
  }

  public class SelectMeshPartCommand : ExtractMeshPartCommand
  {
    public override string EnglishName => LOC.COMMANDNAME("SelMeshPart");

    protected override CommandMode Mode { get => (CommandMode)Settings.GetInteger("Mode", 0); set => Settings.SetInteger("Mode", (int)value); }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      ExtractMeshPart = true;
      Mode = CommandMode.SelectFaces;
      return base.RunCommand(doc, mode);
    }
  }

  class meshset
  {
    public Guid m_id;
    public Mesh m_mesh;
    public bool m_flip;
    /// <summary>
    /// Starts as Vector3d.Unset, marking that no average normal has been stored yet.
    /// </summary>
    public Vector3d m_normal_average = Vector3d.Unset;
    public meshset(Guid id, Mesh mesh)
    {
      m_id = id;
      m_mesh = mesh;
    }
  }
}
