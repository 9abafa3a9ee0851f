// Stand-in for the host's text field evaluator: %<Function("arg", ...)>% with the object functions
// UserText, ObjectName and ObjectLayer; an unknown function gives "####".
using System;
using System.Linq;
using System.Text.RegularExpressions;

namespace Rhino
{
  internal static class TextFieldEvaluator
  {
    static readonly Regex Field = new Regex("%<\\s*([A-Za-z]+)\\s*\\(([^)]*)\\)\\s*>%");

    public static string Evaluate(string formula, DocObjects.RhinoObject obj, DocObjects.RhinoObject topParent)
    {
      if (formula == null) return null;
      return Field.Replace(formula, m =>
      {
        var args = m.Groups[2].Value.Split(',').Select(a => a.Trim().Trim('"')).Where(a => a.Length > 0).ToArray();
        var target = obj;
        if (args.Length > 0 && Guid.TryParse(args[0], out Guid id))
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
          default:
            return "####";
        }
      });
    }
  }
}
