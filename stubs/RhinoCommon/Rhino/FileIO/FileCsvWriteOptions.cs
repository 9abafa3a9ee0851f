// Stand-in for the host's object properties (CSV) export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileCsvWriteOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
