// Stand-in for the host's tags on the objects of a clipping drawing: the role of an object and the input it comes from,
// kept in its user strings.
using System;
using Rhino.DocObjects;

namespace Rhino.Geometry
{
  public static class ClippingDrawingTags
  {
    const string RoleKey = ".ClippingDrawing.Role";
    const string SourceKey = ".ClippingDrawing.Source";

    /// <summary>Writes the role and the input (its object id and index) onto the attributes.</summary>
    public static bool Stamp(ObjectAttributes attributes, ClippingDrawingInputs inputs, int inputIndex, string role)
    {
      if (attributes == null) return false;
      if (role != null) attributes.SetUserString(RoleKey, role);
      var record = inputs?.RecordAt(inputIndex);
      if (record != null) attributes.SetUserString(SourceKey, record.ObjectId.ToString("D") + "|" + inputIndex);
      return true;
    }

    /// <summary>The role stamped on the attributes; null when there is none.</summary>
    public static string GetRole(ObjectAttributes attributes)
    {
      var role = attributes?.GetUserString(RoleKey);
      return string.IsNullOrEmpty(role) ? null : role;
    }

    /// <summary>The index of the input stamped on the attributes, when these inputs hold it (the same object at that index); else -1.</summary>
    public static int FindInput(ClippingDrawingInputs inputs, ObjectAttributes attributes)
    {
      var source = attributes?.GetUserString(SourceKey);
      if (string.IsNullOrEmpty(source)) return -1;
      var parts = source.Split('|');
      if (parts.Length != 2 || !Guid.TryParse(parts[0], out var id) || !int.TryParse(parts[1], out int index)) return -1;
      var record = inputs?.RecordAt(index);
      return record != null && record.ObjectId == id ? index : -1;
    }
  }
}
