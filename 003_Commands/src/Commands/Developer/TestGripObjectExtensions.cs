using System;
using Rhino.DocObjects;
using Rhino.Runtime;

namespace Commands.Commands.Developer
{
  /// <summary>
  /// Maps a grip to its editable-point kind by comparing the native grip class identifier against
  /// fixed identifiers; any identifier not listed here yields None.
  /// </summary>
  public static class TestGripObjectExtensions
  {
    #region '--- inner types ---'
    /// <summary>
    /// Defines the different grip types.
    /// </summary>
    public enum GripType
    {
      /// <summary>
      /// None must stay zero so that default(GripType) means an unclassified grip; members after it
      /// are numbered by declaration order, so inserting one shifts the later values.
      /// </summary>
      None = 0,
      CageControlPoint,
      CurveControlPoint,
      CurveEditPoint,
      ExtrusionPoint,
      HatchPoint,
      MeshVertexPoint,
      PointCloudPoint,
      SubDPoint,
      SubDSurfacePoint,
      SurfaceControlPoint
    }
    #endregion
      
    /// <summary>
    /// Retrieves the type of grip object.
    /// </summary>
    /// <param name="gripObject">The grip object to classify.</param>
    public static GripType GetGripType(this GripObject gripObject)
    {
      // A null grip is classified as None rather than throwing, so callers can pass an unchecked
      // selection.
      if (null == gripObject)
        return GripType.None;

      // The class identifier is only available from the native object, so the managed grip is
      // resolved to its const native pointer first.
      IntPtr ptrGrip = Interop.RhinoObjectConstPointer(gripObject);
      Guid gripClassId = UnsafeNativeMethods.CRhinoGripObject_ClassId(ptrGrip);

      // An empty identifier cannot match any listed class, so it returns None early instead of
      // running every comparison.
      if (Guid.Empty == gripClassId)
        return GripType.None;

      // Each identifier is a distinct literal, so the order of these checks does not change the
      // result; at most one can match.
      if (gripClassId == CageControlPointClassId())
        return GripType.CageControlPoint;

      if (gripClassId == CurveControlPointClassId())
        return GripType.CurveControlPoint;

      if (gripClassId == CurveEditPointClassId())
        return GripType.CurveEditPoint;

      if (gripClassId == SurfaceControlPointClassId())
        return GripType.SurfaceControlPoint;

      if (gripClassId == SubDPointClassId())
        return GripType.SubDPoint;

      if (gripClassId == SubDSurfacePointClassId())
        return GripType.SubDSurfacePoint;

      if (gripClassId == MeshVertexPointClassId())
        return GripType.MeshVertexPoint;

      if (gripClassId == PointCloudPointClassId())
        return GripType.PointCloudPoint;

      if (gripClassId == HatchPointClassId())
        return GripType.HatchPoint;

      if (gripClassId == ExtrusionPointClassId())
        return GripType.ExtrusionPoint;

      // Grips of any class not compared above, including ones added to the application later, fall
      // through to None.
      return GripType.None;
    }

    #region '--- internal methods ---'
    /// <summary>
    /// Return the class identifier for cage control points.
    /// </summary>
    /// <returns>The class identifier.</returns>
    private static Guid CageControlPointClassId() => new Guid("EE16545F-EC3D-429d-AA52-A86E247BADD2");

    /// <summary>
    /// Return the class identifier for curve control points.
    /// </summary>
    /// <returns>The class identifier.</returns>
    private static Guid CurveControlPointClassId() => new Guid("FB76E748-B85A-4C1F-AB12-14B7ADF20EAA");

    /// <summary>
    /// Return the class identifier for curve edit points.
    /// </summary>
    /// <returns>The class identifier.</returns>
    private static Guid CurveEditPointClassId() => new Guid("E2A2AC8C-0CC8-456A-A6FB-39884334AB3F");

    /// <summary>
    /// Return the class identifier for extrusion points.
    /// </summary>
    /// <returns>The class identifier.</returns>
    private static Guid ExtrusionPointClassId() => new Guid("6668184E-CA10-4ca8-8705-12448A7041A5");

    /// <summary>
    /// Return the class identifier for hatch points.
    /// </summary>
    /// <returns>The class identifier.</returns>
    private static Guid HatchPointClassId() => new Guid("C11E8D38-8855-4c46-BBD6-1B35BF695F70");

    /// <summary>
    /// Return the class identifier for mesh vertex points.
    /// </summary>
    /// <returns>The class identifier.</returns>
    private static Guid MeshVertexPointClassId() => new Guid("637FC265-058E-4a2b-A58E-4E19840A1C4C");

    /// <summary>
    /// Return the class identifier for point cloud points.
    /// </summary>
    /// <returns>The class identifier.</returns>
    private static Guid PointCloudPointClassId() => new Guid("AB1E8666-80AB-44ca-A7DA-AAB676B275D7");

    /// <summary>
    /// Return the class identifier for subd points.
    /// </summary>
    /// <returns>The class identifier.</returns>
    private static Guid SubDPointClassId() => new Guid("CA2B9B3E-6013-4DAE-B511-40185C213307");

    /// <summary>
    /// Return the class identifier for surface subd points.
    /// </summary>
    /// <returns>The class identifier.</returns>
    private static Guid SubDSurfacePointClassId() => new Guid("E981E8DE-45D4-4DA7-8987-A721C571A1DE");

    /// <summary>
    /// Return the class identifier for surface control points.
    /// </summary>
    /// <returns>The class identifier.</returns>
    private static Guid SurfaceControlPointClassId() => new Guid("DBF8441B-4C09-4255-903E-397A7E597DA0");
    #endregion
  }
}
