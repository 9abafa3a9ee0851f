using System;
using Rhino.DocObjects.Custom;

namespace Commands.Commands.Make2DCommand
{
  /// <summary>Marks a block piece's geometry with the block it came from, so its drawn curves can be grouped by instance.</summary>
  class Make2DBlockData : UserData
  {
    public Make2DBlockData() { }
    public Make2DBlockData(string name, Guid instanceGuid) { Name = name; InstanceGuid = instanceGuid; }
    public string Name { get; private set; }
    public Guid InstanceGuid { get; private set; }
    public override string Description => "Make2D block data";
    protected override void OnDuplicate(UserData source)
    {
      if (source is Make2DBlockData data) { Name = data.Name; InstanceGuid = data.InstanceGuid; }
    }
  }
}
