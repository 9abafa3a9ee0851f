// Stand-in for the host's POV-Ray export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FilePovWriteOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
