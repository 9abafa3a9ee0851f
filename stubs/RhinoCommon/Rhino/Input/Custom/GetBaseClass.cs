// Stand-in for the host's getter base: prompts on the console and reads the next typed item.
// An item that names an option picks it ("Name" or "Name=Value"); Enter takes the default, or
// answers Nothing where that is accepted, else cancels; the end of input cancels.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Rhino.Geometry;

namespace Rhino.Input.Custom
{
  public abstract class GetBaseClass : IDisposable
  {
    readonly List<CommandLineOption> m_options = new List<CommandLineOption>();
    string m_prompt = string.Empty;
    string m_prompt_default;
    protected bool m_accept_nothing, m_accept_number, m_accept_zero = true, m_accept_string, m_accept_undo, m_accept_point, m_accept_color, m_enter_when_done;
    GetResult m_result = GetResult.NoResult;
    CommandLineOption m_option;
    double m_number = RhinoMath.UnsetValue;
    string m_string;
    internal Point3d m_point = Point3d.Unset;
    double? m_default_number;
    string m_default_string;

    protected GetBaseClass() { }

    public void SetCommandPrompt(string prompt) { m_prompt = prompt ?? string.Empty; }
    public void SetCommandPromptDefault(string defaultValue) { m_prompt_default = defaultValue; }
    public void AcceptNothing(bool enable) { m_accept_nothing = enable; }
    public void AcceptNumber(bool enable, bool acceptZero) { m_accept_number = enable; m_accept_zero = acceptZero; }
    public void AcceptString(bool enable) { m_accept_string = enable; }
    public void AcceptUndo(bool enable) { m_accept_undo = enable; }
    public void AcceptPoint(bool enable) { m_accept_point = enable; }
    public void AcceptColor(bool enable) { m_accept_color = enable; }
    public void AcceptEnterWhenDone(bool enable) { m_enter_when_done = enable; }
    /// <summary>
    /// AcceptCustomMessage does nothing in this stub; in RhinoCommon it decides whether a posted
    /// custom message may end the get, while here any GetResult posted through PostCustomMessage
    /// ends the next prompt either way.
    /// </summary>
    public void AcceptCustomMessage(bool enable) { }
    /// <summary>
    /// Ignored in this stub; in RhinoCommon it lets transparent commands run while the get waits.
    /// </summary>
    public void EnableTransparentCommands(bool enable) { }
    /// <summary>A prompt with a wait duration gives Timeout when nothing is typed for it within that time.</summary>
    public void SetWaitDuration(int milliseconds) { m_wait_duration = milliseconds; }
    int m_wait_duration;
    public void SetDefaultNumber(double defaultNumber) { m_default_number = defaultNumber; }
    public void SetDefaultInteger(int defaultValue) { m_default_number = defaultValue; }
    public void SetDefaultString(string defaultValue) { m_default_string = defaultValue; }
    /// <summary>
    /// The color is dropped in this stub, so Enter never yields a default color; RhinoCommon keeps
    /// it as the prompt's default.
    /// </summary>
    public void SetDefaultColor(System.Drawing.Color defaultColor) { }
    public void ClearDefault() { m_default_number = null; m_default_string = null; }
    /// <summary>
    /// Ignored in this stub; RhinoCommon shows the option's value as varying.
    /// </summary>
    public void SetOptionVaries(int optionIndex, bool varies) { }
    /// <summary>
    /// Ignored in this stub; RhinoCommon uses it to skip the view redraw when the get ends.
    /// </summary>
    public void EnableNoRedrawOnExit(bool enable) { }

