// Stand-in for the host's XAML export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileXamlWriteOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
