/*
 * Defines the serializable data model for a named selection: whole objects grouped by object type,
 * sub-object components and grips, all stored as NsGridChildObject entries. NsStandardObject keeps
 * its entries in a private list and exposes them through MapAndList, which indexes that same list
 * by object id so lookups and additions stay in step.
 */
using Rhino.DocObjects;
using Rhino.Geometry;
using System;
using System.Collections.Generic;

namespace Commands.ViewModels
{
  [Serializable]
  public class NamedSelection
  {
    /// <summary>
    /// A new id is generated for each instance, and the property has no setter.
    /// </summary>
    public Guid Id { get; } = Guid.NewGuid();
    public Guid ParentId { get; set; } = Guid.Empty;
    public string Name { get; set; } = string.Empty;
    public List<NsStandardObject> StandardObjectTypes { get; set; } = new List<NsStandardObject>();
    public List<NsSubObject> SubObjects { get; set; } = new List<NsSubObject>();
    public NsGripObject Grips { get; set; } = new NsGripObject();

    public int TreeIndex { get; set; }
    public bool IsDeleted { get; set; }
    public int ItemCount { get; set; }
  }


  [Serializable]
  public class NsGridChildObject
  {
    public ObjectType ObjectType { get; set; }
    public ComponentIndexType ComponentIndexType { get; set; }
    public Guid Id { get; set; }
    public int GripIndex { get; set; }
    public Guid GripId { get; set; }
    public GripObjectExtensions.GripType GripType { get; set; }
    public ComponentIndex ComponentIndex { get; set; }
    public bool IsDeleted { get; set; }

    public NsGridChildObject() { }

    public NsGridChildObject(Guid id)
    {
      Id = id;
    }

    /// <summary>
    /// Grip form: records the owner id, grip index, grip type and grip id, and leaves
    /// ComponentIndex at its default.
    /// </summary>
    public NsGridChildObject(Guid id, int gripIndex, GripObjectExtensions.GripType gripType, Guid gripId)
    {
      Id = id;
      GripIndex = gripIndex;
      IsDeleted = false;
      GripType = gripType;
      GripId = gripId;
    }

    /// <summary>
    /// Component form: records the owner id and component index, and leaves the grip fields at
    /// their defaults.
    /// </summary>
    public NsGridChildObject(Guid id, ComponentIndex componentIndex)
    {
      Id = id;
      ComponentIndex = componentIndex;
      IsDeleted = false;
    }
  }

  public class MapAndList : IEnumerable<KeyValuePair<Guid, NsGridChildObject>>
  {
    private Dictionary<Guid, NsGridChildObject> _map;
    private List<NsGridChildObject> _list;

    public MapAndList(List<NsGridChildObject> objects)
    {
      _map = new Dictionary<Guid, NsGridChildObject>();
      // The caller's list is stored by reference, not copied, so later Add calls append to that
      // same list.
      _list = objects;

      foreach (var obj in _list)
      {
        // Dictionary.Add throws on a repeated Id, so the list passed in must hold unique ids.
        _map.Add(obj.Id, obj);
      }
    }

    public void Add(Guid key, NsGridChildObject value)
    {
      // The map is updated first, so a duplicate key throws before the list changes. The key is
      // used as given and is not checked against value.Id.
      _map.Add(key, value);
      _list.Add(value);
    }

    public bool ContainsKey(Guid key)
    {
      return _map.ContainsKey(key);
    }

    public bool TryGetValue(Guid key, out NsGridChildObject value)
    {
      return _map.TryGetValue(key, out value);
    }

    public Dictionary<Guid, NsGridChildObject>.Enumerator GetEnumerator()
    {
      // Enumeration walks the dictionary rather than the list, so it yields key/value pairs and
      // does not follow list order.
      return _map.GetEnumerator();
    }

    IEnumerator<KeyValuePair<Guid, NsGridChildObject>> IEnumerable<KeyValuePair<Guid, NsGridChildObject>>.GetEnumerator()
    {
      return (IEnumerator<KeyValuePair<Guid, NsGridChildObject>>)GetEnumerator();
    }

    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
    {
      return (System.Collections.IEnumerator)GetEnumerator();
    }
  }

  [Serializable]
  public class NsStandardObject
  {
    /// <summary>
    /// Excluded from serialization, so after deserialization it is null and ObjectsMap rebuilds it
    /// from Objects on first access.
    /// </summary>
    [NonSerialized]
    private MapAndList __map_and_list;

    public ObjectType ObjectType { get; set; }

    public MapAndList ObjectsMap
    {
      get
      {
        if (__map_and_list == null)
        {
          __map_and_list = new MapAndList(Objects);
        }

        return __map_and_list;
      }
    }
    /// <summary>
    /// Private with no setter, so outside code reaches these entries only through ObjectsMap.
    /// </summary>
    private List<NsGridChildObject> Objects { get; } = new List<NsGridChildObject>();
    public string LocalName { get; set; } = string.Empty;
  }

  [Serializable]
  public class NsSubObject
  {
    public List<NsGridChildObject> SubObjectChildren { get; } = new List<NsGridChildObject>();
    public string LocalName { get; set; } = string.Empty;
    public ComponentIndexType ComponentIndexType { get; set; }
  }

  [Serializable]
  public class NsGripObject
  {
    public readonly List<NsGridChildObject> GripList = new List<NsGridChildObject>();
    public string LocalName { get; set; } = string.Empty;
  }
}
