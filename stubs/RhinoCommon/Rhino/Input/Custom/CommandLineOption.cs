// Stand-in for one option of a command-line prompt.
namespace Rhino.Input.Custom
{
  public class CommandLineOption
  {
    internal CommandLineOption(int index, string englishName, string localName) { Index = index; EnglishName = englishName; LocalName = localName ?? englishName; CurrentListOptionIndex = -1; }
    public int Index { get; }
    public string EnglishName { get; }
    public string LocalName { get; }
    public int CurrentListOptionIndex { get; internal set; }
    public string StringOptionValue { get; internal set; }
    public double NumberOptionValue { get; internal set; } = RhinoMath.UnsetValue;
    public double CurrentNumericValue => NumberOptionValue;
    /// <summary>The kind of option, from what it was added with.</summary>
    public CommandLineOptionType OptionType => Toggle != null ? CommandLineOptionType.Toggle : Double != null ? CommandLineOptionType.Number : Integer != null ? CommandLineOptionType.Integer
      : Color != null ? CommandLineOptionType.Color : ListValues != null ? CommandLineOptionType.List : IsStringOption ? CommandLineOptionType.String : CommandLineOptionType.Simple;
    /// <summary>The toggle's value for a toggle option, else null.</summary>
    public bool? CurrentToggleValue => Toggle?.CurrentValue;
    internal OptionToggle Toggle;
    internal OptionDouble Double;
    internal OptionInteger Integer;
    internal OptionColor Color;
    internal string[] ListValues;
    internal bool IsStringOption;
    internal OptionString StringValue;
    internal string Value;
    public override string ToString() { return EnglishName; }
  }
}
