// Stand-in for the host's observable ordered set: no item twice, and a change of an item's
// properties is reported as a change of the collection.
using System;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;

namespace Rhino.Runtime.Notifications
{
  public class TrulyObservableOrderedSet<T> : ObservableCollection<T> where T : INotifyPropertyChanged
  {
    protected override void InsertItem(int index, T item)
    {
      if (Contains(item)) return;
      item.PropertyChanged += OnItemChanged;
      base.InsertItem(index, item);
    }
    protected override void RemoveItem(int index)
    {
      this[index].PropertyChanged -= OnItemChanged;
      base.RemoveItem(index);
    }
    protected override void ClearItems()
    {
      foreach (var item in this) item.PropertyChanged -= OnItemChanged;
      base.ClearItems();
    }
    protected override void SetItem(int index, T item)
    {
      this[index].PropertyChanged -= OnItemChanged;
      item.PropertyChanged += OnItemChanged;
      base.SetItem(index, item);
    }
    void OnItemChanged(object sender, PropertyChangedEventArgs e)
    {
      OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
    }
    int m_suspended;
    bool m_changed_while_suspended;
    /// <summary>Adds the items not in the set yet, in order.</summary>
    public void AddRange(System.Collections.Generic.IEnumerable<T> items)
    {
      foreach (var item in items.ToList()) Add(item);
    }
    /// <summary>Removes the items.</summary>
    public void RemoveRange(System.Collections.Generic.IEnumerable<T> items)
    {
      foreach (var item in items.ToList()) Remove(item);
    }
    /// <summary>Holds back change reports until ResumeNotifications; then one reset is reported if anything changed.</summary>
    public void SuspendNotifications() { m_suspended++; }
    public void ResumeNotifications() { ResumeNotifications(true); }
    /// <summary>As ResumeNotifications; without report, the changes held back are dropped.</summary>
    internal void ResumeNotifications(bool report)
    {
      if (m_suspended > 0 && --m_suspended == 0 && !report)
        m_changed_while_suspended = false;
      if (m_suspended == 0 && m_changed_while_suspended)
      {
        m_changed_while_suspended = false;
        OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
      }
    }
    protected override void OnCollectionChanged(NotifyCollectionChangedEventArgs e)
    {
      if (m_suspended > 0) { m_changed_while_suspended = true; return; }
      base.OnCollectionChanged(e);
    }
    /// <summary>Orders the items by the key.</summary>
    public void Sort<TKey>(Func<T, TKey> keySelector, bool descending)
    {
      var sorted = (descending ? this.OrderByDescending(keySelector) : this.OrderBy(keySelector)).ToList();
      for (int i = 0; i < sorted.Count; i++)
      {
        int from = IndexOf(sorted[i]);
        if (from != i) Move(from, i);
      }
    }
  }
}
