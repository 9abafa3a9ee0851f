// Stand-in for the host's block definition base (the document's block definitions derive from it).
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public class InstanceDefinitionGeometry : DocObjects.ModelComponent
  {
    public InstanceDefinitionGeometry() { }
    public override DocObjects.ModelComponentType ComponentType => DocObjects.ModelComponentType.InstanceDefinition;
    /// <summary>The file a linked definition reads its geometry from; empty for an embedded one.</summary>
    public string SourceArchive { get; internal set; }
    /// <summary>The source file's path relative to the model file the definition was written to.</summary>
    public string SourceArchiveRelativePath { get; internal set; }
    public DocObjects.InstanceDefinitionUpdateType UpdateType { get; internal set; } = DocObjects.InstanceDefinitionUpdateType.Static;
    public bool IsLinkedType => UpdateType == DocObjects.InstanceDefinitionUpdateType.Linked || UpdateType == DocObjects.InstanceDefinitionUpdateType.LinkedAndEmbedded;
    /// <summary>How the layers of a linked definition's file show in the model.</summary>
    public DocObjects.InstanceDefinitionLayerStyle LayerStyle { get; set; } = DocObjects.InstanceDefinitionLayerStyle.None;
    public bool SkipNestedLinkedDefinitions { get; set; }
    public UnitSystem UnitSystem { get; set; } = UnitSystem.None;
  }
}
