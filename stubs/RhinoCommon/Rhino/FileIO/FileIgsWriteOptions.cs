// Stand-in for the host's IGES export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileIgsWriteOptions
  {
    public enum IgeswVersionMode { Igesw_5_2 = 1, Igesw_5_3 = 2 }
    public enum IgesStringTypeMode { Unicode = 0, Big5 = 1 }
    public enum EolMode { Windows = 0, Unix = 1, Macintosh = 2 }
    public enum PointObjectsMode { AsPoints = 0, AsPointSets = 1 }
    public enum MaxDegreeMode { Unlimited = 0, Degree3 = 3, Degree5 = 5 }
    public enum SurfacesMode { As128 = 0, As143 = 1, As144 = 2 }
    public enum PolySurfacesMode { AsSurfaces = 0, AsGroups = 1 }
    public enum SolidsMode { AsSurfaces = 0, As184 = 1, AsManifoldBreps = 2, AsGroups = 3 }
    public enum MeshesMode { None = 0, WithoutNormals = 1, WithNormals = 2 }

    public IgeswVersionMode IgesVersion { get; set; } = IgeswVersionMode.Igesw_5_3;
    public IgesStringTypeMode IgesStringType { get; set; } = IgesStringTypeMode.Unicode;
    public EolMode EolType { get; set; } = EolMode.Windows;
    public PointObjectsMode PointType { get; set; } = PointObjectsMode.AsPoints;
    public bool CompositeCurvesAsSingleBsplines { get; set; }
    public MaxDegreeMode CurveMaxDegree { get; set; } = MaxDegreeMode.Unlimited;
    public bool SimplifyCurves { get; set; }
    public bool FitRationalCurves { get; set; }
    public bool ClampCurveEndKnots { get; set; }
    public SurfacesMode SurfaceType { get; set; } = SurfacesMode.As143;
    public MaxDegreeMode MaxSurfaceDegree { get; set; } = MaxDegreeMode.Unlimited;
    public bool SimplifySurfaces { get; set; }
    public bool FitRationalSurfaces { get; set; }
    public bool ClampSurfaceEndKnots { get; set; }
    public PolySurfacesMode PolySurfaceType { get; set; } = PolySurfacesMode.AsSurfaces;
    public SolidsMode SolidType { get; set; } = SolidsMode.AsSurfaces;
    public MeshesMode MeshType { get; set; } = MeshesMode.None;

    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
