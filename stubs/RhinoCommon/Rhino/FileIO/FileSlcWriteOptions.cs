// Stand-in for the host's SLC (slice contour) export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileSlcWriteOptions
  {

    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
