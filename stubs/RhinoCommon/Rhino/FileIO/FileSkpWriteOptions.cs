// Stand-in for the host's SketchUp export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileSkpWriteOptions
  {
    public enum SketchUpVersion { SketchUp3 = 0, SketchUp4 = 1, SketchUp5 = 2, SketchUp6 = 3, SketchUp7 = 4, SketchUp8 = 5, SketchUp2013 = 6, SketchUp2014 = 7, SketchUp2015 = 8, SketchUp2016 = 9, SketchUp2017 = 10, SketchUp2018 = 11, SketchUp2019 = 12, SketchUp2020 = 13, SketchUp2021 = 14 }

    public SketchUpVersion Version { get; set; } = SketchUpVersion.SketchUp2021;
    public bool GroupObjects { get; set; } = true;
    public bool ExportPlanarRegionsAsPolygons { get; set; }
    public double MaxAngle { get; set; } = 15.0;

    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
