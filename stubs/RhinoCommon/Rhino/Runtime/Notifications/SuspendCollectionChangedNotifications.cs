// Stand-in for the host's scope that holds back an observable set's change reports until it ends.
using System;
using System.ComponentModel;

namespace Rhino.Runtime.Notifications
{
  public sealed class SuspendCollectionChangedNotifications<T> : IDisposable where T : INotifyPropertyChanged
  {
    readonly TrulyObservableOrderedSet<T> m_set;
    readonly bool m_notifyOnResume;

    /// <param name="notifyOnResume">When the scope ends, one reset is reported if anything changed; otherwise nothing is.</param>
    public SuspendCollectionChangedNotifications(TrulyObservableOrderedSet<T> set, bool notifyOnResume)
    {
      m_set = set;
      m_notifyOnResume = notifyOnResume;
      m_set?.SuspendNotifications();
    }

    public void Dispose() { m_set?.ResumeNotifications(m_notifyOnResume); }
  }
}
