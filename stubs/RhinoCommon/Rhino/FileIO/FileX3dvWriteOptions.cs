// Stand-in for the host's X3D export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileX3dvWriteOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
