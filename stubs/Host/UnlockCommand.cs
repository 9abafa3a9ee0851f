// Stand-in for the CAD host program: its Unlock command, which unlocks the objects locked under the typed lock name (all locked objects on Enter).
using System.Linq;
using Rhino;
using Rhino.Commands;

namespace Host
{
  public class UnlockCommand : Command
  {
    public override string EnglishName { get { return "Unlock"; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      string name = string.Empty;
      var rc = Rhino.Input.RhinoGet.GetString("Lock name", true, ref name);
      if (rc != Result.Success && rc != Result.Nothing) return rc;
      foreach (var obj in doc.Objects.Where(o => o.IsLocked).ToList())
      {
        if (!string.IsNullOrEmpty(name) && obj.m_lock_group != name) continue;
        if (doc.Objects.Unlock(obj, true)) obj.m_lock_group = null;
      }
      return Result.Success;
    }
  }
}
