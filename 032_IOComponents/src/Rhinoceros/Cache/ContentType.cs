/*
 * Enumerates kinds of model content; the trailing Count member equals the number of members before
 * it.
 */
namespace IOComponents.Rhinoceros.Cache
{
  enum ContentType
  {
    None,

    Objects,
    InstanceDefinitions,
    AnnotationStyles,
    Layers,
    Linetypes,
    HatchPatterns,
    Materials,
    RenderMaterials,
    RenderEnvironments,
    RenderTextures,

    Viewports,
    Layouts,

    Count
  }
}
