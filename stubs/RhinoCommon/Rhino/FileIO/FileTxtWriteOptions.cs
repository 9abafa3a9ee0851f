// Stand-in for the host's points text export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileTxtWriteOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
