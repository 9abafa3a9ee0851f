// Stand-in for the host's AutoCAD drawing export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileDwgWriteOptions
  {
    public enum AutocadVersion { Acad12 = 12, Acad13 = 13, Acad14 = 14, Acad2000 = 2000, Acad2004 = 2004, Acad2007 = 2007, Acad2010 = 2010, Acad2013 = 2013, Acad2018 = 2018 }
    public enum ColorMethodType { ColorIndex = 0, RGB = 1 }
    public enum UseColorType { Standard = 0, PrintColor = 1 }
    public enum ExportLineMode { Lines = 0, Polylines = 1, Polylines3d = 2, Splines = 3 }
    public enum ExportArcMode { Arcs = 0, Lines = 1, Polybulges = 2, Polylines = 3, Polylines3d = 4, Splines = 5 }
    public enum ExportPolylineMode { Polylines = 0, Lines = 1, Polylines3d = 2, Splines = 3 }
    public enum ExportSplineMode { Splines = 0, Lines = 1, Polylines = 2, Polylines3d = 3 }
    public enum ExportPolycurveMode { Polylines = 0, ExactLines = 1, Polybulges = 2, Polylines3d = 3, Splines = 4 }
    public enum ExportSurfaceMode { Solids = 0, Curves = 1, Mesh = 2, As3DFace = 3 }
    public enum ExportMeshMode { Meshes = 0, Faces = 1, AsGroupOfFaces = 2 }
    public enum FlattenMode { Never = 0, Always = 1 }

    public AutocadVersion Version { get; set; } = AutocadVersion.Acad2018;
    public ColorMethodType ColorMethod { get; set; } = ColorMethodType.RGB;
    public UseColorType UseColor { get; set; } = UseColorType.Standard;
    public ExportLineMode ExportLinesAs { get; set; } = ExportLineMode.Lines;
    public ExportArcMode ExportArcsAs { get; set; } = ExportArcMode.Arcs;
    public ExportPolylineMode ExportPolylinesAs { get; set; } = ExportPolylineMode.Polylines;
    public ExportSplineMode ExportSplinesAs { get; set; } = ExportSplineMode.Splines;
    public ExportPolycurveMode ExportPolycurvesAs { get; set; } = ExportPolycurveMode.Polylines;
    public ExportSurfaceMode ExportSurfacesAs { get; set; } = ExportSurfaceMode.Solids;
    public ExportMeshMode ExportMeshesAs { get; set; } = ExportMeshMode.Meshes;
    public FlattenMode Flatten { get; set; } = FlattenMode.Never;

    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
