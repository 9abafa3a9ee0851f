// Stand-in for the host's icon (SVG) editor view options.
namespace Rhino.UI.Internal.TabPanels.SvgEditor
{
  public class SvgViewOptions
  {
    public SvgViewOptions(SvgEditorFeatures editorFeatures, bool showCanvasAxes, bool showGrids, bool showSnaps, bool showHistory,
      bool showDimensions, bool showMediumDetails, SvgModes mode, SvgPreviewSizes previewSize, SvgSnappingStatus snapping)
    {
      EditorFeatures = editorFeatures;
      ShowCanvasAxes = showCanvasAxes;
      ShowGrids = showGrids;
      ShowSnaps = showSnaps;
      ShowHistory = showHistory;
      ShowDimensions = showDimensions;
      ShowMediumDetails = showMediumDetails;
      Mode = mode;
      PreviewSize = previewSize;
      Snapping = snapping;
    }
    public SvgEditorFeatures EditorFeatures { get; }
    public bool ShowCanvasAxes { get; }
    public bool ShowGrids { get; }
    public bool ShowSnaps { get; }
    public bool ShowHistory { get; }
    public bool ShowDimensions { get; }
    public bool ShowMediumDetails { get; }
    public SvgModes Mode { get; }
    public SvgPreviewSizes PreviewSize { get; }
    public SvgSnappingStatus Snapping { get; }
  }
}
