// Stand-in for the host's block definition table, kept in memory.
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Geometry;

namespace Rhino.DocObjects.Tables
{
  public sealed class InstanceDefinitionTable : CommonComponentTable<InstanceDefinition>
  {
    internal InstanceDefinitionTable(RhinoDoc doc) : base(doc) { }

    internal override void OnChanged(int kind, int index, InstanceDefinition oldState, InstanceDefinition newState)
    {
      Document?.RaiseInstanceDefinitionTableEvent(new InstanceDefinitionTableEventArgs(Document, (InstanceDefinitionTableEventType)kind, index, oldState, newState));
    }
    public override ModelComponentType ComponentType => ModelComponentType.InstanceDefinition;

    static List<RhinoObject> MakeObjects(RhinoDoc doc, IEnumerable<GeometryBase> geometry, IEnumerable<ObjectAttributes> attributes, Point3d basePoint)
    {
      var objs = new List<RhinoObject>();
      if (geometry == null) return objs;
      var attrs = attributes?.ToList() ?? new List<ObjectAttributes>();
      var shift = Transform.Translation(Point3d.Origin - basePoint);
      int i = 0;
      foreach (var g in geometry)
      {
        if (g == null) { i++; continue; }
        var copy = g.Duplicate();
        if (basePoint != Point3d.Origin) copy.Transform(shift);
        var obj = RhinoObject.Create(copy);
        var a = (i < attrs.Count ? attrs[i] : attrs.LastOrDefault())?.Duplicate() ?? new ObjectAttributes();
        a.Mode = ObjectMode.InstanceDefinitionObject;
        a.ObjectId = Guid.NewGuid();
        obj.Id = a.ObjectId;
        obj.m_attributes = a;
        obj.Document = doc;
        copy.IsDocumentControlled = true;
        objs.Add(obj);
        i++;
      }
      return objs;
    }

    /// <summary>Adds a definition of the geometry; an empty list adds an empty definition (its geometry is given later),
    /// and -1 when no geometry of a given list can be added.</summary>
    public int Add(string name, string description, Point3d basePoint, IEnumerable<GeometryBase> geometry, IEnumerable<ObjectAttributes> attributes)
    {
      var objs = MakeObjects(Document, geometry, attributes, basePoint);
      if (objs.Count == 0 && (geometry == null || geometry.Any())) return -1;
      var idef = new InstanceDefinition { Name = name, Description = description ?? string.Empty };
      idef.m_objects = objs;
      return AddComponent(idef);
    }
    /// <summary>Adds a definition; one that has the name already gets the new geometry, description and link instead
    /// (its instances follow), and its index is returned.</summary>
    public int Add(string name, string description, string url, string urlTag, Point3d basePoint, IEnumerable<GeometryBase> geometry, IEnumerable<ObjectAttributes> attributes, bool quiet)
    {
      var existing = FindName(name);
      if (existing == null || existing.IsDeleted)
      {
        int index = Add(name, description, basePoint, geometry, attributes);
        var added = FindIndex(index);
        if (added != null) { added.Url = url; added.UrlDescription = urlTag; }
        return index;
      }
      var objs = MakeObjects(Document, geometry, attributes, basePoint);
      if (objs.Count == 0) return -1;
      existing.m_objects = objs;
      existing.Description = description ?? string.Empty; existing.Url = url; existing.UrlDescription = urlTag;
      existing.ModifyTime = DateTime.Now;
      return existing.Index;
    }
    public int Add(string name, string description, Point3d basePoint, IEnumerable<GeometryBase> geometry) { return Add(name, description, basePoint, geometry, null); }
    public int Add(string name, string description, Point3d basePoint, GeometryBase geometry, ObjectAttributes attributes)
    {
      return Add(name, description, basePoint, new[] { geometry }, new[] { attributes });
    }

    public InstanceDefinition Find(string instanceDefinitionName) { return FindName(instanceDefinitionName); }
    public InstanceDefinition Find(Guid instanceId, bool ignoreDeletedInstanceDefinitions)
    {
      return m_items.FirstOrDefault(d => d.Id == instanceId && (!ignoreDeletedInstanceDefinitions || !d.IsDeleted));
    }
    /// <summary>The index of the definition with the id; -1 when there is none.</summary>
    public int InstanceDefinitionIndex(Guid instanceId, bool ignoreDeletedInstanceDefinitions) { return Find(instanceId, ignoreDeletedInstanceDefinitions)?.Index ?? -1; }
    public InstanceDefinition[] GetList(bool ignoreDeleted) { return m_items.Where(d => !ignoreDeleted || !d.IsDeleted).ToArray(); }

