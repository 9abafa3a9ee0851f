// Stand-in for the host's selection command base: once the command's own part has set its options,
// it selects every selectable object its filter accepts, or the components its sub-object filter names.
using System.Collections.Generic;
using System.Linq;
using Rhino.DocObjects;

namespace Rhino.Commands
{
  public abstract class SelCommand : Command
  {
    protected SelCommand() { }
    protected abstract bool SelFilter(RhinoObject rhObj);
    protected virtual bool SelSubObjectFilter(RhinoObject rhObj, List<Geometry.ComponentIndex> indicesToSelect) { return false; }
    protected virtual bool ReferenceObjectSelect => true;
    protected virtual bool BeQuiet => false;
    /// <summary>Whether lights are tested by the filter too.</summary>
    protected bool TestLights { get; set; }
    /// <summary>Whether grips are tested by the filter too.</summary>
    protected bool TestGrips { get; set; }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode) { return Result.Success; }

    internal override Result AfterRunCommand(RhinoDoc doc, Result rc)
    {
      if (rc != Result.Success) return rc;
      int count = 0;
      foreach (var obj in doc.Objects.GetObjectList(new ObjectEnumeratorSettings { LockedObjects = false, VisibleFilter = true, IncludeLights = TestLights, IncludeGrips = TestGrips }).ToList())
      {
        if (!obj.IsSelectable(true, false, false, false)) continue;
        if (SelFilter(obj))
        {
          if (obj.IsSelected(false) == 0 && obj.Select(true) != 0) count++;
          continue;
        }
        var indices = new List<Geometry.ComponentIndex>();
        if (SelSubObjectFilter(obj, indices))
        {
          foreach (var index in indices.Distinct())
            if (obj.SelectSubObject(index, true, true) != 0) count++;
        }
      }
      if (!BeQuiet)
      {
        if (count == 0) RhinoApp.WriteLine("No objects added to selection.");
        else RhinoApp.WriteLine(count == 1 ? "1 object added to selection." : count + " objects added to selection.");
      }
      doc.Views.Redraw();
      return Result.Success;
    }
  }
}
