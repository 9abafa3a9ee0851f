// Stand-in for the host's base of document component tables, kept in memory.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.DocObjects.Tables
{
  public abstract class CommonComponentTable<T> : IEnumerable<T> where T : ModelComponent
  {
    internal readonly List<T> m_items = new List<T>();
    readonly RhinoDoc m_doc;

    internal CommonComponentTable(RhinoDoc doc) { m_doc = doc; }

    public RhinoDoc Document => m_doc;
    public abstract ModelComponentType ComponentType { get; }
    public int Count => m_items.Count;
    public int ActiveCount => m_items.Count(c => !c.IsDeleted);
    public T this[int index] => index >= 0 && index < m_items.Count ? m_items[index] : null;

    /// <summary>Stores the component under the next index; its name must be valid and unused.</summary>
    internal int AddComponent(T item)
    {
      if (item == null) return -1;
      if (ModelComponent.ModelComponentTypeRequiresUniqueName(ComponentType))
      {
        bool mayBeUnnamed = ComponentType == ModelComponentType.Material || ComponentType == ModelComponentType.Group;
        if (string.IsNullOrEmpty(item.Name) ? !mayBeUnnamed : !ModelComponent.IsValidComponentName(item.Name)) return -1;
        if (FindNameInternal(item.Name) != null) return -1;
      }
      if (item.Id == Guid.Empty || m_items.Any(c => c.Id == item.Id)) item.Id = Guid.NewGuid();
      item.Index = m_items.Count;
      item.IsDeleted = false;
      item.Document = m_doc;
      item.IsDocumentControlled = m_doc != null; item.ModelSerialNumber = m_doc?.RuntimeSerialNumber ?? 0;
      m_items.Add(item);
      if (m_doc != null) m_doc.Modified = true;
      OnChanged(0, item.Index, null, item);
      return item.Index;
    }
    internal T FindNameInternal(string name)
    {
      if (name == null) return null;
      return m_items.FirstOrDefault(c => !c.IsDeleted && string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase));
    }
    /// <summary>Puts the new settings in place of the component at the index, keeping its id and index.</summary>
    internal bool ReplaceComponent(T newSettings, int index)
    {
      if (newSettings == null || index < 0 || index >= m_items.Count) return false;
      var old = m_items[index];
      var other = FindNameInternal(newSettings.Name);
      if (other != null && other.Index != index) return false;
      newSettings.Id = old.Id;
      newSettings.Index = index;
      newSettings.IsDeleted = old.IsDeleted;
      newSettings.Document = m_doc;
      newSettings.IsDocumentControlled = m_doc != null; newSettings.ModelSerialNumber = m_doc?.RuntimeSerialNumber ?? 0;
      m_items[index] = newSettings;
      OnChanged(3, index, old, newSettings);
      return true;
    }

    /// <summary>Reports a change: kind 0 added, 1 deleted, 2 undeleted, 3 modified.</summary>
    internal virtual void OnChanged(int kind, int index, T oldState, T newState) { }

    public T FindIndex(int index) { return this[index]; }
    public T FindId(Guid id) { return m_items.FirstOrDefault(c => c.Id == id && !c.IsDeleted); }
    public T FindName(string name) { return FindNameInternal(name); }

    /// <summary>
    /// quiet is never read here, and no message is ever shown; in RhinoCommon, quiet stops the
    /// warning box that appears when a component cannot be deleted.
    /// </summary>
    public virtual bool Delete(int index, bool quiet)
    {
      var c = this[index];
      if (c == null || c.IsDeleted) return false;
      c.DeletedName = c.Name;
      c.IsDeleted = true;
      OnChanged(1, index, c, c);
      return true;
    }
    public bool Delete(T item) { return item != null && Delete(item.Index, true); }
    public bool Undelete(int index)
    {
      var c = this[index];
      if (c == null || !c.IsDeleted) return false;
      if (FindNameInternal(c.DeletedName ?? c.Name) != null) return false;
      c.IsDeleted = false;
      OnChanged(2, index, c, c);
      return true;
    }

    /// <summary>Walks the table by index, so components can be modified (replaced) while it is walked.</summary>
    public IEnumerator<T> GetEnumerator()
    {
      for (int i = 0; i < m_items.Count; i++)
        if (!m_items[i].IsDeleted) yield return m_items[i];
    }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
