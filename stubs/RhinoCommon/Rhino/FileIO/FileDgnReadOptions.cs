// Stand-in for the host's MicroStation DGN import options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileDgnReadOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
