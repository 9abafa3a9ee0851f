// Stand-in for the description of a plug-in that a model file lists as loaded when it was saved.
using System;

namespace Rhino.FileIO
{
  public class File3dmPlugInDetails
  {
    internal File3dmPlugInDetails(Guid id, string name) { Id = id; Name = name; }
    public Guid Id { get; }
    public string Name { get; }
  }
}
