/*
 * Wraps a host callback registered under the name "SectionTools" as typed static getters and
 * setters for one document object. Each method fills a fresh NamedParametersEventArgs with an
 * integer "mode", which differs for every method, and the object's "sn". It then runs the callback
 * and disposes the arguments when the using block ends. Getters ignore the callback's return value
 * and read one named result back from the same arguments, falling back to a fixed default when
 * that key is absent. Setters add one named value, read nothing back and return only the
 * callback's boolean result. The class has no fields, so no state is shared between calls.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.UI;

namespace Commands.Commands.Developer
{
  /// <summary>
  /// Has no access modifier, so it is internal to this assembly, and every member is static, so it
  /// is used without an instance.
  /// </summary>
  class SectionToolsCall
  {
    /// <summary>
    /// Returns false both when the callback answers false and when it leaves no "IsSectionObject"
    /// value. A missing SectionTools handler therefore looks the same to the caller as an object
    /// that is not a section object.
    /// </summary>
    public static bool IsSectionObject(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        // The mode value selects the operation on the callback side; no two methods in this class
        // send the same value, so copying a method without changing its mode would repeat another
        // operation.
        e.Set("mode", 1);
        // The object is identified by its RuntimeSerialNumber, a per-session number, rather than
        // by its persistent Guid, so only the ObjRef's serial number reaches the callback.
        e.Set("sn", obj.RuntimeSerialNumber);
        // The bool this call returns is discarded here; whether the query worked is judged only by
        // whether the result key is present in e afterwards.
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        // TryGetBool leaves rslt false when the key is missing, and control then falls through to
        // the explicit false after the using block.
        if (e.TryGetBool("IsSectionObject", out bool rslt))
          return rslt;
      }
      return false;
    }
    /// <summary>
    /// Guid.Empty is the fallback, so a caller cannot tell "no block" from "no answer from the
    /// callback".
    /// </summary>
    public static System.Guid GetBlockId(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 2);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetGuid("BlockId", out System.Guid rslt))
          return rslt;
      }
      return System.Guid.Empty;
    }

    /// <summary>
    /// Sends the Guid under "SetPlacementId"; a true result means only that ExecuteNamedCallback
    /// returned true, since nothing is read back from e to confirm the change.
    /// </summary>
    public static bool SetPlacementId(ObjRef obj, System.Guid id)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 33554432);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("SetPlacementId", id);
        // Returning from inside the using block still disposes e before the method exits, as in
        // every setter here.
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Returns Point3d.Unset when no "PlacementPoint" comes back; Unset is not a valid point, so
    /// callers can test IsValid before using the result.
    /// </summary>
    public static Point3d GetPlacementPoint(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 4);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetPoint("PlacementPoint", out Point3d rslt))
          return rslt;
      }
      return Point3d.Unset;
    }

    public static bool SetPlacementPoint(ObjRef obj, Point3d pt)
    {
      using (var e = new NamedParametersEventArgs())
      {
        // Like most setters here, this sends its getter's mode plus one: GetPlacementPoint sends 4
        // and this sends 5, and GetPropertyType sends 8 while SetPropertyType sends 9.
        e.Set("mode", 5);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("SetPlacementPoint", pt);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Falls back to -1 when "PropertyType" is absent; the meaning of the other values is decided
    /// by the callback, not here.
    /// </summary>
    public static int GetPropertyType(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 8);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetInt("PropertyType", out int result))
          return result;
      }
      return -1;
    }

    public static bool SetPropertyType(ObjRef obj, int ptype)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 9);
        e.Set("sn", obj.RuntimeSerialNumber);
        // The int is passed through unchecked; any range rule for property types is left to the
        // callback.
        e.Set("SetPropertyType", ptype);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }
    /// <summary>
    /// Name used as it stands; reads the bool under the key of the same name and falls back to
    /// false.
    /// </summary>
    public static bool CPAffectsWorksessionContent(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 16777216);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetBool("CPAffectsWorksessionContent", out bool rslt))
          return rslt;
      }
      return false;
    }
    /// <summary>
    /// The result is read from "AddHatch", while SetHatch writes "SetHatch". The getter and setter
    /// of each flag use different key names, so changing one key does not change the other.
    /// </summary>
    public static bool IsHatch(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 16);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetBool("AddHatch", out bool rslt))
          return rslt;
      }
      return false;
    }

    public static bool SetHatch(ObjRef obj, bool isHatch)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 17);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("SetHatch", isHatch);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Same pattern as IsHatch: reads "AddSurface" and falls back to false when it is absent.
    /// </summary>
    public static bool IsSurface(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 32);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetBool("AddSurface", out bool rslt))
          return rslt;
      }
      return false;
    }

    public static bool SetSurface(ObjRef obj, bool isSurface)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 33);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("SetSurface", isSurface);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Reads "AddBackground"; false covers both an unset flag and a missing callback.
    /// </summary>
    public static bool IsBackground(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 64);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetBool("AddBackground", out bool rslt))
          return rslt;
      }
      return false;
    }

    public static bool SetBackground(ObjRef obj, bool isBackground)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 65);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("SetBackground", isBackground);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }


    /// <summary>
    /// Same pattern as GetPropertyType, reading "ProjectionType" and falling back to -1.
    /// </summary>
    public static int GetProjectionType(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 128);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetInt("ProjectionType", out int result))
          return result;
      }
      return -1;
    }

    public static bool SetProjectionType(ObjRef obj, int projType)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 129);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("SetProjectionType", projType);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Reads "TargetPoint" and returns Point3d.Unset when it is absent, as GetPlacementPoint does.
    /// </summary>
    public static Point3d GetTargetPoint(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 256);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetPoint("TargetPoint", out Point3d result))
          return result;
      }
      return Point3d.Unset;
    }
    public static bool SetTargetPoint(ObjRef obj, Point3d pt)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 257);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("SetTargetPoint", pt);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Reads "AddHidden"; its setter writes "SetHidden" with mode 513, one more than this getter's
    /// 512.
    /// </summary>
    public static bool IsHidden(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 512);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetBool("AddHidden", out bool rslt))
          return rslt;
      }
      return false;
    }

    public static bool SetHidden(ObjRef obj, bool isHidden)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 513);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("SetHidden", isHidden);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }
    public static bool IsTangent(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 1024);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetBool("AddTangent", out bool rslt))
          return rslt;
      }
      return false;
    }

    public static bool SetTangent(ObjRef obj, bool isTangent)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 1025);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("SetTangent", isTangent);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }

    public static bool IsSilhouette(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 2048);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetBool("AddSilhouette", out bool rslt))
          return rslt;
      }
      return false;
    }

    public static bool SetSilhouette(ObjRef obj, bool isSilhouette)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 2049);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("SetSilhouette", isSilhouette);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Name used as it stands; returns the int under "LabelType", or -1 when it is absent.
    /// </summary>
    public static int GetlabelType(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 4096);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetInt("LabelType", out int labelType))
          return labelType;
      }
      return -1;
    }
    public static bool SetLabelType(ObjRef obj, int labelType)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 4097);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("SetLabelType", labelType);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }
    public static bool IsIsolate(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 8192);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetBool("Isolate", out bool rslt))
          return rslt;
      }
      return false;
    }
    public static bool SetIsolate(ObjRef obj, bool isIsolate)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 8193);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("SetIsolate", isIsolate);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Reads "ReferencePoint"; Point3d.Unset is returned when the key is absent.
    /// </summary>
    public static Point3d GetReferencePoint(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 16384);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetPoint("ReferencePoint", out Point3d result))
          return result;
      }
      return Point3d.Unset;
    }
    public static bool SetReferencePoint(ObjRef obj, Point3d pt)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 16385);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("SetReferencePoint", pt);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Reads the key "LayoutExists", which does not match the method name.
    /// </summary>
    public static bool IsLayout(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 32768);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetBool("LayoutExists", out bool result))
          return result;
      }
      return false;
    }
    public static bool IsProjectInPlace(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 65536);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetBool("ProjectInPlace", out bool result))
          return result;
      }
      return false;
    }
    public static bool SetProjectInPlace(ObjRef obj, bool projInPlace)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 65537);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("SetProjectInPlace", projInPlace);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }

    public static bool IsAutoUpdate(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 131072);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetBool("AutoUpdate", out bool result))
          return result;
      }
      return false;
    }
    public static bool SetAutoUpdate(ObjRef obj, bool autoUpdate)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 131073);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("SetAutoUpdate", autoUpdate);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Here the result key "IsShowLabel" matches the method name, unlike the Add-prefixed keys of
    /// the other flag getters.
    /// </summary>
    public static bool IsShowLabel(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 262144);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetBool("IsShowLabel", out bool rslt))
          return rslt;
      }
      return false;
    }
    public static bool SetShowLabel(ObjRef obj, bool showLabel)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 262145);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("SetShowLabel", showLabel);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }

    public static bool IsAnnotations(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 134217728);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetBool("AddAnnotations", out bool result))
          return result;
      }
      return false;
    }
    public static bool SetAnnotations(ObjRef obj, bool addAnnotations)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 134217729);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("SetAnnotations", addAnnotations);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// The only getter whose fallback is not false, Empty, Unset, -1 or null.
    /// </summary>
    public static int GetAnnotationTypes(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 268435456);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetInt("AnnotationTypes", out int result))
          return result;
      }
      // The fallback is 1 + 2 + 4 + 8 = 15, the lowest four bits all set, so a missing key reads
      // as all four bits on rather than as "none".
      return 1 + 2 + 4 + 8;
    }
    public static bool SetAnnotationTypes(ObjRef obj, int types)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 268435457);
        e.Set("sn", obj.RuntimeSerialNumber);
        // types is sent unchanged; it is not masked against the four bits used by the fallback in
        // GetAnnotationTypes.
        e.Set("SetAnnotationTypes", types);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }
    /// <summary>
    /// UpdateLayout and UpdateLabels each send their flag under a key equal to the method name,
    /// with modes one apart (524288 and 524289). Both report only the callback's return value.
    /// </summary>
    public static bool UpdateLayout(ObjRef obj, bool update)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 524288);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("UpdateLayout", update);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }

    public static bool UpdateLabels(ObjRef obj, bool update)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 524289);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("UpdateLabels", update);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }
    /// <summary>
    /// Returns null, not an empty array, when "GetDrawingCorners" is absent; the array length is
    /// not checked here, so callers must null-check and check the count before indexing.
    /// </summary>
    public static Point3d[] GetDrawingCorners(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 1048576);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetPoints("GetDrawingCorners", out Point3d[] points))
          return points;
      }
      return null;
    }
    /// <summary>
    /// Same as GetDrawingCorners with mode 1048577 and key "GetSectionCorners"; it returns null on
    /// absence.
    /// </summary>
    public static Point3d[] GetSectionCorners(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 1048577);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetPoints("GetSectionCorners", out Point3d[] points))
          return points;
      }
      return null;
    }

    /// <summary>
    /// Despite the Is prefix this returns a Guid, read from "IsDrawingBlock", and Guid.Empty when
    /// the key is absent.
    /// </summary>
    public static Guid IsDrawingBlock(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 2097152);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetGuid("IsDrawingBlock", out Guid rslt))
          return rslt;
      }
      return System.Guid.Empty;
    }

    /// <summary>
    /// Returns the int stored under "AddSection", or -1 when none comes back; as in the getters,
    /// the callback's own return value is ignored.
    /// </summary>
    public static int AddSection(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 4194304);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetInt("AddSection", out int rslt))
          return rslt;
      }
      return -1;
    }

    public static bool IsCommonLayout(ObjRef obj)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 8388608);
        e.Set("sn", obj.RuntimeSerialNumber);
        HostUtils.ExecuteNamedCallback("SectionTools", e);
        if (e.TryGetBool("IsCommonLayout", out bool result))
          return result;
      }
      return false;
    }
    /// <summary>
    /// Writes "SetCommonLayout", while IsCommonLayout reads "IsCommonLayout"; the modes are 8388609
    /// and 8388608.
    /// </summary>
    public static bool SetCommonLayout(ObjRef obj, bool isCommon)
    {
      using (var e = new NamedParametersEventArgs())
      {
        e.Set("mode", 8388609);
        e.Set("sn", obj.RuntimeSerialNumber);
        e.Set("SetCommonLayout", isCommon);
        if (HostUtils.ExecuteNamedCallback("SectionTools", e))
        {
          return true;
        }
      }
      return false;
    }
  }
}
