// Stand-in for the host's dock panel registry: registered panel types are created when opened
// (one instance per document for per-document panels) and told when they are shown or hidden;
// an opened Windows Forms or Eto panel is shown in a window of its own (the host's dock bar, which loads
// an Eto panel's controls as it is first shown), hidden when closed.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.UI
{
  public static class Panels
  {
    class Registration
    {
      public PlugIns.PlugIn PlugIn; public Type Type; public string Caption; public PanelType Kind;
      public readonly Dictionary<uint, object> Instances = new Dictionary<uint, object>();
      public readonly HashSet<uint> Visible = new HashSet<uint>();
      public readonly Dictionary<uint, System.Windows.Forms.Form> Windows = new Dictionary<uint, System.Windows.Forms.Form>();
      public readonly Dictionary<uint, Eto.Forms.Form> EtoWindows = new Dictionary<uint, Eto.Forms.Form>();
    }
    static readonly Dictionary<Guid, Registration> s_panels = new Dictionary<Guid, Registration>();

    /// <summary>Raised when a panel is shown, with the panel's id.</summary>
    public static event EventHandler<PanelEventArgs> Show;
    public static event EventHandler<PanelEventArgs> Closed;

    internal static Guid PanelId(Type type)
    {
      var attr = (System.Runtime.InteropServices.GuidAttribute)Attribute.GetCustomAttribute(type, typeof(System.Runtime.InteropServices.GuidAttribute));
      return attr == null ? type.GUID : new Guid(attr.Value);
    }

    public static void RegisterPanel(PlugIns.PlugIn plugIn, Type panelType, string caption, System.Drawing.Icon icon) { RegisterPanel(plugIn, panelType, caption, icon, PanelType.PerDoc); }
    public static void RegisterPanel(PlugIns.PlugIn plugIn, Type panelType, string caption, System.Drawing.Icon icon, PanelType panelType1)
    {
      if (panelType == null) throw new ArgumentNullException(nameof(panelType));
      // a panel registered again keeps its registration (and the documents it shows in)
      if (s_panels.TryGetValue(PanelId(panelType), out var registered) && registered.Type == panelType) return;
      s_panels[PanelId(panelType)] = new Registration { PlugIn = plugIn, Type = panelType, Caption = caption, Kind = panelType1 };
    }
    public static void RegisterPanel(PlugIns.PlugIn plugIn, Type panelType, string caption, System.Reflection.Assembly iconAssembly, string iconResourceId, PanelType panelType1)
    {
      RegisterPanel(plugIn, panelType, caption, (System.Drawing.Icon)null, panelType1);
    }
    public static void RegisterPanel(PlugIns.PlugIn plugIn, Type panelType, string caption, System.Drawing.Icon icon, string svgResourceId) { RegisterPanel(plugIn, panelType, caption, icon, PanelType.PerDoc); }

    /// <summary>The Eto style name of the host's dock panels.</summary>
    public static string EtoPanelStyleName => "RhinoPanelStyle";
    public static bool IsPanelRegistered(Guid panelId) { return s_panels.ContainsKey(panelId); }
    /// <summary>The registered panels' ids, in the order they were registered.</summary>
    internal static Guid[] GetRegisteredPanelIds() { return s_panels.Keys.ToArray(); }
    public static string GetCaption(Guid panelId) { return s_panels.TryGetValue(panelId, out var r) ? r.Caption : null; }
    public static Guid[] GetOpenPanelIds() { return s_panels.Where(kv => kv.Value.Visible.Count > 0).Select(kv => kv.Key).ToArray(); }

    static uint ActiveDocSerial(Registration r) { return r.Kind == PanelType.System ? 0 : RhinoDoc.ActiveDoc.RuntimeSerialNumber; }

    /// <summary>The panel object for the active document, created on first use.</summary>
    public static object GetPanel(Guid panelId) { return GetPanel(panelId, RhinoDoc.ActiveDoc.RuntimeSerialNumber); }
    public static object GetPanel(Guid panelId, uint documentSerialNumber)
    {
      if (!s_panels.TryGetValue(panelId, out var r)) return null;
      uint sn = r.Kind == PanelType.System ? 0 : documentSerialNumber;
      if (!r.Instances.TryGetValue(sn, out var panel))
      {
        var ctor = r.Type.GetConstructor(new[] { typeof(uint) });
        var docCtor = r.Type.GetConstructor(new[] { typeof(RhinoDoc) });
        panel = ctor != null ? ctor.Invoke(new object[] { documentSerialNumber })
          : docCtor != null ? docCtor.Invoke(new object[] { RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber) })
          : Activator.CreateInstance(r.Type, true);
        r.Instances[sn] = panel;
      }
      return panel;
    }
    /// <summary>The panels of the id created for the document (none when the id is not registered).</summary>
    public static object[] GetPanels(Guid panelId, RhinoDoc doc)
    {
      if (!s_panels.TryGetValue(panelId, out var r)) return new object[0];
      uint sn = r.Kind == PanelType.System ? 0 : doc?.RuntimeSerialNumber ?? 0;
      return r.Instances.TryGetValue(sn, out var panel) ? new[] { panel } : new object[0];
    }
    public static T GetPanel<T>(uint documentSerialNumber) where T : class { return GetPanel(PanelId(typeof(T)), documentSerialNumber) as T; }
    public static T GetPanel<T>(RhinoDoc doc) where T : class { return GetPanel<T>(doc?.RuntimeSerialNumber ?? 0); }

    public static void OpenPanel(Guid panelId) { OpenPanel(panelId, true); }
    public static void OpenPanel(Guid panelId, bool makeSelectedPanel)
    {
      if (!s_panels.TryGetValue(panelId, out var r)) return;
      uint sn = ActiveDocSerial(r);
      var panel = GetPanel(panelId, RhinoDoc.ActiveDoc.RuntimeSerialNumber);
      if (r.Visible.Add(sn))
      {
        ShowWindow(panelId, r, sn, panel as System.Windows.Forms.Control);
        ShowEtoWindow(panelId, r, sn, panel as Eto.Forms.Control);
        (panel as IPanel)?.PanelShown(RhinoDoc.ActiveDoc.RuntimeSerialNumber, ShowPanelReason.Show);
        Show?.Invoke(null, new PanelEventArgs(panelId, RhinoDoc.ActiveDoc.RuntimeSerialNumber));
      }
    }
    /// <summary>Shows the panel's control in its window, made on first use (none for a control placed elsewhere);
    /// closing the window closes the panel.</summary>
    static void ShowWindow(Guid panelId, Registration r, uint sn, System.Windows.Forms.Control control)
    {
      if (control == null) return;
      if (!r.Windows.TryGetValue(sn, out var window))
      {
        if (control.Parent != null) return;
        window = new System.Windows.Forms.Form { Text = r.Caption, ShowInTaskbar = false };
        control.Dock = System.Windows.Forms.DockStyle.Fill;
        window.Controls.Add(control);
        window.FormClosing += (s, e) =>
        {
          if (e.CloseReason != System.Windows.Forms.CloseReason.UserClosing) return;
          e.Cancel = true;
          ClosePanel(panelId);
        };
        r.Windows[sn] = window;
      }
      window.Show();
    }
    /// <summary>Shows the Eto panel in an Eto window of its own, made on first use (none for a control placed elsewhere);
    /// closing the window closes the panel.</summary>
    static void ShowEtoWindow(Guid panelId, Registration r, uint sn, Eto.Forms.Control control)
    {
      if (control == null) return;
      if (!r.EtoWindows.TryGetValue(sn, out var window))
      {
        if (control.Parent != null) return;
        window = new Eto.Forms.Form { Title = r.Caption, ShowInTaskbar = false, Content = control };
        window.Closing += (s, e) => { e.Cancel = true; ClosePanel(panelId); };
        r.EtoWindows[sn] = window;
      }
      window.Show();
    }
    public static Guid OpenPanel(Guid dockBarId, Guid panelId, bool makeSelectedPanel) { OpenPanel(panelId, makeSelectedPanel); return dockBarId; }
    public static void OpenPanel(Type panelType) { OpenPanel(PanelId(panelType)); }
    public static Guid PanelDockBar(Guid panelId) { return IsPanelVisible(panelId) ? panelId : Guid.Empty; }
    /// <summary>The dock bars of floating containers (Rhino.UI's TabPanelCollection.Float), while their window is open.</summary>
    internal static readonly HashSet<Guid> FloatingDockBars = new HashSet<Guid>();
    /// <summary>True for the dock bar of a floating container, or of an open panel.</summary>
    public static bool DockBarIdInUse(Guid dockBarId) { return FloatingDockBars.Contains(dockBarId) || PanelDockBar(dockBarId) != Guid.Empty; }

    public static void ClosePanel(Guid panelId)
    {
      if (!s_panels.TryGetValue(panelId, out var r)) return;
      uint sn = ActiveDocSerial(r);
      if (r.Visible.Remove(sn) && r.Instances.TryGetValue(sn, out var panel))
      {
        if (r.Windows.TryGetValue(sn, out var window)) window.Hide();
        if (r.EtoWindows.TryGetValue(sn, out var etoWindow)) etoWindow.Visible = false;
        (panel as IPanel)?.PanelHidden(RhinoDoc.ActiveDoc.RuntimeSerialNumber, ShowPanelReason.Hide);
        Closed?.Invoke(null, new PanelEventArgs(panelId, RhinoDoc.ActiveDoc.RuntimeSerialNumber));
      }
    }
    public static void ClosePanel(Type panelType) { ClosePanel(PanelId(panelType)); }
    public static bool IsPanelVisible(Guid panelId) { return IsPanelVisible(panelId, false); }
    public static bool IsPanelVisible(Guid panelId, bool isSelectedTab)
    {
      return s_panels.TryGetValue(panelId, out var r) && r.Visible.Contains(ActiveDocSerial(r));
    }
    public static bool IsPanelVisible(Type panelType) { return IsPanelVisible(PanelId(panelType)); }
    public static void ChangePanelIcon(Type panelType, System.Drawing.Icon icon) { }
    public static void ChangePanelIcon(Type panelType, string iconFullPath) { }
  }
}
