// Stand-in for the host's base of commands that transform (or copy) picked objects.
using Rhino.Collections;
using Rhino.Input.Custom;

namespace Rhino.Commands
{
  public abstract class TransformCommand : Command
  {
    protected TransformCommand() { }

    /// <summary>Picks the objects to transform (grips too) into the list.</summary>
    protected Result SelectObjects(string prompt, TransformObjectList list)
    {
      var go = new GetObject();
      go.SetCommandPrompt(prompt);
      go.SubObjectSelect = false;
      go.GetMultiple(1, 0);
      if (go.CommandResult() != Result.Success) return go.CommandResult();
      list.AddObjects(go, true);
      return list.Count > 0 ? Result.Success : Result.Cancel;
    }

    /// <summary>Moves the listed objects by the transform; with copy, transformed copies are added and the originals stay.</summary>
    protected void TransformObjects(TransformObjectList list, Geometry.Transform xform, bool copy, bool autoHistory)
    {
      var doc = RhinoDoc.ActiveDoc;
      foreach (var obj in list.ObjectArray())
        doc.Objects.Transform(obj, xform, !copy);
      foreach (var grip in list.GripArray())
        grip.Move(xform);
    }
  }
}
