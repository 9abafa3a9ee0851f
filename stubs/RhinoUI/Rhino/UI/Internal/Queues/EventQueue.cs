// Stand-in for the host's named user-interface events: listeners registered by name, called when the event is invoked.
using System;
using System.Collections.Generic;

namespace Rhino.UI.Internal.Queues
{
  public class EventQueue
  {
    readonly Dictionary<string, List<Action>> m_listeners = new Dictionary<string, List<Action>>();

    public static EventQueue GlobalInstance { get; } = new EventQueue();

    /// <summary>Calls the action with the owner each time the event of the name is invoked.</summary>
    public void Listen<T>(string eventName, T owner, Action<T> action)
    {
      if (!m_listeners.TryGetValue(eventName, out var list))
        m_listeners[eventName] = list = new List<Action>();
      list.Add(() => action(owner));
    }

    public void Invoke(string eventName)
    {
      if (m_listeners.TryGetValue(eventName, out var list))
        foreach (var action in list.ToArray())
          action();
    }
  }
}
