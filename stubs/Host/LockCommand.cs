// Stand-in for the CAD host program: its Lock command, which locks the selected objects under the typed lock name (none on Enter).
using System.Linq;
using Rhino;
using Rhino.Commands;

namespace Host
{
  public class LockCommand : Command
  {
    public override string EnglishName { get { return "Lock"; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      string name = string.Empty;
      var rc = Rhino.Input.RhinoGet.GetString("Lock name", true, ref name);
      if (rc != Result.Success && rc != Result.Nothing) return rc;
      var selected = doc.Objects.GetSelectedObjects(false, false).ToList();
      if (selected.Count == 0)
      {
        RhinoApp.WriteLine("No objects selected.");
        return Result.Nothing;
      }
      foreach (var obj in selected)
      {
        if (doc.Objects.Lock(obj, true)) obj.m_lock_group = string.IsNullOrEmpty(name) ? null : name;
      }
      return Result.Success;
    }
  }
}