    // ---- options
    CommandLineOption NewOption(string englishName, string localName)
    {
      var o = new CommandLineOption(m_options.Count + 1, englishName, localName);
      m_options.Add(o);
      return o;
    }
    public int AddOption(string englishOption) { return NewOption(englishOption, null).Index; }
    public int AddOption(string englishOption, string englishOptionValue) { var o = NewOption(englishOption, null); o.Value = englishOptionValue; return o.Index; }
    /// <summary>
    /// The hiddenOption flag is ignored, so the option still shows in the prompt text; RhinoCommon
    /// leaves a hidden option off the command line.
    /// </summary>
    public int AddOption(string englishOption, string englishOptionValue, bool hiddenOption) { return AddOption(englishOption, englishOptionValue); }
    public int AddOption(UI.LocalizeStringPair optionName) { return NewOption(optionName.English, optionName.Local).Index; }
    public int AddOption(UI.LocalizeStringPair optionName, UI.LocalizeStringPair optionValue) { var o = NewOption(optionName.English, optionName.Local); o.Value = optionValue.English; return o.Index; }
    public int AddOptionToggle(string englishName, ref OptionToggle toggleValue) { var o = NewOption(englishName, null); o.Toggle = toggleValue; return o.Index; }
    public int AddOptionToggle(UI.LocalizeStringPair optionName, ref OptionToggle toggleValue) { var o = NewOption(optionName.English, optionName.Local); o.Toggle = toggleValue; return o.Index; }
    public int AddOptionDouble(string englishName, ref OptionDouble numberValue) { var o = NewOption(englishName, null); o.Double = numberValue; return o.Index; }
    /// <summary>
    /// The prompt argument is dropped here and in the other option overloads that take one. When
    /// such an option is picked without a value, this stub asks with the option's name and current
    /// value, unlike RhinoCommon, which shows the given prompt.
    /// </summary>
    public int AddOptionDouble(string englishName, ref OptionDouble numberValue, string prompt) { return AddOptionDouble(englishName, ref numberValue); }
    public int AddOptionDouble(UI.LocalizeStringPair optionName, ref OptionDouble numberValue) { var o = NewOption(optionName.English, optionName.Local); o.Double = numberValue; return o.Index; }
    public int AddOptionDouble(UI.LocalizeStringPair optionName, ref OptionDouble numberValue, string prompt) { return AddOptionDouble(optionName, ref numberValue); }
    public int AddOptionInteger(string englishName, ref OptionInteger intValue) { var o = NewOption(englishName, null); o.Integer = intValue; return o.Index; }
    public int AddOptionInteger(string englishName, ref OptionInteger intValue, string prompt) { return AddOptionInteger(englishName, ref intValue); }
    public int AddOptionInteger(UI.LocalizeStringPair optionName, ref OptionInteger intValue) { var o = NewOption(optionName.English, optionName.Local); o.Integer = intValue; return o.Index; }
    public int AddOptionColor(string englishName, ref OptionColor colorValue) { var o = NewOption(englishName, null); o.Color = colorValue; return o.Index; }
    public int AddOptionColor(string englishName, ref OptionColor colorValue, string prompt) { return AddOptionColor(englishName, ref colorValue); }
    public int AddOptionList(string englishOptionName, IEnumerable<string> listValues, int listCurrentIndex)
    {
      var o = NewOption(englishOptionName, null);
      o.ListValues = listValues.ToArray();
      o.CurrentListOptionIndex = listCurrentIndex;
      return o.Index;
    }
    public int AddOptionList(UI.LocalizeStringPair optionName, IEnumerable<UI.LocalizeStringPair> listValues, int listCurrentIndex)
    {
      var o = NewOption(optionName.English, optionName.Local);
      o.ListValues = listValues.Select(v => v.English).ToArray();
      o.CurrentListOptionIndex = listCurrentIndex;
      return o.Index;
    }
    public int AddOptionEnumList<T>(string englishOptionName, T defaultValue) where T : struct, IConvertible
    {
      var names = Enum.GetNames(typeof(T));
      return AddOptionList(englishOptionName, names, Array.IndexOf(names, defaultValue.ToString()));
    }
    public int AddOptionEnumList<T>(string englishOptionName, T defaultValue, T[] include) where T : struct, IConvertible
    {
      var names = include.Select(v => v.ToString()).ToArray();
      return AddOptionList(englishOptionName, names, Array.IndexOf(names, defaultValue.ToString()));
    }
    public T GetSelectedEnumValue<T>() where T : struct, IConvertible
    {
      var o = m_option;
      if (o?.ListValues == null || o.CurrentListOptionIndex < 0) throw new InvalidOperationException("No list option was picked.");
      return (T)Enum.Parse(typeof(T), o.ListValues[o.CurrentListOptionIndex]);
    }
    public int AddOptionString(string englishName, ref string value) { var o = NewOption(englishName, null); o.IsStringOption = true; o.Value = value; o.StringOptionValue = value; return o.Index; }
    public int AddOptionString(string englishName, ref OptionString stringValue, string prompt) { var o = NewOption(englishName, null); o.IsStringOption = true; o.StringValue = stringValue; o.Value = o.StringOptionValue = stringValue?.CurrentValue; return o.Index; }
    public int AddOptionString(UI.LocalizeStringPair optionName, ref OptionString stringValue, string prompt) { var o = NewOption(optionName.English, optionName.Local); o.IsStringOption = true; o.StringValue = stringValue; o.Value = o.StringOptionValue = stringValue?.CurrentValue; return o.Index; }
    public void ClearCommandOptions() { m_options.Clear(); }

