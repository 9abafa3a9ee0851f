// Stand-in for the host's LightWave export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileLwoWriteOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
