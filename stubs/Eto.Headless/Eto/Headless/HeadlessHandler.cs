// Headless Eto platform: the one handler behind every Eto widget. It keeps the values set on it,
// raises the widget's On<Name>Changed callback when a value changes, and shows windows and
// dialogs without drawing them: Show/ShowModal raise Shown, give HeadlessPlatform.Showing a
// chance to drive the window, and return at once (ShowModal once the work the dialog set going ends).
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Reflection;
using System.Threading.Tasks;
using Eto.Forms;

namespace Eto.Headless
{
  public class HeadlessHandler
  {
    readonly Dictionary<string, object> _values = new Dictionary<string, object>();
    static Screen s_screen;

    /// <summary>The widget this handler belongs to (none for message boxes and shared handlers).</summary>
    public Widget Widget { get; private set; }

    /// <summary>The Eto handler interface this handler implements.</summary>
    public Type HandlerType { get; internal set; }

    /// <summary>A value set on the handler, or the default it answers.</summary>
    public object Get(string name, Type type)
    {
      object value;
      lock (_values)
        if (_values.TryGetValue(name, out value)) return value;
      switch (name)
      {
        case "Enabled": case "Visible": return true;
        case "SelectedIndex": return -1;
        // as on a native platform, a container loads its controls when it loads
        case "RecurseToChildren": return true;
        case "VisualControls":
          if (Widget is Eto.Forms.Container container) return container.Controls;
          break;
        case "ID": return null;
        // the platform has one screen, of a common size, and every window is on it
        case "PrimaryScreen": case "Screen":
          if (type == typeof(Screen)) return s_screen ?? (s_screen = new Screen());
          break;
        case "Screens":
          if (type == typeof(IEnumerable<Screen>)) return new[] { (Screen)Get("PrimaryScreen", typeof(Screen)) };
          break;
        case "Bounds": case "WorkingArea": case "RealBounds": case "RealWorkingArea":
          if (HandlerType == typeof(Screen.IHandler)) return new Drawing.RectangleF(0, 0, 1920, 1080);
          break;
        case "Scale": case "RealScale": case "LogicalPixelSize":
          if (HandlerType == typeof(Screen.IHandler)) return 1f;
          break;
        case "BitsPerPixel":
          if (HandlerType == typeof(Screen.IHandler)) return 32;
          break;
        case "IsPrimary":
          if (HandlerType == typeof(Screen.IHandler)) return true;
          break;
        case "Width": return ((Drawing.Size)Get("Size", typeof(Drawing.Size))).Width;
        case "Height": return ((Drawing.Size)Get("Size", typeof(Drawing.Size))).Height;
        // a grid's selected items are the items of its data store at its selected rows
        case "SelectedItems":
          if (type == typeof(IEnumerable<object>) && Get("DataStore", typeof(object)) is System.Collections.IEnumerable store)
          {
            var items = new List<object>();
            foreach (var item in store) items.Add(item);
            var selected = new List<object>();
            foreach (var row in (IEnumerable<int>)Get("SelectedRows", typeof(IEnumerable<int>)))
              if (row >= 0 && row < items.Count) selected.Add(items[row]);
            return selected;
          }
          break;
      }
      // a control answers the system font until one is set, and a font its family, as on a real platform
      if (type == typeof(Drawing.Font) || type == typeof(Drawing.FontFamily))
      {
        value = type == typeof(Drawing.Font) ? (object)new Drawing.Font(Drawing.SystemFont.Default) : new Drawing.FontFamily(Drawing.FontFamilies.SansFamilyName);
        lock (_values) _values[name] = value;
        return value;
      }
      return DefaultOf(type);
    }

    /// <summary>Sets a value as the platform would, raising the widget's On<Name>Changed when it changes.</summary>
    public void Set(string name, object value)
    {
      // As native lists do, an index past a list's items selects nothing.
      if (name == "SelectedIndex" && value is int index && Widget is Eto.Forms.ListControl list
          && (index < -1 || index >= System.Linq.Enumerable.Count(list.DataStore ?? new object[0])))
        value = -1;
      object old;
      bool had;
      lock (_values)
      {
        had = _values.TryGetValue(name, out old);
        _values[name] = value;
      }
      if (name == "Width" || name == "Height")
      {
        var size = (Drawing.Size)Get("Size", typeof(Drawing.Size));
        if (name == "Width") size.Width = (int)value; else size.Height = (int)value;
        Set("Size", size);
        return;
      }
      if (had ? Equals(old, value) : value == null) return;
      // as a native radio button does, one checked unchecks the others of its group first
      if (name == "Checked" && true.Equals(value) && Get("Group", typeof(List<RadioButton>)) is List<RadioButton> group)
        foreach (var other in group) if (other != Widget && other.Checked) other.Checked = false;
      // a segmented button tells of a new selection through the callback of its selected indexes
      if (!Raise("On" + name + "Changed", EventArgs.Empty) && name == "SelectedIndex") Raise("OnSelectedIndexesChanged", EventArgs.Empty);
    }

