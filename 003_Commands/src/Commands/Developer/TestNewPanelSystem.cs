/*
 * Floats two dock bars, or shows them again if they are still alive. The first is a panel
 * collection built by CreateCollection; the second is a toolbar sidebar built from the main
 * toolbar group. Each dock bar id is cached in a field, so a later run shows the existing bar
 * instead of building a new one. A bar is rebuilt only when its id is empty or no longer in use.
 * TestNewPanelSystemPanel hosts a collection made by the same CreateCollection and forwards its
 * panel callbacks to it.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
    public class TestNewPanelSystem : Command
    {
      public TestNewPanelSystem()
      {
        
      }

      public override string EnglishName
      {
        get { return "TestNewPanelSystem"; }
      }

      /// <summary>
      /// Guid.Empty until a Float succeeds; afterwards the stored id lets the next run reuse the
      /// bar.
      /// </summary>
      Guid _panelId = Guid.Empty;
      Guid _sideBarId = Guid.Empty;
      protected override Result RunCommand(RhinoDoc doc, RunMode mode)
      {
        if (_panelId == Guid.Empty || !Rhino.UI.Panels.DockBarIdInUse(_panelId))
        {
          TestNewPanelSystemPanel.Register();
          TestMultiDocPanel.RegisterPanel();
          var collection = CreateCollection(doc);
          // The id is stored only when Float returns true, so a null collection or a failed Float
          // leaves _panelId empty and the next run builds again.
          if (collection?.Float(doc.RuntimeSerialNumber) == true)
          {
            _panelId = collection.DockBarId;
          }
        }
        else
        {
          Rhino.UI.TabPanels.TabPanelDockBar.Show(_panelId);
        }

        if (_sideBarId == Guid.Empty || !Rhino.UI.Panels.DockBarIdInUse(_sideBarId))
        {
          Rhino.UI.RuiIo.RuiToolBarGroup mainGroup;
          // TryGetValue leaves mainGroup null when the main group id is missing, which sends
          // control to the listing branch.
          Rhino.UI.RuiIo.RuiDefaultRui.File.ToolBarGroups.Collection.TryGetValue(Rhino.UI.RuiIo.RuiDefaultRui.MainToolBarGroupId, out mainGroup);
          if (null != mainGroup)
          {
            var collection = new Rhino.UI.TabPanels.TabPanelCollection(doc?.RuntimeSerialNumber ?? 0, Rhino.UI.TabPanels.TabPanelCollecitonType.ToolBar) { Name = "Test Sidebar" };           
            collection.AddToolBarGroup(mainGroup);
            // Offsets the sidebar 25 units right of and below the pointer, so a pointer at (100,
            // 200) gives (125, 225), before converting to OS screen coordinates.
            var pt = new Eto.Drawing.PointF((float)Eto.Forms.Mouse.Position.X + 25, (float)Eto.Forms.Mouse.Position.Y + 25);
            pt = Rhino.UI.TabPanels.TabPanels.ToOSScreenPoint(pt);
            if (collection.Float(doc?.RuntimeSerialNumber ?? 0, pt, new Eto.Drawing.Size(154, 280)))
              _sideBarId = collection.DockBarId;
          }
          else
          {            
            // Without a main group nothing is floated and _sideBarId stays empty. Instead every
            // toolbar group is printed as a 1-based counter, its key and its text.
            int i = 0;
            foreach (var tbGroup in Rhino.UI.RuiIo.RuiDefaultRui.File.ToolBarGroups.Collection)
            {
              RhinoApp.WriteLine($"{++i}->{tbGroup.Key}->{tbGroup.Value.Text.Text}");
            }
          }
        }
        else
        {
          Rhino.UI.TabPanels.TabPanelDockBar.Show(_sideBarId);
        }
        return Result.Success;
      }

      /// <summary>
      /// The Standard toolbar group is added only when the default RUI file exists and contains it.
      /// Layers is made the selected tab, and the caller decides whether to float the result.
      /// </summary>
      internal static Rhino.UI.TabPanels.TabPanelCollection CreateCollection(Rhino.RhinoDoc doc)
      {
        var collection = new Rhino.UI.TabPanels.TabPanelCollection(doc?.RuntimeSerialNumber ?? 0, Rhino.UI.TabPanels.TabPanelCollecitonType.Panel) { Name = "New Panel Collection" };
        collection.AddTabPanel(Rhino.UI.PanelIds.Layers);
        collection.AddTabPanel(typeof(Rhino.UI.ObjectProperties.UserStringsPanelControl).GUID);
        collection.AddTabPanel(typeof(MultiDocPanel));
        Rhino.UI.RuiIo.RuiToolBarGroup standardToolBarGroup = null;
        Rhino.UI.RuiIo.RuiDefaultRui.File?.ToolBarGroups.Collection.TryGetValue(Rhino.UI.RuiIo.RuiDefaultRui.StandardToolBarGroupId, out standardToolBarGroup);
        if (null != standardToolBarGroup)
        {
          collection.AddToolBarGroup(standardToolBarGroup);
        }
        collection.SelectedItemId = Rhino.UI.PanelIds.Layers;

        return collection; // Use collection.Float() to make it a floating panel
      }
    }

  [System.Runtime.InteropServices.Guid("515A9E01-95B9-4ACA-BC58-01D987338B50")]
  public class TestNewPanelSystemPanel : Eto.Forms.Scrollable, Rhino.UI.IPanel
  {
    private Rhino.UI.TabPanels.TabPanelCollection _collection;
    public TestNewPanelSystemPanel()
    {
      // Keeps the collection in _collection so the IPanel callbacks below can forward to it; the
      // collection is built for whatever document is active at construction.
      Content = (_collection = TestNewPanelSystem.CreateCollection(Rhino.RhinoDoc.ActiveDoc)).Control;
    }

    static bool _register = true;
    internal static void Register()
    {
      if (_register)
      {
        _register = false;             
      }
    }
    /// <summary>
    /// Each IPanel callback passes its arguments unchanged to the hosted collection.
    /// </summary>
    public void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
    {
      _collection?.PanelClosing(documentSerialNumber, onCloseDocument);
    }

    public void PanelHidden(uint documentSerialNumber, Rhino.UI.ShowPanelReason reason)
    {
      _collection?.PanelHidden(documentSerialNumber, reason);
    }

    public void PanelShown(uint documentSerialNumber, Rhino.UI.ShowPanelReason reason)
    {
      _collection?.PanelShown(documentSerialNumber, reason);
    }
  }
}
