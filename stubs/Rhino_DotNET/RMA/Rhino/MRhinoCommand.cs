// Stand-in for the older host API's command base: the host finds subclasses by reflection.
using System;

namespace RMA.Rhino
{
  public abstract class MRhinoCommand
  {
    public abstract Guid CommandUUID();
    public abstract string EnglishCommandName();
    public virtual string LocalCommandName() { return EnglishCommandName(); }
    public abstract IRhinoCommand.result RunCommand(IRhinoCommandContext context);
  }
}
