// Stand-in for the host's Adobe Illustrator export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileAiWriteOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
