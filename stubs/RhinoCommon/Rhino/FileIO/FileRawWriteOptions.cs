// Stand-in for the host's raw triangle export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileRawWriteOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
