// Stand-in for the host's VRML export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileVrmlWriteOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
