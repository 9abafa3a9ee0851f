// Stand-in for the host's marker of a view-model property shown as a command-line list of an enum's values.
namespace Rhino.UI
{
  [System.AttributeUsage(System.AttributeTargets.Property)]
  public class RhinoEnumAttribute : RhinoCommandLineAttribute
  {
    public RhinoEnumAttribute(int order, System.Type enumType) : base(order) { EnumType = enumType; }
    public System.Type EnumType { get; }
    /// <summary>The property with the values offered (all of the enum's when unset).</summary>
    public string ChoicesProperty { get; set; }
    /// <summary>The property with the names shown for the offered values.</summary>
    public string ChoicesNamesProperty { get; set; }
    /// <summary>The host's spelling of ChoicesNamesProperty.</summary>
    public string ChoicesNamesPropety { get => ChoicesNamesProperty; set => ChoicesNamesProperty = value; }
  }
}
