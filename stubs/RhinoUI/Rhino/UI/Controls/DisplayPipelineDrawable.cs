// Stand-in for the host's Eto drawable painted through a display pipeline: an Eto Drawable (on the headless platform it paints nothing).
namespace Rhino.UI.Controls
{
  public class DisplayPipelineDrawable : Eto.Forms.Drawable
  {
    /// <summary>Whether the platform has a handler for the control: the stand-in is a plain Eto Drawable, which every platform has.</summary>
    public static bool IsSupported => true;
  }
}
