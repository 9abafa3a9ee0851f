/*
 * Lists the kinds of document content, with None first and a closing Count entry.
 */
namespace IOComponents.Rhinoceros.Baker
{
  internal enum ContentType
  {
    None,
    Objects,
    InstanceDefinitions,
    DimensionStyles,
    Layers,
    Linetypes,
    HatchPatterns,
    Materials,
    RenderMaterials,
    RenderEnvironments,
    RenderTextures,
    Viewports,
    Layouts,
    /// <summary>
    /// Count equals 13, the number of members above it, while it stays last.
    /// </summary>
    Count
  }
}
