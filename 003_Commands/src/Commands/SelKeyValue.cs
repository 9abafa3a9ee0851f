/*
 * Selects objects having a user string whose key and value both match typed patterns. RunCommand
 * reads Key and then Value with one GetString and runs the base selection, which calls SelFilter
 * on each object. SelFilter collects candidate keys and reads each one's value. A value wrapped in
 * %< and >% is first evaluated as a text field. The result is compared to Value by wildcard regex
 * or by exact case-insensitive equality.
 */
using System.Linq;
using System.Linq.Expressions;
using System.Text.RegularExpressions;
namespace Commands.Commands
{
  /// <summary>
  /// SelKeyValue command
  /// </summary>
  public class SelKeyValue : Rhino.Commands.SelCommand
  {
    private static SelKeyValue _instance;

    /// <summary>
    /// Initializes a new instance of the SelKeyValue command.
    /// </summary>
    public SelKeyValue()
    {
      // Rhino only creates one instance of each command class defined in a
      // plug-in, so it is safe to store a refence in a static property.
      _instance = this;
    }

    /// <summary>The only instance of the SelKeyValue command.</summary>
    public static SelKeyValue Instance => _instance;

    private string Key { get; set; }
    private string Value { get; set; }

    /// <returns>The command name as it appears on the Rhino command line.</returns>
    public override string EnglishName => Rhino.UI.LOC.COMMANDNAME("SelKeyValue");

    protected override Rhino.Commands.Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      // Key is reset before prompting, so a cancelled prompt leaves no key from an earlier run.
      Key = null;

      var getKey = new Rhino.Input.Custom.GetString();
      getKey.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Enter text key", 1324));
      getKey.Get();
      if (getKey.CommandResult() != Rhino.Commands.Result.Success)
        return getKey.CommandResult();

      Key = getKey.StringResult();
      if (string.IsNullOrEmpty(Key))
        return Rhino.Commands.Result.Cancel;

      Value = null;
      // The same GetString object is reused for the value, with a new prompt.
      getKey.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Enter text value", 1343));
      getKey.Get();
      if (getKey.CommandResult() != Rhino.Commands.Result.Success)
        return getKey.CommandResult();

      Value = getKey.StringResult();
      // An empty value is kept as an empty string rather than cancelling, so objects whose value
      // is empty can be selected.
      if (string.IsNullOrEmpty(Value))
        Value = string.Empty;

      return base.RunCommand(doc, mode);
    }

    protected override bool SelFilter(Rhino.DocObjects.RhinoObject rhObj)
    {
      // Converts wildcard syntax to an anchored regex: * becomes .*, ? becomes ., ~* and ~? become
      // literal characters, and any other ~ is removed. For example, "A?1" gives ^A.1$, which
      // matches "AB1". The exact inputs "~?" and "~*" match any text containing ? or *.
      string CreateRegexPattern(string pattern) => pattern switch
      {
        "~?" => ".*\\?.*",
        "~*" => ".*\\*.*",
        _ => "^" + Regex.Escape(pattern.Replace("~?", "\uE001")
                .Replace("~*", "\uE002")
                .Replace("~", ""))
                .Replace("\\*", ".*")
                .Replace("\\?", ".")
                .Replace("\uE001", "\\?")
                .Replace("\uE002", "\\*") + "$",
      };

      if (rhObj == null)
        return false;

      string key_pattern = CreateRegexPattern(Key);
      // A wildcard key is tested against every key on the object. A plain key is looked up
      // directly, and a null value below rejects it.
      var keys = Key.Contains("*") || Key.Contains("?") || Key.Contains("~")
        ? rhObj.Attributes.GetUserStrings().AllKeys
                  .Where(k => Regex.IsMatch(k, key_pattern, RegexOptions.IgnoreCase)).ToList()
        : new System.Collections.Generic.List<string> { Key };

      return keys.Any(k =>
      {
        string val = rhObj.Attributes.GetUserString(k);
        if (val == null)
          return false;

        // Text-field formulas are evaluated against the object, so the comparison sees the
        // computed text rather than the formula.
        string parsedVal = val.StartsWith("%<") && val.EndsWith(">%")
                     ? Rhino.RhinoApp.ParseTextField(val, rhObj, null)
                     : val;

        // The value pattern is rebuilt for each candidate key, and only when Value contains a
        // wildcard or tilde.
        if (Value.Contains("*") || Value.Contains("?") || Value.Contains("~"))
        {
          string value_pattern = CreateRegexPattern(Value);
          return Regex.IsMatch(parsedVal, value_pattern, RegexOptions.IgnoreCase);
        }
        else
          return string.Equals(parsedVal, Value, System.StringComparison.OrdinalIgnoreCase);

      });
    }

  }
}