    // ---- results
    public GetResult Result() { return m_result; }
    public Commands.Result CommandResult()
    {
      switch (m_result)
      {
        case GetResult.Cancel: case GetResult.NoResult: return Commands.Result.Cancel;
        case GetResult.Nothing: return Commands.Result.Nothing;
        case GetResult.ExitRhino: return Commands.Result.ExitRhino;
        default: return Commands.Result.Success;
      }
    }
    public CommandLineOption Option() { return m_option; }
    public int OptionIndex() { return m_option?.Index ?? -1; }
    public double Number() { return m_number; }
    public string StringResult() { return m_string; }
    public bool GotDefault() { return m_got_default; }
    bool m_got_default;

    /// <summary>
    /// Dispose does nothing in this stub; the RhinoCommon getter releases its native object here.
    /// </summary>
    public virtual void Dispose() { }

    // ---- reading
    string PromptText()
    {
      var s = m_prompt;
      if (!string.IsNullOrEmpty(m_prompt_default)) s += " <" + m_prompt_default + ">";
      else if (m_default_number.HasValue) s += " <" + m_default_number.Value.ToString(CultureInfo.InvariantCulture) + ">";
      else if (!string.IsNullOrEmpty(m_default_string)) s += " <" + m_default_string + ">";
      if (m_options.Count > 0)
        s += " ( " + string.Join(" ", m_options.Select(OptionText)) + " )";
      return s;
    }
    static string OptionText(CommandLineOption o)
    {
      if (o.Toggle != null) return o.EnglishName + "=" + o.Toggle.Text;
      if (o.Double != null) return o.EnglishName + "=" + o.Double.CurrentValue.ToString(CultureInfo.InvariantCulture);
      if (o.Integer != null) return o.EnglishName + "=" + o.Integer.CurrentValue.ToString(CultureInfo.InvariantCulture);
      if (o.ListValues != null && o.CurrentListOptionIndex >= 0 && o.CurrentListOptionIndex < o.ListValues.Length) return o.EnglishName + "=" + o.ListValues[o.CurrentListOptionIndex];
      if (o.Value != null) return o.EnglishName + "=" + o.Value;
      return o.EnglishName;
    }

    CommandLineOption FindOption(string name)
    {
      name = name.TrimStart('_', '-');
      var exact = m_options.FirstOrDefault(o => string.Equals(o.EnglishName, name, StringComparison.OrdinalIgnoreCase) || string.Equals(o.LocalName, name, StringComparison.OrdinalIgnoreCase));
      if (exact != null) return exact;
      var prefixed = m_options.Where(o => o.EnglishName.StartsWith(name, StringComparison.OrdinalIgnoreCase)).ToList();
      return prefixed.Count == 1 ? prefixed[0] : null;
    }

    /// <summary>Sets an option from its typed value; false when the value does not fit.</summary>
    static bool SetOptionValue(CommandLineOption o, string value)
    {
      var c = CultureInfo.InvariantCulture;
      if (o.Toggle != null)
      {
        if (value == null) { o.Toggle.CurrentValue = !o.Toggle.CurrentValue; return true; }
        if (string.Equals(value, o.Toggle.OnValue, StringComparison.OrdinalIgnoreCase) || value.Equals("true", StringComparison.OrdinalIgnoreCase) || value == "1") { o.Toggle.CurrentValue = true; return true; }
        if (string.Equals(value, o.Toggle.OffValue, StringComparison.OrdinalIgnoreCase) || value.Equals("false", StringComparison.OrdinalIgnoreCase) || value == "0") { o.Toggle.CurrentValue = false; return true; }
        return false;
      }
      if (o.Double != null)
      {
        if (value == null || !double.TryParse(value, NumberStyles.Float, c, out double d) || !o.Double.Accepts(d)) return false;
        o.Double.CurrentValue = d; o.NumberOptionValue = d; return true;
      }
      if (o.Integer != null)
      {
        if (value == null || !int.TryParse(value, NumberStyles.Integer, c, out int i) || !o.Integer.Accepts(i)) return false;
        o.Integer.CurrentValue = i; o.NumberOptionValue = i; return true;
      }
      if (o.ListValues != null)
      {
        if (value == null) return false;
        int idx = Array.FindIndex(o.ListValues, v => string.Equals(v, value, StringComparison.OrdinalIgnoreCase));
        if (idx < 0) { var pre = o.ListValues.Select((v, k) => new { v, k }).Where(x => x.v.StartsWith(value, StringComparison.OrdinalIgnoreCase)).ToList(); if (pre.Count == 1) idx = pre[0].k; }
        if (idx < 0 && int.TryParse(value, out int n) && n >= 0 && n < o.ListValues.Length) idx = n;
        if (idx < 0) return false;
        o.CurrentListOptionIndex = idx; return true;
      }
      if (o.Color != null)
      {
        if (value == null) return false;
        var parts = value.Split(',');
        if (parts.Length == 3 && parts.All(p => int.TryParse(p, out _)))
        { o.Color.CurrentValue = System.Drawing.Color.FromArgb(int.Parse(parts[0]), int.Parse(parts[1]), int.Parse(parts[2])); return true; }
        var named = System.Drawing.Color.FromName(value);
        if (!named.IsKnownColor) return false;
        o.Color.CurrentValue = named; return true;
      }
      if (o.IsStringOption)
      {
        if (value == null) return false;
        o.StringOptionValue = value; if (o.StringValue != null) o.StringValue.CurrentValue = value; return true;
      }
      return true;
    }

