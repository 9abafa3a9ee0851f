/*
 * Selects objects that have any user string whose value matches a typed pattern, whatever its key.
 * RunCommand stores Value and runs the base selection, which calls SelFilter per object. SelFilter
 * copies the object's user strings into a dictionary through
 * NameValueCollectionHelper.ToDictionary, evaluates formula values, and returns true at the first
 * match.
 */
using System.Linq;
using System.Text.RegularExpressions;
namespace Commands.Commands
{
  /// <summary>
  /// SelValue command
  /// </summary>
  public class SelValue : Rhino.Commands.SelCommand
  {
    private static SelValue g_instance;

    public SelValue()
    {
      g_instance = this;
    }
    public static SelValue Instance => g_instance;

    string Value { get; set; }
    ///<returns>The command name as it appears on the Rhino command line.</returns>
    public override string EnglishName => "SelValue";

    protected override Rhino.Commands.Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      Value = null;
      var go = new Rhino.Input.Custom.GetString();
      go.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Enter text value", 1356));
      go.Get();
      if (go.CommandResult() != Rhino.Commands.Result.Success)
        return go.CommandResult();

      Value = go.StringResult();
      // Empty input becomes an empty string so SelFilter can call Contains on it; only objects
      // with an empty-valued user string then match.
      if (string.IsNullOrEmpty(Value))
        Value = string.Empty;

      return base.RunCommand(doc, mode);
    }

    /// <summary>
    /// A formula is a string that starts with %&lt; and ends with &gt;%; null is never treated as
    /// one.
    /// </summary>
    bool IsFormula(string str) => str == null ? false : str.StartsWith("%<") && str.EndsWith(">%");

    protected override bool SelFilter(Rhino.DocObjects.RhinoObject rhObj)
    {
      if (rhObj == null)
        return false;

      var myDict = rhObj.Attributes.GetUserStrings().ToDictionary();
      string regex_pattern;
      bool useRegex = Value.Contains("*") || Value.Contains("?") || Value.Contains("~");
      // Uses the same wildcard translation as SelKey. For example, "10?" becomes ^10.$, which
      // matches "105" but not "1050".
      regex_pattern = useRegex ? Value switch
      {
        "~?" => ".*\\?.*",
        "~*" => ".*\\*.*",
        _ => "^" + Regex.Escape(Value.Replace("~?", "\uE001")
                         .Replace("~*", "\uE002")
                         .Replace("~", ""))
                         .Replace("\\*", ".*")
                         .Replace("\\?", ".")
                         .Replace("\uE001", "\\?")
                         .Replace("\uE002", "\\*") + "$"
      } : "^" + Regex.Escape(Value) + "$";

      foreach (var kv in myDict)
      {
        string parsed_value = kv.Value;
        if (IsFormula(kv.Value))
          parsed_value = Rhino.RhinoApp.ParseTextField(kv.Value, rhObj, null);

        if (useRegex)
        {
          if (!Regex.IsMatch(parsed_value, regex_pattern, RegexOptions.IgnoreCase))
            continue;

          return true;
        }
        else
        {
          if (!string.Equals(parsed_value, Value, System.StringComparison.OrdinalIgnoreCase))
            continue;
          return true;
        }
      }

      return false;
    }

  }

  public static class NameValueCollectionHelper
  {
    /// <summary>
    /// Builds a dictionary over every key in the collection; the collection's indexer returns
    /// multiple values for one key joined by commas.
    /// </summary>
    public static System.Collections.Generic.Dictionary<string, string> ToDictionary(this System.Collections.Specialized.NameValueCollection nvc) =>
        nvc.AllKeys.ToDictionary(k => k, k => nvc[k]);
  }
}
