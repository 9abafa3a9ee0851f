// Stand-in for the host's public text field functions: formulas are evaluated line by line.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime
{
  public static class TextFields
  {
    /// <summary>A block attribute a block definition's text asks for: its key, the prompt and the value it starts with.</summary>
    public class InstanceAttributeField
    {
      internal InstanceAttributeField(string key, string prompt, string defaultValue) { Key = key; Prompt = prompt; DefaultValue = defaultValue; }
      public string Key { get; }
      public string Prompt { get; }
      public string DefaultValue { get; }
    }

    static readonly System.Text.RegularExpressions.Regex s_block_attribute = new System.Text.RegularExpressions.Regex(
      "%<\\s*BlockAttributeText\\(\\s*\"((?:[^\"\\\\]|\\\\.)*)\"(?:\\s*,\\s*\"((?:[^\"\\\\]|\\\\.)*)\")?(?:\\s*,\\s*\"((?:[^\"\\\\]|\\\\.)*)\")?\\s*\\)\\s*>%");

    /// <summary>
    /// The BlockAttributeText("key", "prompt", "default") fields in the texts of the block
    /// definition, in object order and, within a text, in the order they stand (a key may repeat).
    /// </summary>
    public static InstanceAttributeField[] GetInstanceAttributeFields(DocObjects.InstanceDefinition instanceDefinition)
    {
      var fields = new List<InstanceAttributeField>();
      if (instanceDefinition == null) return fields.ToArray();
      foreach (var obj in instanceDefinition.GetObjects())
      {
        if (!(obj?.Geometry is Geometry.AnnotationBase annotation)) continue;
        foreach (System.Text.RegularExpressions.Match m in s_block_attribute.Matches(annotation.PlainTextWithFields ?? string.Empty))
          fields.Add(new InstanceAttributeField(Unescape(m.Groups[1].Value), Unescape(m.Groups[2].Value), Unescape(m.Groups[3].Value)));
      }
      return fields.ToArray();
    }

    static string Unescape(string s) { return System.Text.RegularExpressions.Regex.Replace(s ?? string.Empty, "\\\\(.)", "$1"); }

    /// <summary>The formula with its text fields evaluated.</summary>
    public static bool TryFormat(string formula, RhinoDoc doc, out string result)
    {
      result = null;
      if (!TryParse(formula, doc, out var lines)) return false;
      result = string.Join(Environment.NewLine, lines);
      return true;
    }
    /// <summary>The formula with its text fields evaluated for an object, which may stand inside blocks: the innermost block instance is the context of the block's fields.</summary>
    public static bool TryFormat(string formula, RhinoDoc doc, DocObjects.RhinoObject obj, DocObjects.RhinoObject topParentObject, DocObjects.InstanceObject immediateParentObject, out string result)
    {
      result = formula == null ? null : RhinoApp.ParseTextField(formula, obj, topParentObject, immediateParentObject);
      return result != null;
    }
    /// <summary>Evaluates the text fields of each line of the formula (document-level fields only).</summary>
    public static bool TryParse(string formula, RhinoDoc doc, out List<string> results)
    {
      results = null;
      if (formula == null) return false;
      results = formula.Replace("\r\n", "\n").Split('\n').Select(line => Rhino.TextFieldEvaluator.Evaluate(line, null, null)).ToList();
      return true;
    }
  }
}
