// Stand-in for the host's containers as its public container API gives them: a container made for a document, with tabs
// for panels and toolbar groups, floating in a window of its own; and containers made from the toolbar groups of a
// toolbar file.
using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Forms;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.IO;

namespace Rhino.UI.TabPanels
{
  public class TabPanelCollection
  {
    readonly uint m_document_serial_number;
    readonly TabControl m_tabs = new TabControl();
    readonly Dictionary<Guid, TabPage> m_pages = new Dictionary<Guid, TabPage>();

    /// <summary>An empty container for the document, not shown until it floats.</summary>
    public TabPanelCollection(uint documentSerialNumber, TabPanelCollecitonType type)
    {
      m_document_serial_number = documentSerialNumber;
    }

    public string Name { get; set; }
    /// <summary>The dock bar holding the container; empty until it floats.</summary>
    public Guid DockBarId { get; private set; }
    /// <summary>The tabs, one per panel or toolbar.</summary>
    public Control Control => m_tabs;

    /// <summary>A tab for the registered panel, showing the panel object of the container's document; false for a
    /// panel not registered or already in the container.</summary>
    public bool AddTabPanel(Guid panelId)
    {
      if (!Panels.IsPanelRegistered(panelId) || m_pages.ContainsKey(panelId))
        return false;
      return Add(panelId, Panels.GetCaption(panelId), Panels.GetPanel(panelId, m_document_serial_number) as Control);
    }
    public bool AddTabPanel(Type panelType) { return AddTabPanel(Panels.PanelId(panelType)); }

    /// <summary>A tab per toolbar of the group (the stand-in draws no toolbar buttons); false when none was added.</summary>
    public bool AddToolBarGroup(RuiIo.RuiToolBarGroup group)
    {
      var added = false;
      foreach (var toolbar in group.Group.ToolBars)
        added |= !m_pages.ContainsKey(toolbar.Id) && Add(toolbar.Id, toolbar.Name.GetText(), null);
      return added;
    }

    bool Add(Guid id, string text, Control content)
    {
      var page = new TabPage { Text = text, Content = content };
      m_pages[id] = page;
      m_tabs.Pages.Add(page);
      return true;
    }

    /// <summary>The panel or toolbar id of the selected tab; setting an id the container lacks changes nothing.</summary>
    public Guid SelectedItemId
    {
      get { return m_pages.FirstOrDefault(p => p.Value == m_tabs.SelectedPage).Key; }
      set { if (m_pages.TryGetValue(value, out var page)) m_tabs.SelectedPage = page; }
    }

    /// <summary>Shows the container in a floating window of its own with a new dock bar; false when it floats already,
    /// holds no tab, or the document is not open.</summary>
    public bool Float(uint documentSerialNumber) { return Float(documentSerialNumber, null, null); }
    /// <summary>As Float, with the window at the screen point and of the client size.</summary>
    public bool Float(uint documentSerialNumber, Eto.Drawing.PointF location, Eto.Drawing.Size size) { return Float(documentSerialNumber, (Eto.Drawing.PointF?)location, (Eto.Drawing.Size?)size); }

    bool Float(uint documentSerialNumber, Eto.Drawing.PointF? location, Eto.Drawing.Size? size)
    {
      if (DockBarId != Guid.Empty || m_pages.Count == 0 || RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber) == null)
        return false;
      var window = new Form { Title = Name, Content = m_tabs };
      if (location.HasValue)
        window.Location = Eto.Drawing.Point.Round(location.Value);
      if (size.HasValue)
        window.ClientSize = size.Value;
      DockBarId = Guid.NewGuid();
      TabPanelDockBar.Add(DockBarId, window);
      window.Closed += (sender, e) => PanelClosing(documentSerialNumber, false);
      window.Show();
      PanelShown(documentSerialNumber, ShowPanelReason.Show);
      return true;
    }

    /// <summary>The panel notifications, passed on to each panel in the container.</summary>
    public void PanelShown(uint documentSerialNumber, ShowPanelReason reason) { foreach (var panel in ContainedPanels()) panel.PanelShown(documentSerialNumber, reason); }
    public void PanelHidden(uint documentSerialNumber, ShowPanelReason reason) { foreach (var panel in ContainedPanels()) panel.PanelHidden(documentSerialNumber, reason); }
    public void PanelClosing(uint documentSerialNumber, bool onCloseDocument) { foreach (var panel in ContainedPanels()) panel.PanelClosing(documentSerialNumber, onCloseDocument); }
    IEnumerable<IPanel> ContainedPanels() { return m_pages.Values.Select(p => p.Content).OfType<IPanel>().ToList(); }

    /// <summary>A container per visible group of the file, a toolbar tab per toolbar of the group; the toolbars are
    /// recorded as shown for the document.</summary>
    public static IList<Internal.TabPanels.TabPanelCollection> CollectionsFromVisibleGroups(RhinoDoc doc, RuiFile file)
    {
      var list = new List<Internal.TabPanels.TabPanelCollection>();
      if (doc == null || file == null || !UIInstance.TryGetNewOrExistingInstance(doc.RuntimeSerialNumber, out var instance))
        return list;
      foreach (var group in file.Groups.Where(g => g.Visible))
      {
        var container = new Internal.TabPanels.TabPanelCollection(group.Id, group.Name.GetText());
        container.Items.Clear();
        foreach (var toolbar in group.ToolBars)
        {
          container.Items.Add(new TabPanelCollectionItem(toolbar.Id, toolbar.Name.GetText(), true));
          if (!instance.ShownToolBars.Exists(t => t.Id == toolbar.Id))
            instance.ShownToolBars.Add(new ToolBarController(file, toolbar));
        }
        instance.History.Add("Show group '" + group.Name.GetText() + "'");
        list.Add(container);
      }
      return list;
    }
  }
}
