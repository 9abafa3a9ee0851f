/*
 * Prompts for a text value and stores it, with a pattern built from it, before handing control to
 * the base selection command. AttributesMatch uses both stored values, so RunCommand must set them
 * before calling the base run. An object matches when any of its user-string values equals the
 * entered text, ignoring case. When HasWildcard flags the text, a case-insensitive regex match is
 * used instead. Values flagged by IsFormula are first evaluated for the object with
 * RhinoApp.ParseTextField.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using System;
using System.Text.RegularExpressions;

namespace Commands.TestCommands
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestSelValue : TestSelBase
  {
    string m_regex_pattern;

    // public access to instance
    static TestSelValue m_instance;

    string Value { get; set; }

    public TestSelValue()
    { m_instance = this; }

    ///<summary>The only instance of the TestSelValue command.</summary>
    public static TestSelValue Instance { get { return m_instance; } }

    public override string EnglishName => "TestSelValue";


    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      LoadSubObjectToggle();

      // A cancelled or failed prompt returns here, before the toggle is saved and before Value or
      // the pattern change.
      var rc = PromptForString("Enter text value", out string value);
      if (rc != Result.Success)
        return rc;

      SaveSubObjectToggle();

      // A null reply becomes empty, so the equality and regex checks below never receive null.
      Value = value ?? string.Empty;
      m_regex_pattern = BuildRegexPattern(Value);

      return base.RunCommand(doc, mode);
    }


    protected override bool AttributesMatch(RhinoObject contextObj, ObjectAttributes attributes, RhinoObject topParent)
    {
      var wildcard = HasWildcard(Value);
      // Returns true on the first user string that matches. An object with no user strings falls
      // through to false.
      foreach (var key in attributes.GetUserStrings().AllKeys)
      {
        var original_value = attributes.GetUserString(key);
        // Keys without a value are skipped rather than compared.
        if (original_value == null)
          continue;

        var check_value = IsFormula(original_value)
          ? RhinoApp.ParseTextField(original_value, contextObj, topParent) 
          : original_value;

        if (wildcard)
        {
          if (Regex.IsMatch(check_value, m_regex_pattern, RegexOptions.IgnoreCase))
            return true;
        }
        else
        {
          if (string.Equals(check_value, Value, StringComparison.OrdinalIgnoreCase))
            return true;
        }
      }
      return false;
    }

  }
}