    /// <summary>Calls the widget's callback of that name (as a native control does when the user acts).</summary>
    public bool Raise(string callbackName, EventArgs e)
    {
      var source = Widget as ICallbackSource;
      var callback = source?.Callback;
      if (callback == null) return false;
      var method = callback.GetType().GetMethod(callbackName, BindingFlags.Public | BindingFlags.Instance);
      if (method == null || method.GetParameters().Length != 2) return false;
      if (!method.GetParameters()[1].ParameterType.IsInstanceOfType(e)) return false;
      try { method.Invoke(callback, new object[] { Widget, e }); }
      catch (TargetInvocationException ex) { System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw(); }
      return true;
    }

    protected object Dispatch(int index, object[] args)
    {
      var method = HandlerBuilder.Method(index);
      var name = method.Name;
      if (method.IsSpecialName && name.StartsWith("get_") && args.Length == 0) return Get(name.Substring(4), method.ReturnType);
      if (method.IsSpecialName && name.StartsWith("set_") && args.Length == 1)
      {
        if (name == "set_Widget") Widget = (Widget)args[0];
        else Set(name.Substring(4), args[0]);
        return null;
      }
      switch (name)
      {
        case "Show":
          if (args.Length == 0 && Widget is Window) { Open(false); return null; }
          break;
        case "ShowModal":
          Open(true);
          return null;
        case "ShowModalAsync":
          Open(true);
          return Task.FromResult(0);
        case "Close":
          if (Widget is Window) { Close(); return null; }
          break;
        case "ShowDialog":
          if (method.ReturnType == typeof(DialogResult)) return ShowDialog();
          break;
        case "Invoke":
        case "AsyncInvoke":
          if (args.Length == 1 && args[0] is Action) { ((Action)args[0])(); return null; }
          break;
        case "Create":
          // a font family knows its name, and a font its family, typeface, style and size
          if (HandlerType == typeof(Drawing.FontFamily.IHandler) && args.Length == 1 && args[0] is string familyName)
            _values["Name"] = familyName;
          if (HandlerType == typeof(Drawing.Font.IHandler)) CreateFont(args);
          if (args.Length >= 2 && args[0] is int && args[1] is int && typeof(Drawing.Image.IHandler).IsAssignableFrom(HandlerType))
            _values["Size"] = new Drawing.Size((int)args[0], (int)args[1]);
          // a radio button made with a controller joins the controller's group
          if (args.Length == 1 && args[0] is RadioButton controller)
          {
            var leader = (HeadlessHandler)controller.Handler;
            var group = leader.Get("Group", typeof(List<RadioButton>)) as List<RadioButton> ?? new List<RadioButton> { controller };
            group.Add((RadioButton)Widget);
            leader._values["Group"] = _values["Group"] = group;
          }
          break;
        case "TryGetObject":
          args[2] = null;
          return false;
        // a grid keeps its selected rows (one row unless it allows more)
        case "SelectRow":
          if (args.Length == 1 && args[0] is int row)
          {
            var rows = new List<int>();
            if ((bool)Get("AllowMultipleSelection", typeof(bool)))
              rows.AddRange((IEnumerable<int>)Get("SelectedRows", typeof(IEnumerable<int>)));
            rows.Remove(row);
            if (row >= 0) rows.Add(row);
            Set("SelectedRows", rows.ToArray());
            return null;
          }
          break;
        case "UnselectRow":
          if (args.Length == 1 && args[0] is int unselected)
          {
            var rows = new List<int>((IEnumerable<int>)Get("SelectedRows", typeof(IEnumerable<int>)));
            rows.RemoveAll(r => r == unselected);
            Set("SelectedRows", rows.ToArray());
            return null;
          }
          break;
        case "UnselectAll":
          if (args.Length == 0 && Get("SelectedRows", typeof(IEnumerable<int>)) is IEnumerable<int>)
          {
            Set("SelectedRows", new int[0]);
            return null;
          }
          break;
      }
      return DefaultOf(method.ReturnType);
    }

