// Stand-in for the host's scope that takes one handler off an observable set's change event until it ends.
using System;
using System.Collections.Specialized;
using System.ComponentModel;

namespace Rhino.Runtime.Notifications
{
  public sealed class SuspendCollectionChangedEventHandler<T> : IDisposable where T : INotifyPropertyChanged
  {
    readonly NotifyCollectionChangedEventHandler m_handler;
    readonly TrulyObservableOrderedSet<T> m_set;
    readonly bool m_notifyOnResume;
    bool m_changed;

    /// <param name="notifyOnResume">When the scope ends, the handler is called once with a reset if the set changed meanwhile.</param>
    public SuspendCollectionChangedEventHandler(NotifyCollectionChangedEventHandler handler, TrulyObservableOrderedSet<T> set, bool notifyOnResume)
    {
      m_handler = handler;
      m_set = set;
      m_notifyOnResume = notifyOnResume;
      if (m_set == null) return;
      m_set.CollectionChanged -= m_handler;
      m_set.CollectionChanged += OnChanged;
    }

    void OnChanged(object sender, NotifyCollectionChangedEventArgs e) { m_changed = true; }

    public void Dispose()
    {
      if (m_set == null) return;
      m_set.CollectionChanged -= OnChanged;
      m_set.CollectionChanged += m_handler;
      if (m_notifyOnResume && m_changed)
        m_handler?.Invoke(m_set, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
    }
  }
}
