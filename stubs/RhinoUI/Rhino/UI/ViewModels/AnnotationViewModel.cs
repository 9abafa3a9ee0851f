// Stand-in for the host's view model of the annotation (text and dimension) editors; for now the
// application-wide choice of how a font picked in the editor applies to rich text.
namespace Rhino.UI.ViewModels
{
  public class AnnotationViewModel : ViewModel
  {
    /// <summary>How a font picked in the text editor is applied to the rich text; kept for the session.</summary>
    public static RtfFontApplyModes RtfFontApplyMode { get; set; } = RtfFontApplyModes.Selection;
  }
}
