// Stand-in for the host's per-instance document event watcher: it tells its handlers of new and closed
// documents and of objects added and deleted, and, when made to, of those in headless documents too
// (which the static RhinoDoc events leave out).
using System;
using System.Collections.Generic;

namespace Rhino
{
  public sealed class EventWatcher : IDisposable
  {
    static readonly List<WeakReference<EventWatcher>> s_watchers = new List<WeakReference<EventWatcher>>();
    readonly bool m_include_headless;
    WeakReference<EventWatcher> m_self;

    public EventWatcher(bool includeHeadlessDocuments)
    {
      m_include_headless = includeHeadlessDocuments;
      m_self = new WeakReference<EventWatcher>(this);
      lock (s_watchers) s_watchers.Add(m_self);
    }

    public bool IncludeHeadlessDocuments => m_include_headless;
    public event EventHandler<DocumentEventArgs> NewDocument;
    public event EventHandler<DocumentEventArgs> CloseDocument;
    public event EventHandler<DocObjects.RhinoObjectEventArgs> AddRhinoObject;
    public event EventHandler<DocObjects.RhinoObjectEventArgs> DeleteRhinoObject;

    /// <summary>Stops the watcher: its handlers are told nothing more.</summary>
    public void Dispose()
    {
      lock (s_watchers) s_watchers.Remove(m_self);
      NewDocument = null; CloseDocument = null; AddRhinoObject = null; DeleteRhinoObject = null;
    }

    static void Each(RhinoDoc doc, Action<EventWatcher> tell)
    {
      EventWatcher[] live;
      lock (s_watchers)
      {
        var list = new List<EventWatcher>();
        s_watchers.RemoveAll(w => !w.TryGetTarget(out _));
        foreach (var w in s_watchers) if (w.TryGetTarget(out var x)) list.Add(x);
        live = list.ToArray();
      }
      foreach (var w in live)
        if (w.m_include_headless || !doc.IsHeadless) tell(w);
    }

    internal static void RaiseNew(RhinoDoc doc) { Each(doc, w => w.NewDocument?.Invoke(w, new DocumentEventArgs(doc))); }
    internal static void RaiseClose(RhinoDoc doc) { Each(doc, w => w.CloseDocument?.Invoke(w, new DocumentEventArgs(doc))); }
    internal static void RaiseAdd(RhinoDoc doc, DocObjects.RhinoObject obj) { Each(doc, w => w.AddRhinoObject?.Invoke(doc, new DocObjects.RhinoObjectEventArgs(obj))); }
    internal static void RaiseDelete(RhinoDoc doc, DocObjects.RhinoObject obj) { Each(doc, w => w.DeleteRhinoObject?.Invoke(doc, new DocObjects.RhinoObjectEventArgs(obj))); }
  }
}