    /// <summary>Keeps what a font is made of; a system font is the platform's default sans-serif one.</summary>
    void CreateFont(object[] args)
    {
      var typeface = args[0] as Drawing.FontTypeface;
      var family = args[0] as Drawing.FontFamily ?? typeface?.Family ?? new Drawing.FontFamily(Drawing.FontFamilies.SansFamilyName);
      var style = args.Length == 4 ? (Drawing.FontStyle)args[2] : typeface?.FontStyle
        ?? (Drawing.SystemFont.Bold.Equals(args[0]) ? Drawing.FontStyle.Bold : Drawing.FontStyle.None);
      if (typeface == null)
      {
        var face = (HeadlessHandler)Platform.Instance.Create<Drawing.FontTypeface.IHandler>();
        face._values["Family"] = family;
        face._values["FontStyle"] = style;
        face._values["Name"] = style == Drawing.FontStyle.None ? "Regular" : style.ToString().Replace(",", "");
        typeface = new Drawing.FontTypeface(family, (Drawing.FontTypeface.IHandler)face);
      }
      _values["Family"] = family;
      _values["FamilyName"] = family.Name;
      _values["Typeface"] = typeface;
      _values["FontStyle"] = style;
      _values["FontDecoration"] = args[args.Length - 1];
      _values["Size"] = args[1] as float? ?? System.Drawing.SystemFonts.DefaultFont.SizeInPoints;
    }

    void Open(bool modal)
    {
      int atWork = PoolThreadsAtWork();
      _values["Visible"] = true;
      _values["IsOpen"] = true;
      // as a native window does, one shown for the first time loads its controls first
      if (Widget is Control && !_values.ContainsKey("LoadRaised"))
      {
        _values["LoadRaised"] = true;
        Raise("OnPreLoad", EventArgs.Empty);
        Raise("OnLoad", EventArgs.Empty);
        Raise("OnLoadComplete", EventArgs.Empty);
      }
      Raise("OnShown", EventArgs.Empty);
      HeadlessPlatform.OnShowing(new ShowingEventArgs(this, modal));
      // a modal dialog that set work going in other threads as it was shown (it closes itself when
      // the work ends) is waited for, the user-interface thread's work handled meanwhile; then, as a
      // modal window returns at once, what the code left open is closed as the user would
      if (modal) HandleWorkWhileOpen(atWork);
      if (modal && IsOpen) Close();
    }

    /// <summary>The pool's threads at work (on tasks, timers, posted callbacks).</summary>
    static int PoolThreadsAtWork()
    {
      System.Threading.ThreadPool.GetMaxThreads(out int max, out _);
      System.Threading.ThreadPool.GetAvailableThreads(out int available, out _);
      return max - available;
    }

    /// <summary>
    /// While the window is open and more pool threads are at work than before it was shown, handles the
    /// user-interface thread's work (its Windows Forms messages, where the work's progress is posted);
    /// a few quiet rounds let work just handed over begin, and what it posted last run.
    /// </summary>
    void HandleWorkWhileOpen(int atWorkBefore)
    {
      for (int quiet = 0; IsOpen && quiet < 5; )
      {
        System.Windows.Forms.Application.DoEvents();
        System.Threading.Thread.Sleep(10);
        quiet = PoolThreadsAtWork() > atWorkBefore ? 0 : quiet + 1;
      }
    }

    /// <summary>Whether the window is shown and not closed yet.</summary>
    public bool IsOpen => _values.ContainsKey("IsOpen") && (bool)_values["IsOpen"];

    void Close()
    {
      if (!IsOpen) return;
      var closing = new CancelEventArgs();
      Raise("OnClosing", closing);
      if (closing.Cancel) return;
      _values["IsOpen"] = false;
      _values["Visible"] = false;
      Raise("OnClosed", EventArgs.Empty);
    }

    DialogResult ShowDialog()
    {
      var e = new ShowingEventArgs(this, true) { Result = DefaultResult() };
      HeadlessPlatform.OnShowing(e);
      return e.Result is DialogResult ? (DialogResult)e.Result : DialogResult.None;
    }

    // A message box answers with its default button; other common dialogs are cancelled.
    DialogResult DefaultResult()
    {
      if (HandlerType != typeof(MessageBox.IHandler)) return DialogResult.Cancel;
      var buttons = (MessageBoxButtons)Get("Buttons", typeof(MessageBoxButtons));
      var yes = buttons == MessageBoxButtons.YesNo || buttons == MessageBoxButtons.YesNoCancel;
      switch ((MessageBoxDefaultButton)Get("DefaultButton", typeof(MessageBoxDefaultButton)))
      {
        case MessageBoxDefaultButton.No: return DialogResult.No;
        case MessageBoxDefaultButton.Cancel: return DialogResult.Cancel;
      }
      return yes ? DialogResult.Yes : DialogResult.Ok;
    }

    static object DefaultOf(Type type)
    {
      if (type == typeof(void)) return null;
      if (type == typeof(string)) return "";
      if (type.IsValueType) return Activator.CreateInstance(type);
      if (type.IsArray) return Array.CreateInstance(type.GetElementType(), 0);
      if (type.IsInterface && type.IsGenericType && type.GetGenericArguments().Length == 1
          && type.IsAssignableFrom(type.GetGenericArguments()[0].MakeArrayType()))
        return Array.CreateInstance(type.GetGenericArguments()[0], 0);
      return null;
    }
  }
}