    internal static bool TryParseNumber(string item, out double value)
    {
      return double.TryParse(item, NumberStyles.Float, CultureInfo.InvariantCulture, out value);
    }

    /// <summary>
    /// Prompts, then reads items until one answers the prompt. parse answers the getter's own kind
    /// of item (a point, an object...), returning NoResult when the item is not of that kind.
    /// </summary>
    internal GetResult Read(Func<string, GetResult> parse)
    {
      m_option = null; m_string = null; m_got_default = false;
      for (; ; )
      {
        RhinoApp.WriteLine(PromptText());
        // A result a window posted (its OK or Cancel button) answers the prompt.
        if (s_posted.HasValue) { var posted = s_posted.Value; s_posted = null; return m_result = posted; }
        // Nothing typed ahead for a timed prompt: the windows handle their messages meanwhile.
        if (m_wait_duration > 0 && !RhinoApp.HasItems) { RhinoApp.Wait(m_wait_duration); return m_result = GetResult.Timeout; }
        var item = RhinoApp.ReadItem();
        if (item == null) return m_result = GetResult.Cancel;
        if (item.Length == 0)
        {
          if (m_default_number.HasValue && m_accept_number_default) { m_number = m_default_number.Value; m_got_default = true; return m_result = GetResult.Number; }
          if (m_default_string != null && m_accept_string_default) { m_string = m_default_string; m_got_default = true; return m_result = GetResult.String; }
          if (m_accept_nothing || m_enter_when_done) return m_result = GetResult.Nothing;
          return m_result = GetResult.Cancel;
        }
        if (string.Equals(item, "_Cancel", StringComparison.OrdinalIgnoreCase) || string.Equals(item, "Esc", StringComparison.OrdinalIgnoreCase))
          return m_result = GetResult.Cancel;
        if (m_accept_undo && string.Equals(item.TrimStart('_'), "Undo", StringComparison.OrdinalIgnoreCase))
          return m_result = GetResult.Undo;

        // an option, "Name" or "Name=Value"
        string name = item, value = null;
        int eq = item.IndexOf('=');
        if (eq > 0) { name = item.Substring(0, eq); value = item.Substring(eq + 1); }
        var option = m_options.Count > 0 ? FindOption(name) : null;
        if (option != null)
        {
          bool needsValue = option.Double != null || option.Integer != null || (option.ListValues != null) || option.Color != null || option.IsStringOption;
          if (value == null && needsValue)
          {
            RhinoApp.WriteLine(option.EnglishName + " <" + OptionText(option) + ">");
            value = RhinoApp.ReadItem();
            if (value == null) return m_result = GetResult.Cancel;
            if (value.Length == 0) { m_option = option; return m_result = GetResult.Option; }
          }
          if (!SetOptionValue(option, value)) { RhinoApp.WriteLine("Invalid value for " + option.EnglishName + ": " + value); continue; }
          m_option = option;
          return m_result = GetResult.Option;
        }

        var own = parse(item);
        if (own != GetResult.NoResult) return m_result = own;
        if (m_accept_number && TryParseNumber(item, out double number) && (m_accept_zero || number != 0))
        {
          m_number = number; return m_result = GetResult.Number;
        }
        if (m_accept_point && Point3d.TryParse(item, out Point3d p)) { m_point = p; return m_result = GetResult.Point; }
        if (m_accept_string) { m_string = item; return m_result = GetResult.String; }
        RhinoApp.WriteLine("Unknown command option or value: " + item);
      }
    }
    internal bool m_accept_number_default = true;
    internal bool m_accept_string_default = true;
    internal void SetNumberResult(double value) { m_number = value; }
    internal void ForceResult(GetResult result) { m_result = result; }
    static GetResult? s_posted;
    /// <summary>Posts a result to the prompt that is waiting (or the next one): a window's buttons end a prompt this way.</summary>
    public static void PostCustomMessage(object messageData) { if (messageData is GetResult result) s_posted = result; }
    internal void SetStringResult(string value) { m_string = value; }
  }
}
