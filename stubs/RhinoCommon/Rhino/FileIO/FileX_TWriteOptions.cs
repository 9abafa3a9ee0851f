// Stand-in for the host's Parasolid export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileX_TWriteOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
