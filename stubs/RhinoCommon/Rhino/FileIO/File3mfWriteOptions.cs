// Stand-in for the host's 3MF export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class File3mfWriteOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
