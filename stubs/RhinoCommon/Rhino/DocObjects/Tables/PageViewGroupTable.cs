// Stand-in for the host's table of a document's layout groups: groups added, renamed, deleted and sorted in memory.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.DocObjects.Tables
{
  public sealed class PageViewGroupTable : IEnumerable<PageViewGroup>
  {
    readonly RhinoDoc m_doc;
    readonly List<PageViewGroup> m_items = new List<PageViewGroup>();
    internal PageViewGroupTable(RhinoDoc doc) { m_doc = doc; }

    /// <summary>The number of groups (deleted ones included, as their indices stay taken).</summary>
    public int Count => m_items.Count;
    public PageViewGroup this[int index] => index >= 0 && index < m_items.Count ? m_items[index] : null;
    public IEnumerator<PageViewGroup> GetEnumerator() { return m_items.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

    void Raise(PageViewGroupTableEventType type, int index) { RhinoDoc.RaisePageViewGroupTableEvent(new PageViewGroupTableEventArgs(m_doc, type, index)); }

    /// <summary>Adds a copy of the group at the end of the sort order; its index.</summary>
    public int Add(PageViewGroup group) { return Add(group, null); }
    /// <summary>Adds a copy of the group with the layouts in it; its index.</summary>
    public int Add(PageViewGroup group, IEnumerable<Display.RhinoPageView> pageViews)
    {
      if (group == null) return -1;
      var copy = new PageViewGroup { Id = group.Id == Guid.Empty ? Guid.NewGuid() : group.Id };
      copy.CopyAttributesFrom(group);
      copy.Index = m_items.Count;
      copy.SortIndex = m_items.Count(g => !g.IsDeleted);
      copy.Document = m_doc;
      copy.ModelSerialNumber = m_doc.RuntimeSerialNumber;
      m_items.Add(copy);
      if (pageViews != null) foreach (var page in pageViews) page?.AddToPageViewGroup(copy.Index);
      Raise(PageViewGroupTableEventType.Added, copy.Index);
      return copy.Index;
    }
    /// <summary>Deletes the group (its layouts leave it); false when it is not in the table.</summary>
    public bool Delete(PageViewGroup group, bool quiet)
    {
      var item = group == null ? null : FindId(group.Id);
      if (item == null) return false;
      item.IsDeleted = true;
      foreach (var page in m_doc.Views.GetPageViews()) page.RemoveFromPageViewGroup(item.Index);
      Renumber();
      Raise(PageViewGroupTableEventType.Deleted, item.Index);
      return true;
    }
    /// <summary>Gives the group of the id the name, description and expanded state of the new settings.</summary>
    public bool Modify(PageViewGroup newSettings, Guid groupId, bool quiet)
    {
      var item = FindId(groupId);
      if (item == null || newSettings == null) return false;
      item.CopyAttributesFrom(newSettings);
      Raise(PageViewGroupTableEventType.Modified, item.Index);
      return true;
    }
    public PageViewGroup FindId(Guid id) { return m_items.FirstOrDefault(g => !g.IsDeleted && g.Id == id); }
    public PageViewGroup FindName(string name) { return m_items.FirstOrDefault(g => !g.IsDeleted && string.Equals(g.Name, name, StringComparison.OrdinalIgnoreCase)); }
    /// <summary>The name, or the name with the first number after it that no group has.</summary>
    public string GetUnusedName(string root)
    {
      if (FindName(root) == null) return root;
      for (int i = 1; ; i++) if (FindName(root + " " + i.ToString("00")) == null) return root + " " + i.ToString("00");
    }
    /// <summary>The indices of the groups in their sort order.</summary>
    public int[] GetSorted() { return m_items.Where(g => !g.IsDeleted).OrderBy(g => g.SortIndex).Select(g => g.Index).ToArray(); }
    /// <summary>Sorts the groups in the order of the indices given.</summary>
    internal void UpdateSortIndices(IList<int> indices)
    {
      int next = 0;
      foreach (var index in indices) { var group = this[index]; if (group != null && !group.IsDeleted) group.SortIndex = next++; }
      foreach (var group in m_items.Where(g => !g.IsDeleted && !indices.Contains(g.Index)).OrderBy(g => g.SortIndex)) group.SortIndex = next++;
      Raise(PageViewGroupTableEventType.Sorted, -1);
    }
    void Renumber()
    {
      int next = 0;
      foreach (var group in m_items.Where(g => !g.IsDeleted).OrderBy(g => g.SortIndex)) group.SortIndex = next++;
    }
  }
}
