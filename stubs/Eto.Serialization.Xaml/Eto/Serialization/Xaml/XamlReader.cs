// Stand-in for Eto's XAML reader: it looks for the view's .xeto resource; no XAML is parsed here,
// so a view with no resource (all of them in this program) gets an exception saying so.
using System;
using System.Linq;

namespace Eto.Serialization.Xaml
{
  public static class XamlReader
  {
    public static T Load<T>(T instance) where T : Eto.Widget
    {
      var type = typeof(T);
      var name = type.Assembly.GetManifestResourceNames().FirstOrDefault(n => n.EndsWith(type.Name + ".xeto", StringComparison.Ordinal));
      if (name == null)
        throw new InvalidOperationException("No .xeto resource for " + type.FullName + ".");
      throw new NotSupportedException("XAML views are not read by this stand-in (" + name + ").");
    }
  }
}
