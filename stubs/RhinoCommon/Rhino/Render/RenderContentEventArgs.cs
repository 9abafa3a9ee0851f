// Stand-in for the host's render content event data.
using System;

namespace Rhino.Render
{
  public class RenderContentEventArgs : EventArgs
  {
    internal RenderContentEventArgs(RenderContent content) { Content = content; }
    public RenderContent Content { get; }
    public RhinoDoc Document => Content?.DocumentAssoc;
  }
}
