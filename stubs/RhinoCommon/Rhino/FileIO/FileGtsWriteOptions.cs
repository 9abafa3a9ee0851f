// Stand-in for the host's GTS export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileGtsWriteOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