    public bool Modify(InstanceDefinition idef, string newName, string newDescription, bool quiet) { return idef != null && Modify(idef.Index, newName, newDescription, quiet); }
    public bool Modify(int idefIndex, string newName, string newDescription, bool quiet)
    {
      var idef = FindIndex(idefIndex);
      return idef != null && Modify(idefIndex, newName, newDescription, idef.Url, idef.UrlDescription, quiet);
    }
    public bool Modify(int idefIndex, string newName, string newDescription, string newUrl, string newUrlDescription, bool quiet)
    {
      var idef = FindIndex(idefIndex);
      if (idef == null || idef.IsDeleted) return false;
      if (!string.IsNullOrEmpty(newName) && !string.Equals(newName, idef.Name, StringComparison.OrdinalIgnoreCase))
      {
        if (!ModelComponent.IsValidComponentName(newName) || FindName(newName) != null) return false;
      }
      if (!string.IsNullOrEmpty(newName)) idef.Name = newName;
      idef.Description = newDescription; idef.Url = newUrl; idef.UrlDescription = newUrlDescription;
      idef.ModifyTime = DateTime.Now;
      return true;
    }
    public bool ModifyGeometry(int idefIndex, IEnumerable<GeometryBase> newGeometry, IEnumerable<ObjectAttributes> newAttributes)
    {
      var idef = FindIndex(idefIndex);
      if (idef == null || idef.IsDeleted) return false;
      var objs = MakeObjects(Document, newGeometry, newAttributes, Point3d.Origin);
      if (objs.Count == 0) return false;
      idef.m_objects = objs;
      idef.ModifyTime = DateTime.Now;
      return true;
    }
    public bool ModifyGeometry(int idefIndex, IEnumerable<GeometryBase> newGeometry) { return ModifyGeometry(idefIndex, newGeometry, null); }
    public bool ModifyGeometry(int idefIndex, GeometryBase newGeometry, ObjectAttributes newAttributes)
    {
      return ModifyGeometry(idefIndex, new[] { newGeometry }, new[] { newAttributes });
    }
    /// <summary>Records the source file of a linked definition; the file itself is read by nothing here.</summary>
    public bool ModifySourceArchive(int idefIndex, FileIO.FileReference sourceArchive, InstanceDefinitionUpdateType updateType, bool quiet)
    {
      var idef = FindIndex(idefIndex);
      if (idef == null || idef.IsDeleted) return false;
      if (updateType != InstanceDefinitionUpdateType.Static && (sourceArchive == null || !sourceArchive.IsSet)) return false;
      idef.SourceArchive = sourceArchive?.FullPath;
      idef.UpdateType = updateType;
      return true;
    }
    /// <summary>
    /// Both flags are ignored and the stored source path is left as it is, so true only means that
    /// the index names a definition. The host instead switches whether a linked definition's source
    /// path is stored relative to the model file.
    /// </summary>
    public bool MakeSourcePathRelative(int idefIndex, bool relative, bool quiet) { return FindIndex(idefIndex) != null; }
    /// <summary>Reading model files is not available, so linked definitions are not updated.</summary>
    public bool UpdateLinkedInstanceDefinition(int idefIndex, string filename, bool updateNestedLinks, bool quiet) { return false; }

    public bool Delete(int idefIndex, bool deleteReferences, bool quiet)
    {
      var idef = FindIndex(idefIndex);
      if (idef == null || idef.IsDeleted) return false;
      var refs = idef.GetReferences(0);
      if (refs.Length > 0 && !deleteReferences) return false;
      foreach (var r in refs) Document.Objects.Delete(r.Id, true);
      return base.Delete(idefIndex, quiet);
    }

    public string GetUnusedInstanceDefinitionName() { return GetUnusedInstanceDefinitionName("Block"); }
    public string GetUnusedInstanceDefinitionName(string root) { return GetUnusedInstanceDefinitionName(root, 0); }
    public string GetUnusedInstanceDefinitionName(string root, uint defaultSuffix)
    {
      if (string.IsNullOrEmpty(root)) root = "Block";
      if (defaultSuffix == 0 && FindName(root) == null) return root;
      for (uint i = Math.Max(1, defaultSuffix); ; i++)
      {
        var n = root + " " + i.ToString("00", System.Globalization.CultureInfo.InvariantCulture);
        if (FindName(n) == null && m_items.All(d => !string.Equals(d.Name, n, StringComparison.OrdinalIgnoreCase))) return n;
      }
    }
  }
}
