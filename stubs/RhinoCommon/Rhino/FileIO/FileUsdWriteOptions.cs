// Stand-in for the host's USD export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileUsdWriteOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
