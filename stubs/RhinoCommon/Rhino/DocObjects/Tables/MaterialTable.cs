// Stand-in for the host's material table, kept in memory; index -1 is the default material.
using System;
using System.Linq;

namespace Rhino.DocObjects.Tables
{
  public sealed class MaterialTable : CommonComponentTable<Material>
  {
    internal MaterialTable(RhinoDoc doc) : base(doc) { }

    internal override void OnChanged(int kind, int index, Material oldState, Material newState)
    {
      Document?.RaiseMaterialTableEvent(new MaterialTableEventArgs(Document, (MaterialTableEventType)kind, index, oldState, newState));
    }
    public override ModelComponentType ComponentType => ModelComponentType.Material;
    public int CurrentMaterialIndex { get; set; } = -1;
    public int Add() { return AddComponent(new Material()); }
    public int Add(Material material) { return material == null ? -1 : AddComponent(material.Duplicate()); }
    /// <summary>
    /// The reference flag is ignored, so the material is added as an ordinary one. In RhinoCommon a
    /// reference material is not saved with the document.
    /// </summary>
    public int Add(Material material, bool reference) { return Add(material); }
    public int Find(string materialName, bool ignoreDeletedMaterials)
    {
      var m = m_items.FirstOrDefault(x => (!ignoreDeletedMaterials || !x.IsDeleted) && string.Equals(x.Name, materialName, StringComparison.OrdinalIgnoreCase));
      return m?.Index ?? -1;
    }
    public int Find(Guid materialId, bool ignoreDeletedMaterials)
    {
      var m = m_items.FirstOrDefault(x => (!ignoreDeletedMaterials || !x.IsDeleted) && x.Id == materialId);
      return m?.Index ?? -1;
    }
    public bool DeleteAt(int materialIndex) { return Delete(materialIndex, true); }
    public bool Modify(Material newSettings, int materialIndex, bool quiet) { return newSettings != null && ReplaceComponent(newSettings.Duplicate(), materialIndex); }
  }
}
