// Stand-in for the host's text field evaluator: %<Function("arg", ...)>% with the object functions
// UserText, ObjectName and ObjectLayer, and the measures Area, CurveLength and Volume; an unknown function gives "####".
using System;
using System.Linq;
using System.Text.RegularExpressions;

namespace Rhino
{
  /// <summary>
  /// Only these six functions are evaluated. Any other function the host knows, such as Date or
  /// FileName, gives "####" here instead of its value.
  /// </summary>
  internal static class TextFieldEvaluator
  {
    /// <summary>A measure of the object's geometry in the document's model precision; "####" when there is none.</summary>
    static string Measure(DocObjects.RhinoObject target, Func<Geometry.GeometryBase, double?> measure)
    {
      var value = target?.Geometry == null ? null : measure(target.Geometry);
      if (!value.HasValue) return "####";
      int precision = (target.Document ?? RhinoDoc.ActiveDoc)?.ModelDistanceDisplayPrecision ?? 3;
      return value.Value.ToString("F" + precision, System.Globalization.CultureInfo.InvariantCulture);
    }

    static readonly Regex Field = new Regex("%<\\s*([A-Za-z]+)\\s*\\(([^)]*)\\)\\s*>%");

    public static string Evaluate(string formula, DocObjects.RhinoObject obj, DocObjects.RhinoObject topParent)
    {
      if (formula == null) return null;
      return Field.Replace(formula, m =>
      {
        var args = m.Groups[2].Value.Split(',').Select(a => a.Trim().Trim('"')).Where(a => a.Length > 0).ToArray();
        var target = obj;
        // an object id may name a component after a colon ("id:type,index"): the whole object is measured
        if (args.Length > 0 && Guid.TryParse(args[0].Split(':')[0], out Guid id))
        {
          target = obj?.Document?.Objects.FindId(id) ?? RhinoDoc.ActiveDoc.Objects.FindId(id);
          args = args.Skip(1).ToArray();
        }
        switch (m.Groups[1].Value.ToLowerInvariant())
        {
          case "usertext":
            if (args.Length == 0) return "####";
            if (target == null) return RhinoDoc.ActiveDoc.Strings.GetValue(args[0]) ?? "####";
            return target.Attributes.GetUserString(args[0]) ?? target.Geometry?.GetUserString(args[0]) ?? (topParent?.Attributes.GetUserString(args[0])) ?? "";
          case "objectname":
            return target?.Attributes.Name ?? "";
          case "objectlayer":
            return target == null ? "" : target.Document?.Layers.FindIndex(target.Attributes.LayerIndex)?.FullPath ?? "";
          case "area":
            return Measure(target, g => g is Geometry.Curve c ? Geometry.AreaMassProperties.Compute(c)?.Area
              : g is Geometry.Hatch h ? Geometry.AreaMassProperties.Compute(h)?.Area
              : g is Geometry.Mesh m ? Geometry.AreaMassProperties.Compute(m)?.Area
              : g is Geometry.Brep b ? Geometry.AreaMassProperties.Compute(b)?.Area
              : g is Geometry.Surface srf ? Geometry.AreaMassProperties.Compute(srf)?.Area : (double?)null);
          case "curvelength":
            return Measure(target, g => (g as Geometry.Curve)?.GetLength());
          case "volume":
            return Measure(target, g => g is Geometry.Mesh m ? Geometry.VolumeMassProperties.Compute(m)?.Volume
              : g is Geometry.Brep b ? Geometry.VolumeMassProperties.Compute(b)?.Volume
              : g is Geometry.Surface srf ? Geometry.VolumeMassProperties.Compute(srf)?.Volume : (double?)null);
          default:
            return "####";
        }
      });
    }
  }
}
