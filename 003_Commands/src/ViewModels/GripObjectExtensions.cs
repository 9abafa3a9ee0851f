/*
 * Maps a Rhino grip object to a GripType value by asking the native grip class for its class id
 * and comparing that id against a fixed set of known ids. GetGripType is the only public entry,
 * and each private helper returns one id for it to compare against. A null grip, an empty id, or
 * an id that matches none of the helpers all give GripType.None.
 */
using System;

using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.ViewModels
{
  public static class GripObjectExtensions
  {
    /// <summary>
    /// None is the result for null or unrecognized grips; every other member is returned by exactly
    /// one id comparison in GetGripType.
    /// </summary>
    public enum GripType
    {
      None,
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

    public static GripType GetGripType(this GripObject gripObject)
    {
      if (gripObject == null)
        return GripType.None;

      // The id is read from the native object behind the managed grip through its const pointer,
      // so the result follows the native class rather than the managed type.
      Guid guid = UnsafeNativeMethods.CRhinoGripObject_ClassId(Rhino.Runtime.Interop.RhinoObjectConstPointer(gripObject));

      if (guid == Guid.Empty) 
        return GripType.None;

      // Checks run in sequence and the first match returns; because each helper returns a
      // different id, the order only changes how many comparisons run, not the result.
      if (guid == CurveControlPointClassId())
        return GripType.CurveControlPoint;

      if (guid == CurveEditPointClassId())
        return GripType.CurveEditPoint;

      if (guid == SurfaceControlPointClassId())
        return GripType.SurfaceControlPoint;

      if (guid == SubDPointClassId())
        return GripType.SubDPoint;

      if (guid == SubDSurfacePointClassId())
        return GripType.SubDSurfacePoint;

      if (guid == MeshVertexPointClassId())
        return GripType.MeshVertexPoint;

      if (guid == PointCloudPointClassId())
        return GripType.PointCloudPoint;

      if (guid == CageControlPointClassId())
        return GripType.CageControlPoint;

      if (guid == HatchPointClassId())
        return GripType.HatchPoint;

      if (guid == ExtrusionPointClassId())
        return GripType.ExtrusionPoint;

      return GripType.None;
    }

    /// <summary>
    /// Each helper parses its string into a new Guid on every call, so one GetGripType lookup can
    /// parse up to ten strings.
    /// </summary>
    private static Guid CageControlPointClassId()
    {
      return new Guid("EE16545F-EC3D-429d-AA52-A86E247BADD2");
    }

    private static Guid CurveControlPointClassId()
    {
      return new Guid("FB76E748-B85A-4C1F-AB12-14B7ADF20EAA");
    }

    private static Guid CurveEditPointClassId()
    {
      return new Guid("E2A2AC8C-0CC8-456A-A6FB-39884334AB3F");
    }

    private static Guid ExtrusionPointClassId()
    {
      return new Guid("6668184E-CA10-4ca8-8705-12448A7041A5");
    }

    private static Guid HatchPointClassId()
    {
      return new Guid("C11E8D38-8855-4c46-BBD6-1B35BF695F70");
    }

    private static Guid MeshVertexPointClassId()
    {
      return new Guid("637FC265-058E-4a2b-A58E-4E19840A1C4C");
    }

    private static Guid PointCloudPointClassId()
    {
      return new Guid("AB1E8666-80AB-44ca-A7DA-AAB676B275D7");
    }

    private static Guid SubDPointClassId()
    {
      return new Guid("CA2B9B3E-6013-4DAE-B511-40185C213307");
    }

    private static Guid SubDSurfacePointClassId()
    {
      return new Guid("E981E8DE-45D4-4DA7-8987-A721C571A1DE");
    }

    private static Guid SurfaceControlPointClassId()
    {
      return new Guid("DBF8441B-4C09-4255-903E-397A7E597DA0");
    }
  }
}
