// Stand-in for the host's OBJ export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileObjWriteOptions
  {
    public enum AsciiEol { Crlf = 0, Lf = 1, Cr = 2 }
    public enum GeometryType { Mesh = 0, Nurbs = 1 }
    public enum CurveType { Polyline = 0, Nurbs = 1 }
    public enum PolylineExportType { PointsOnly = 0, Curves = 1 }
    public enum NGons { DoNotExportNGons = 0, OnlyConvexNGons = 1, NonPlanarOrConvexOrConcaveOrSelfIntersecting = 2 }
    public enum SubDMeshing { Surface = 0, ControlNet = 1 }
    public enum ObjObjectNames { NoObjectNames = 0, ObjectAsGroup = 1, ObjectAsObject = 2 }
    public enum ObjGroupNames { NoGroups = 0, LayerAsGroup = 1, GroupAsGroup = 2 }

    public FileObjWriteOptions() : this(new FileWriteOptions()) { }
    public FileObjWriteOptions(FileWriteOptions writeOptions) { WriteOptions = writeOptions; }
    public FileWriteOptions WriteOptions { get; set; }
    public string ActualFilePathOnMac { get; set; }
    public AsciiEol EolType { get; set; } = AsciiEol.Crlf;
    public GeometryType ObjectType { get; set; } = GeometryType.Mesh;
    public CurveType TrimCurveType { get; set; } = CurveType.Polyline;
    public PolylineExportType PolylineType { get; set; } = PolylineExportType.PointsOnly;
    public NGons NgonMode { get; set; } = NGons.OnlyConvexNGons;
    public SubDMeshing SubDMeshType { get; set; } = SubDMeshing.Surface;
    public bool UseDisplayColorForMaterial { get; set; }
    public bool ExportVcs { get; set; }
    public ObjObjectNames ExportObjectNames { get; set; } = ObjObjectNames.NoObjectNames;
    public ObjGroupNames ExportGroupNameLayerNames { get; set; } = ObjGroupNames.NoGroups;
    public bool SortObjGroups { get; set; }
    /// <summary>Writes the model's Z axis as the file's Y axis (for programs whose up axis is Y).</summary>
    public bool MapZtoY { get; set; }

    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
