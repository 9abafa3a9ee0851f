// Stand-in for the host's VDA export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileVdaWriteOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
