// Stand-in for the host's ACIS export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileSatWriteOptions
  {
    public enum SatTypes { Default = 0, Acis1 = 1, Acis2 = 2, Acis3 = 3, Acis4 = 4, AutoCad = 5, MechDesk = 6, InventorV3 = 7, SolidWorks = 8, SolidEdge = 9 }

    public SatTypes Type { get; set; } = SatTypes.Default;

    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
