// Stand-in for the host's selection command base: it selects every selectable object its filter accepts.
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

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      int count = 0;
      foreach (var obj in doc.Objects.GetObjectList(new ObjectEnumeratorSettings { LockedObjects = false, VisibleFilter = true }).ToList())
      {
        if (!obj.IsSelectable(true, false, false, false)) continue;
        if (SelFilter(obj))
        {
          if (obj.IsSelected(false) == 0 && obj.Select(true) != 0) count++;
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
