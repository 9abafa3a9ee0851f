// Stand-in for the host's Cult3D export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileCdWriteOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
