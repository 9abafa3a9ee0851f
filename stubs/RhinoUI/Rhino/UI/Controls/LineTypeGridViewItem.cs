// Stand-in for a row of the host's linetype grid: a copy of one linetype's id, index, name and units choice.
using System;

namespace Rhino.UI.Controls
{
  public class LineTypeGridViewItem
  {
    public LineTypeGridViewItem(DocObjects.Linetype linetype)
    {
      LineTypeId = linetype.Id;
      LinetypeIndex = linetype.LinetypeIndex;
      Name = linetype.Name;
      AlwaysModelDistances = linetype.AlwaysModelDistances;
    }

    public Guid LineTypeId { get; }
    public int LinetypeIndex { get; }
    public string Name { get; }
    public bool AlwaysModelDistances { get; set; }
  }
}
