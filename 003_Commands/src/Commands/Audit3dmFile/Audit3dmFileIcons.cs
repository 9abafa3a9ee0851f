/*
 * Supplies the icons of the 3dm audit UI and composes status badges onto item images. Every icon
 * is a Lazy that calls Icons.TryGet with an SVG resource id at 72x72 the first time its public
 * property is read, then hands back that same result on later reads. WithStatusBadges paints a
 * base image onto a bitmap three times the requested size. It overlays the warning, locked and
 * hidden icons in fixed corners and wraps the bitmap as an Icon of scale 3. Reading a badge
 * property inside it loads that icon if nothing has read it yet.
 */
using System;
using Eto.Drawing;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;

namespace Commands.Commands.Audit3dmFile
{
  public static class Audit3dmFileIcons
  {
    /// <summary>
    /// Single request size for every icon below. The factories read it only when a Lazy value is
    /// first taken, which is after static initialization, so its position among the field
    /// declarations does not matter.
    /// </summary>
    static readonly Size m_iconSize = new Size(72, 72);

    /// <summary>
    /// Built with the default Lazy mode, which runs the factory at most once even under concurrent
    /// reads and caches whatever it returns, null included, so a lookup is never repeated.
    /// </summary>
    static readonly Lazy<Icon> m_warningIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_WarningSvg, m_iconSize));

    static readonly Lazy<Icon> m_hiddenIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerLayerHiddenSvg, m_iconSize));

    static readonly Lazy<Icon> m_lockedIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerLayerLockedSvg, m_iconSize));

    public static Icon WarningIcon => m_warningIcon.Value;

    public static Icon HiddenIcon => m_hiddenIcon.Value;

    public static Icon LockedIcon => m_lockedIcon.Value;

    /// <summary>
    /// Takes a base image, the logical size to render at, and three status flags. It returns null
    /// for a null base and the very same base instance when no flag is set. Otherwise it returns a
    /// new Icon whose logical size equals size while its pixels are three times larger.
    /// </summary>
    public static Image WithStatusBadges(Image baseImage, Size size, bool invalid, bool hidden, bool locked)
    {
      if (baseImage == null) return null;
      // No copy is made on this path, so a caller that disposes the result also disposes the
      // original image.
      if (!invalid && !hidden && !locked) return baseImage;

      // Pixel size is size times 3, truncated. This factor must stay in step with the 3f scale at
      // the return so the Icon reports the requested logical size; for example, 16x16 gives a
      // 48x48 bitmap.
      var scaledSize = new Size((int)(size.Width * 3f), (int)(size.Height * 3f));

      // The alpha channel keeps any area the base image leaves uncovered transparent rather than
      // opaque.
      var bitmap = new Bitmap(scaledSize, PixelFormat.Format32bppRgba);
      // The using block disposes the Graphics before the bitmap is wrapped, so all drawing is
      // finished when the Icon is built.
      using (var graphics = new Graphics(bitmap))
      {
        graphics.AntiAlias = true;
        // Stretched to fill the whole bitmap, so a base image with a different aspect ratio is
        // distorted.
        graphics.DrawImage(baseImage, 0, 0, scaledSize.Width, scaledSize.Height);

        // Each badge covers 55% of each side, truncated. For a 48x48 bitmap that is 26x26, placing
        // warning at (22,22), lock at (0,22) and hidden at (22,0). Because 26+26 exceeds 48,
        // adjacent badges overlap by a four-pixel strip.
        int badgeWidth = (int)(scaledSize.Width * 0.55);
        int badgeHeight = (int)(scaledSize.Height * 0.55);

        // Bottom-right: warning. Bottom-left: lock. Top-right: hidden.
        if (invalid)
          graphics.DrawImage(WarningIcon, scaledSize.Width - badgeWidth, scaledSize.Height - badgeHeight, badgeWidth, badgeHeight);
        // Drawn after the warning badge, so in their shared four-pixel strip the lock covers the
        // warning.
        if (locked)
          graphics.DrawImage(LockedIcon, 0, scaledSize.Height - badgeHeight, badgeWidth, badgeHeight);
        // Drawn last, so along the right edge it sits on top of the warning where the two overlap.
        if (hidden)
          graphics.DrawImage(HiddenIcon, scaledSize.Width - badgeWidth, 0, badgeWidth, badgeHeight);
      }

      // The bitmap is handed to the Icon and not disposed here. Scale 3 turns the 48x48 pixels of
      // the example back into a 16x16 logical icon.
      return new Icon(3f, bitmap);
    }

    /// <summary>
    /// The icons from here on follow the same pattern as those above: each resolves its resource id
    /// at m_iconSize on first use of its matching property.
    /// </summary>
    static readonly Lazy<Icon> m_annotationIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerLeaderSvg, m_iconSize));

    static readonly Lazy<Icon> m_audit3dmFileIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_AuditSvg, m_iconSize));

    static readonly Lazy<Icon> m_bitmapIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_BitmapTextureSvg, m_iconSize));

    static readonly Lazy<Icon> m_bRepIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_BoxCornerToCornerHeightSvg, m_iconSize));

    static readonly Lazy<Icon> m_cageIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.CageSvg, m_iconSize));

    static readonly Lazy<Icon> m_clipPlaneIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_DisplayClippingPlaneSvg, m_iconSize));

    static readonly Lazy<Icon> m_curveIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerCurveSvg, m_iconSize));

    static readonly Lazy<Icon> m_detailIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerDocumentSvg, m_iconSize));

    static readonly Lazy<Icon> m_dimensionIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_DimAlignedSvg, m_iconSize));

    static readonly Lazy<Icon> m_extrusionIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ExtrudeAlongCurveSvg, m_iconSize));

    static readonly Lazy<Icon> m_environmentIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerEnvironmentsSvg, m_iconSize));

    static readonly Lazy<Icon> m_groupIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerGroupSvg, m_iconSize));

    static readonly Lazy<Icon> m_hatchPatternIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerHatchSvg, m_iconSize));

    static readonly Lazy<Icon> m_historyTableIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.HistoryRecordHistorySvg, m_iconSize));

    static readonly Lazy<Icon> m_instanceDefinitionTableIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.BlockSvg, m_iconSize));

    static readonly Lazy<Icon> m_layersIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerLayersSvg, m_iconSize));

    static readonly Lazy<Icon> m_layerStateIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_LayerStateManagerSvg, m_iconSize));

    static readonly Lazy<Icon> m_layoutIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_LayoutsPanelSvg, m_iconSize));

    static readonly Lazy<Icon> m_lightIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerLightsSvg, m_iconSize));

    static readonly Lazy<Icon> m_lineTypeIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_LinetypeDisplaySvg, m_iconSize));

    static readonly Lazy<Icon> m_markupIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_MarkupsPanelSvg, m_iconSize));

    static readonly Lazy<Icon> m_materialIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerMaterialsSvg, m_iconSize));

    static readonly Lazy<Icon> m_meshIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_MeshFromSurfacePolysurfaceSvg, m_iconSize));

    static readonly Lazy<Icon> m_namedPositionIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_NamedPositionsSvg, m_iconSize));

    static readonly Lazy<Icon> m_namedViewsIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerNamedViewsSvg, m_iconSize));

    static readonly Lazy<Icon> m_objectTableIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerObjectsSvg, m_iconSize));

    static readonly Lazy<Icon> m_openIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_namedItemImportFrom3dmFileHotSvg, m_iconSize));

    static readonly Lazy<Icon> m_pointCloudIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerPointSetSvg, m_iconSize));

    static readonly Lazy<Icon> m_pointIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerPointSvg, m_iconSize));

    static readonly Lazy<Icon> m_refreshIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerUpdateSvg, m_iconSize));

    static readonly Lazy<Icon> m_sectionStyleIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ClippingSectionSvg, m_iconSize));

    static readonly Lazy<Icon> m_snapshotIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_snapshotsSlideshowHotSvg, m_iconSize));

    static readonly Lazy<Icon> m_subDIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_SubDBoxSvg, m_iconSize));

    static readonly Lazy<Icon> m_surfaceIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerSurfaceSvg, m_iconSize));

    static readonly Lazy<Icon> m_textIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerTextSvg, m_iconSize));

    static readonly Lazy<Icon> m_textDotIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerTextDotSvg, m_iconSize));

    static readonly Lazy<Icon> m_textObjectIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_TextObjectSvg, m_iconSize));

    static readonly Lazy<Icon> m_textureIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerTexturesSvg, m_iconSize));

    static readonly Lazy<Icon> m_userTextIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_tabAttributeUserTextSvg, m_iconSize));

    static readonly Lazy<Icon> m_viewportIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerViewsSvg, m_iconSize));

    /// <summary>
    /// Uses the same resource id as m_objectTableIcon but its own Lazy, so GeometryIcon and
    /// ObjectTableIcon each trigger a separate lookup.
    /// </summary>
    static readonly Lazy<Icon> m_geometryIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_ObjectManagerObjectsSvg, m_iconSize));

    static readonly Lazy<Icon> m_attributeIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.PropertiesSvg, m_iconSize));

    static readonly Lazy<Icon> m_layoutGroupIcon = new Lazy<Icon>(() => Icons.TryGet(ResourceIds.Svg_LayoutGroups16x16Svg, m_iconSize));

    /// <summary>
    /// Each getter forces its Lazy, so the first read of any property pays for loading that one
    /// icon, and later reads return the cached value.
    /// </summary>
    public static Icon AnnotationIcon => m_annotationIcon.Value;

    public static Icon Audit3dmFileIcon => m_audit3dmFileIcon.Value;

    public static Icon BitmapIcon => m_bitmapIcon.Value;

    public static Icon BRepIcon => m_bRepIcon.Value;

    public static Icon CageIcon => m_cageIcon.Value;

    public static Icon ClipPlaneIcon => m_clipPlaneIcon.Value;

    public static Icon CurveIcon => m_curveIcon.Value;

    public static Icon DetailIcon => m_detailIcon.Value;

    public static Icon DimensionIcon => m_dimensionIcon.Value;

    public static Icon ExtrusionIcon => m_extrusionIcon.Value;

    public static Icon EnvironmentIcon => m_environmentIcon.Value;

    public static Icon GroupIcon => m_groupIcon.Value;

    public static Icon HatchPatternIcon => m_hatchPatternIcon.Value;

    public static Icon HistoryTableIcon => m_historyTableIcon.Value;

    public static Icon InstanceDefinitionTableIcon => m_instanceDefinitionTableIcon.Value;

    public static Icon LayersIcon => m_layersIcon.Value;

    public static Icon LayerStateIcon => m_layerStateIcon.Value;

    public static Icon LayoutIcon => m_layoutIcon.Value;

    public static Icon LightIcon => m_lightIcon.Value;

    public static Icon LineTypeIcon => m_lineTypeIcon.Value;

    public static Icon MarkupIcon => m_markupIcon.Value;

    public static Icon MaterialIcon => m_materialIcon.Value;

    public static Icon MeshIcon => m_meshIcon.Value;

    public static Icon NamedPositionIcon => m_namedPositionIcon.Value;

    public static Icon NamedViewsIcon => m_namedViewsIcon.Value;

    public static Icon ObjectTableIcon => m_objectTableIcon.Value;

    public static Icon OpenIcon => m_openIcon.Value;

    public static Icon PointCloudIcon => m_pointCloudIcon.Value;

    public static Icon PointIcon => m_pointIcon.Value;

    public static Icon RefreshIcon => m_refreshIcon.Value;

    public static Icon SectionStyleIcon => m_sectionStyleIcon.Value;

    public static Icon SnapshotIcon => m_snapshotIcon.Value;

    public static Icon SubDIcon => m_subDIcon.Value;

    public static Icon SurfaceIcon => m_surfaceIcon.Value;

    public static Icon TextIcon => m_textIcon.Value;

    public static Icon TextDotIcon => m_textDotIcon.Value;

    public static Icon TextObjectIcon => m_textObjectIcon.Value;

    public static Icon TextureIcon => m_textureIcon.Value;

    public static Icon UserTextIcon => m_userTextIcon.Value;

    public static Icon ViewportIcon => m_viewportIcon.Value;

    public static Icon GeometryIcon => m_geometryIcon.Value;

    public static Icon AttributeIcon => m_attributeIcon.Value;

    public static Icon LayoutGroupIcon => m_layoutGroupIcon.Value;
  }
}
