// Stand-in for the host's glTF export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileGltfWriteOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
