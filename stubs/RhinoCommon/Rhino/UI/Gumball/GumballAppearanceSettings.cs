// Stand-in for the host's gumball appearance settings.
namespace Rhino.UI.Gumball
{
  public class GumballAppearanceSettings
  {
    public bool RelocateEnabled { get; set; } = true;
    public bool MenuEnabled { get; set; } = true;
    public bool TranslateXEnabled { get; set; } = true;
    public bool TranslateYEnabled { get; set; } = true;
    public bool TranslateZEnabled { get; set; } = true;
    public bool TranslateXYEnabled { get; set; } = true;
    public bool TranslateYZEnabled { get; set; } = true;
    public bool TranslateZXEnabled { get; set; } = true;
    public bool RotateXEnabled { get; set; } = true;
    public bool RotateYEnabled { get; set; } = true;
    public bool RotateZEnabled { get; set; } = true;
    public bool ScaleXEnabled { get; set; } = true;
    public bool ScaleYEnabled { get; set; } = true;
    public bool ScaleZEnabled { get; set; } = true;
    public bool FreeTranslate { get; set; } = true;
    public int Radius { get; set; } = 50;
    public int ArrowHeadLength { get; set; } = 16;
    public int ArrowHeadWidth { get; set; } = 12;
  }
}
