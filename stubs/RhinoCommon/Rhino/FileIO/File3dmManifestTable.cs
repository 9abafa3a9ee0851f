// Stand-in for the manifest of a model file held in memory: finds a component of the file's tables by index or id.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.FileIO
{
  public class File3dmManifestTable
  {
    readonly File3dm m_file;
    internal File3dmManifestTable(File3dm file) { m_file = file; }

    IEnumerable<DocObjects.ModelComponent> All(DocObjects.ModelComponentType type)
    {
      switch (type)
      {
        case DocObjects.ModelComponentType.Layer: return m_file.AllLayers;
        case DocObjects.ModelComponentType.Material: return m_file.AllMaterials;
        case DocObjects.ModelComponentType.LinePattern: return m_file.AllLinetypes;
        case DocObjects.ModelComponentType.Group: return m_file.AllGroups;
        case DocObjects.ModelComponentType.DimStyle: return m_file.AllDimStyles;
        case DocObjects.ModelComponentType.HatchPattern: return m_file.AllHatchPatterns;
        case DocObjects.ModelComponentType.InstanceDefinition: return m_file.AllInstanceDefinitions;
        // Any other component type, geometry objects among them, finds nothing and counts zero in
        // this stub, unlike RhinoCommon, whose manifest also lists the model's objects.
        default: return Enumerable.Empty<DocObjects.ModelComponent>();
      }
    }
    public DocObjects.ModelComponent FindIndex(int index, DocObjects.ModelComponentType type) { return All(type).FirstOrDefault(c => c != null && c.Index == index); }
    public DocObjects.ModelComponent FindId(Guid id, DocObjects.ModelComponentType type) { return All(type).FirstOrDefault(c => c != null && c.Id == id); }
    public int ActiveObjectCount(DocObjects.ModelComponentType type) { return All(type).Count(c => c != null && !c.IsDeleted); }
  }
}
