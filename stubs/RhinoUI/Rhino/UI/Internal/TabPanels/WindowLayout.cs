// Stand-in for the host's window layout: a named arrangement of the main window's panels and toolbars (kept as the text of its file; windows are not drawn here).
using System;

namespace Rhino.UI.Internal.TabPanels
{
  public class WindowLayout
  {
    internal WindowLayout(string name, string content)
    {
      Name = name;
      Content = content;
    }

    public Guid Id { get; } = Guid.NewGuid();
    public string Name { get; }
    /// <summary>The layout as its file holds it.</summary>
    public string Content { get; private set; }

    /// <summary>Stores the main window's arrangement now (the current layout's) as this layout's.</summary>
    public bool WriteCurrentLayout(RhinoDoc doc)
    {
      Content = WindowLayouts.CurrentContent;
      return true;
    }

    /// <summary>Makes this the layout of the main window (the window is not drawn, so it only becomes the current one).</summary>
    public bool Restore(RhinoDoc doc, Eto.Forms.Control parent, bool quiet)
    {
      WindowLayouts.Current = this;
      return true;
    }
  }
}
