// Stand-in for the host's command-line view of a view model: each property marked with a
// RhinoNumber, RhinoInteger, RhinoToggle, RhinoEnum, RhinoString, RhinoStringList (the pick goes to
// its index property) or RhinoAction attribute becomes a command-line
// option, in the attributes' order; a picked option writes its value back to the property (or runs
// the property's command).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Rhino.Input.Custom;

namespace Rhino.UI
{
  public class CommandLineView
  {
    class Entry
    {
      public PropertyInfo Property; public RhinoCommandLineAttribute Attribute;
      public OptionDouble Number; public OptionInteger Integer; public OptionToggle Toggle; public object[] Choices;
    }
    readonly Dictionary<int, Entry> m_entries = new Dictionary<int, Entry>();

    public CommandLineView(object viewModel) { ViewModel = viewModel; }
    public object ViewModel { get; }

    IEnumerable<(PropertyInfo property, RhinoCommandLineAttribute attribute)> Marked()
    {
      return ViewModel.GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public)
        .Select(p => (p, p.GetCustomAttribute<RhinoCommandLineAttribute>(true)))
        .Where(x => x.Item2 != null).OrderBy(x => x.Item2.Order);
    }

    object Read(string propertyName)
    {
      if (string.IsNullOrEmpty(propertyName)) return null;
      return ViewModel.GetType().GetProperty(propertyName, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic)?.GetValue(ViewModel);
    }

    /// <summary>Puts the marked properties on the command line as options (properties with no value now are left out).</summary>
    public void BuildCommandLine(GetBaseClass get)
    {
      get.ClearCommandOptions();
      m_entries.Clear();
      foreach (var (property, attribute) in Marked())
      {
        var name = (Read(attribute.NameProperty) as string) ?? property.Name;
        var value = property.GetValue(ViewModel);
        var e = new Entry { Property = property, Attribute = attribute };
        int index;
        switch (attribute)
        {
          case RhinoNumberAttribute n:
            if (value == null) continue;
            e.Number = new OptionDouble(Convert.ToDouble(value), n.MinValue, n.MaxValue);
            index = get.AddOptionDouble(name, ref e.Number);
            break;
          case RhinoIntegerAttribute i:
            if (value == null) continue;
            e.Integer = new OptionInteger(Convert.ToInt32(value), i.MinValue, i.MaxValue);
            index = get.AddOptionInteger(name, ref e.Integer);
            break;
          case RhinoToggleAttribute t:
            if (value == null) continue;
            e.Toggle = new OptionToggle((bool)value, (Read(t.OffProperty) as string) ?? t.OffValue, (Read(t.OnProperty) as string) ?? t.OnValue);
            index = get.AddOptionToggle(name, ref e.Toggle);
            break;
          case RhinoEnumAttribute en:
            e.Choices = ((Read(en.ChoicesProperty) as IEnumerable)?.Cast<object>() ?? Enum.GetValues(en.EnumType).Cast<object>()).ToArray();
            var shown = (Read(en.ChoicesNamesProperty) as IEnumerable)?.Cast<object>().Select(o => o.ToString()).ToArray();
            if (shown == null || shown.Length != e.Choices.Length) shown = e.Choices.Select(o => o.ToString()).ToArray();
            // List values are single words on the command line.
            shown = shown.Select(s => new string(s.Where(char.IsLetterOrDigit).ToArray())).ToArray();
            index = get.AddOptionList(name, shown, Math.Max(0, Array.IndexOf(e.Choices, value)));
            break;
          case RhinoActionAttribute _:
            if (!(value is System.Windows.Input.ICommand command) || !command.CanExecute(null)) continue;
            index = get.AddOption(name);
            break;
          case RhinoStringAttribute _:
            var text = value as string ?? string.Empty;
            index = get.AddOptionString(name, ref text);
            break;
          case RhinoStringListAttribute sl:
            var strings = (value as IEnumerable)?.Cast<object>().Select(o => new string(o.ToString().Where(c => char.IsLetterOrDigit(c) || c == '_').ToArray())).ToArray();
            if (strings == null || strings.Length == 0) continue;
            var selected = Read(sl.SelectedIndexProperty);
            index = get.AddOptionList(name, strings, selected == null ? 0 : Math.Max(0, Math.Min(strings.Length - 1, Convert.ToInt32(selected))));
            e.Choices = strings;
            break;
          default:
            continue;
        }
        m_entries[index] = e;
      }
    }

    /// <summary>Asks for options until Enter: each picked option is written to the view model.</summary>
    public Commands.Result Run(GetOption get)
    {
      get.AcceptNothing(true);
      for (; ; )
      {
        BuildCommandLine(get);
        var res = get.Get();
        if (res == Input.GetResult.Option) { UpdateViewModel(get); continue; }
        if (res == Input.GetResult.Nothing) return Commands.Result.Success;
        return get.CommandResult();
      }
    }

    /// <summary>Runs the object getter with the view model's options until objects are picked; they come back in <paramref name="objects"/>.</summary>
    public Commands.Result Run(GetObject get, Func<GetObject, Input.GetResult> getter, out List<DocObjects.ObjRef> objects)
    {
      objects = new List<DocObjects.ObjRef>();
      for (; ; )
      {
        BuildCommandLine(get);
        var res = getter(get);
        if (res == Input.GetResult.Option) { UpdateViewModel(get); continue; }
        if (res == Input.GetResult.Object) objects.AddRange(get.Objects());
        return get.CommandResult();
      }
    }

    /// <summary>Writes the picked option's value to its property, or runs its command. False when the option is not one of the view's.</summary>
    public bool UpdateViewModel(GetBaseClass get)
    {
      var option = get.Option();
      if (option == null || !m_entries.TryGetValue(option.Index, out var e)) return false;
      switch (e.Attribute)
      {
        case RhinoNumberAttribute _: e.Property.SetValue(ViewModel, e.Number.CurrentValue); break;
        case RhinoIntegerAttribute _: e.Property.SetValue(ViewModel, e.Integer.CurrentValue); break;
        case RhinoToggleAttribute _: e.Property.SetValue(ViewModel, e.Toggle.CurrentValue); break;
        case RhinoEnumAttribute _:
          int k = option.CurrentListOptionIndex;
          if (k < 0 || k >= e.Choices.Length) return false;
          e.Property.SetValue(ViewModel, e.Choices[k]);
          break;
        case RhinoActionAttribute _:
          (e.Property.GetValue(ViewModel) as System.Windows.Input.ICommand)?.Execute(null);
          break;
        case RhinoStringAttribute _: e.Property.SetValue(ViewModel, option.StringOptionValue); break;
        case RhinoStringListAttribute sl:
          int n = option.CurrentListOptionIndex;
          if (n < 0 || n >= e.Choices.Length) return false;
          ViewModel.GetType().GetProperty(sl.SelectedIndexProperty, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic)?.SetValue(ViewModel, n);
          break;
      }
      return true;
    }
  }
}
