/*
 * Selects objects that carry a user string whose key matches a typed pattern. RunCommand stores
 * the key in Key and then runs the base selection, which calls SelFilter for each object.
 * SelFilter turns Key into a case-insensitive regex in which * and ? are wildcards, while ~* and
 * ~? stand for a literal star and question mark.
 */
using System.Linq;
using System.Text.RegularExpressions;
namespace Commands.Commands
{
  /// <summary>
  /// SelKey command
  /// </summary>
  public class SelKey : Rhino.Commands.SelCommand
  {
    private static SelKey g_instance;

    /// <summary>
    /// Initializes a new instance of the SelKey command.
    /// </summary>
    public SelKey()
    {
      g_instance = this;
    }

    ///<summary>The only instance of the SelKey command.</summary>
    public static SelKey Instance => g_instance;

    string Key { get; set; }

    ///<returns>The command name as it appears on the Rhino command line.</returns>
    public override string EnglishName => Rhino.UI.LOC.COMMANDNAME("SelKey");

    protected override Rhino.Commands.Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      Key = null;
      var go = new Rhino.Input.Custom.GetString();
      go.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Enter text key", 1313));
      go.Get();
      if (go.CommandResult() != Rhino.Commands.Result.Success)
        return go.CommandResult();

      Key = go.StringResult();
      // An empty entry cancels, so SelFilter never sees a null or empty Key.
      if (string.IsNullOrEmpty(Key))
        return Rhino.Commands.Result.Cancel;
      return base.RunCommand(doc, mode);
    }

    protected override bool SelFilter(Rhino.DocObjects.RhinoObject rhObj)
    {
      if (rhObj == null)
        return false;

      string regex_pattern;
      // For example, "Mat*" becomes ^Mat.*$, which matches "Material". Private-use characters
      // carry the ~-escaped literals through Regex.Escape and then become \* and \?; any other ~
      // is dropped. The exact keys "~?" and "~*" give unanchored patterns that match any key
      // containing that character.
      if (Key.Contains("*") || Key.Contains("?") || Key.Contains("~"))
      {
        regex_pattern = Key switch
        {
          "~?" => ".*\\?.*",
          "~*" => ".*\\*.*",
          _ => "^" + Regex.Escape(Key.Replace("~?", "\uE001")
                 .Replace("~*", "\uE002")
                 .Replace("~", ""))
                 .Replace("\\*", ".*")
                 .Replace("\\?", ".")
                 .Replace("\uE001", "\\?")
                 .Replace("\uE002", "\\*") + "$",
        };
      }
      else
        regex_pattern = "^" + Regex.Escape(Key) + "$";

      string[] keys = rhObj.Attributes.GetUserStrings().AllKeys;
      return keys.Any(key => Regex.IsMatch(key, regex_pattern, RegexOptions.IgnoreCase));
    }
  }
}
