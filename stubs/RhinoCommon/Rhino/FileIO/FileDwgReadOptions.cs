// Stand-in for the host's DWG/DXF import options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileDwgReadOptions
  {
    /// <summary>The units model space is read in (unset keeps the drawing's own).</summary>
    public UnitSystem ModelUnits { get; set; } = UnitSystem.Unset;
    /// <summary>The units layouts are read in (unset keeps the drawing's own).</summary>
    public UnitSystem LayoutUnits { get; set; } = UnitSystem.Unset;
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
