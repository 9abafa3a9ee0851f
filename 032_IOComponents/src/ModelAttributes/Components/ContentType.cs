/*
 * Gives each content kind a fixed integer, from None at 0 up to Layouts at 12.
 */
namespace IOComponents.ModelAttributes.Components
{
  /// <summary>
  /// Lists all supported content types.
  /// </summary>
  internal enum ContentType
  {
    None = 0,
    Objects = 1,
    InstanceDefinitions = 2,
    DimensionStyles = 3,
    Layers = 4,
    Linetypes = 5,
    HatchPatterns = 6,
    Materials = 7,
    RenderMaterials = 8,
    RenderEnvironments = 9,
    RenderTextures = 10,
    Viewports = 11,
    Layouts = 12,
    /// <summary>
    /// Count has no explicit value, so it becomes 13, one past the last real kind, which makes it
    /// usable as a size or bound.
    /// </summary>
    Count
  }
}
