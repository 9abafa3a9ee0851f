// Stand-in for the host's Moray UDO export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileUdoWriteOptions
  {
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
