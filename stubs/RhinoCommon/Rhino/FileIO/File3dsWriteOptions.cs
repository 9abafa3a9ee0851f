// Stand-in for the host's 3D Studio export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class File3dsWriteOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
