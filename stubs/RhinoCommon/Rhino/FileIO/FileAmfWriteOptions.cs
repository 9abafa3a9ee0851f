// Stand-in for the host's AMF export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileAmfWriteOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
