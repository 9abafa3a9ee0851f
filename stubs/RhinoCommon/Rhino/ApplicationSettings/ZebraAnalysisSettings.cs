// Stand-in for the host's Zebra analysis settings, kept for the session.
namespace Rhino.ApplicationSettings
{
  public static class ZebraAnalysisSettings
  {
    public static bool ShowIsoCurves { get; set; }
    public static bool VerticalStripes { get; set; }
    public static System.Drawing.Color StripeColor { get; set; } = System.Drawing.Color.Black;
    public static int StripeThickness { get; set; } = 1;
    /// <summary>True when the zebra display draws from the effect settings below rather than the stripe settings.</summary>
    public static bool UseIsoDrawEffectSettings { get; set; } = true;

    static Rhino.Display.IsoDrawEffect s_effect = new Rhino.Display.IsoDrawEffect();
    /// <summary>A copy of the current effect settings; change it and hand it back with SetIsoDrawEffect.</summary>
    public static Rhino.Display.IsoDrawEffect GetIsoDrawEffect() { return s_effect.Duplicate(); }
    public static void SetIsoDrawEffect(Rhino.Display.IsoDrawEffect effect) { if (effect != null) s_effect = effect.Duplicate(); }
  }
}
