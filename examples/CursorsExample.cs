// 012, the toolbar cursors: the host's stock cursors for dragging toolbar buttons (the class is
// the toolbar library's own, so it is reached by reflection here).
using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace Examples
{
  static class CursorsExample
  {
    public static void Run()
    {
      var system = typeof(Cursors).GetProperties().Select(p => (name: p.Name, cursor: (Cursor)p.GetValue(null))).ToList();
      var cursors = Type.GetType("Toolbars.ToolbarCursors, Toolbars", true);
      foreach (var property in cursors.GetProperties(BindingFlags.Public | BindingFlags.Static))
      {
        var cursor = (Cursor)property.GetValue(null);
        Console.WriteLine($"{property.Name}: handle {cursor.Handle}, the system's {system.First(s => s.cursor.Handle == cursor.Handle).name} cursor");
      }
    }
  }
}
