// Stand-in for the host's STEP export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileStpWriteOptions
  {
    public enum StepSchema { AP203 = 0, AP214CD = 1, AP214AutomotiveDesign = 2, AP242 = 3 }

    public StepSchema Schema { get; set; } = StepSchema.AP214AutomotiveDesign;
    public bool SplitClosedSurfaces { get; set; }
    public bool ExportBlack { get; set; }
    public bool Export2dCurves { get; set; }

    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
