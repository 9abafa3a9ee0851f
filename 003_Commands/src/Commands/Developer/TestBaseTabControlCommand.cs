/*
 * Opens one floating test window that exercises the tab-panel control at all four dock positions.
 * RunCommand creates the TestForm once and reuses it through the static _testForm field, and the
 * form clears that field when it closes so the next run builds a new one. The form's ContentPanel
 * nests splitters around a central text area, with a TabContainer above, left, right and below it.
 * Each TabContainer places a ContentTabs strip of three tabs beside or above that strip's
 * SelectedTabContent panel. When the selection changes, the strip swaps the selected ContentTab's
 * lazily built label into that panel.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Eto.Drawing;
using Eto.Forms;
using Rhino.UI.Controls;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.Controls;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestBaseTabControlCommand : Rhino.Commands.Command
  {
    public override string EnglishName => "TestBaseTabControl";

    private class TestForm : FloatingForm
    {
      public TestForm()
      {
        Title = "Tab Control Test";
        // ContentPanel builds the whole splitter layout in its constructor, so the form is
        // complete before RunCommand calls Show.
        Content = new ContentPanel();

        Size = new Size(800, 600);
        BackgroundColor = TabPanelColors.FrameBackgroundColor;
      }

      protected override void OnClosed(EventArgs e)
      {
        base.OnClosed(e);
        // Clearing the shared field makes RunCommand create a new form next time instead of
        // calling Show on a closed one.
        _testForm = null;
      }
    }

    private class ContentPanel : Panel
    {
      public ContentPanel()
      {
        var innerPanel = new Panel { Padding = 0, Content = new TextArea() };
        innerPanel.UseRhinoStyle();

        // The outer vertical splitter fixes the size of the top container, the next one fixes the
        // bottom container, and the two horizontal splitters fix the left and right containers, so
        // resizing the window grows only the central text area.
        var splitter = new Splitter
        {
          Orientation = Orientation.Vertical,
          FixedPanel = SplitterFixedPanel.Panel1,
          Panel1 = new TabContainer(ControlBarDockLocation.Top),
          Panel2 = new Splitter
          {
            Orientation = Orientation.Vertical,
            FixedPanel = SplitterFixedPanel.Panel2,
            Panel1 = new Splitter
            {
              Orientation = Orientation.Horizontal,
              FixedPanel = SplitterFixedPanel.Panel1,
              Panel1 = new TabContainer(ControlBarDockLocation.Left),
              Panel2 = new Splitter
              {
                Orientation = Orientation.Horizontal,
                FixedPanel = SplitterFixedPanel.Panel2,
                Panel1 = innerPanel,
                Panel2 = new TabContainer(ControlBarDockLocation.Right),
              }
            },
            Panel2 = new TabContainer(ControlBarDockLocation.Bottom)
          }
        };

        // A single row whose cell and height both scale lets the splitter fill the form inside a
        // 4-pixel padding.
        var layout = new TableLayout
        {
          Padding = 4,
          Spacing = Size.Empty,
          Rows =
          {
            new TableRow(new TableCell(splitter, true)) { ScaleHeight = true }
          }
        };

        Content = layout;
      }

      class TabContainer : Panel
      {
        public TabContainer(ControlBarDockLocation dockLocation)
        {
          Padding = 0;
          var tabStrip = new ContentTabs(dockLocation);
          var layout = new TableLayout
          {
            Padding = 0,
            Spacing = Size.Empty,
          };

          // Left and right strips share a row with their content, with the strip first on the left
          // and last on the right, and that row stretches to full height. Any other location,
          // Bottom included, stacks the strip row above the content row.
          switch (dockLocation)
          {
            case ControlBarDockLocation.Left:
              layout.Rows.Add(new TableRow(tabStrip, tabStrip.SelectedTabContent) { ScaleHeight = true });
              break;
            case ControlBarDockLocation.Right:
              layout.Rows.Add(new TableRow(tabStrip.SelectedTabContent, tabStrip) { ScaleHeight = true });
              break;
            default:
              layout.Rows.Add(new TableRow(new TableCell(tabStrip, true)));
              layout.Rows.Add(new TableRow(new TableCell(tabStrip.SelectedTabContent, true)));
              break;
          }

          Content = layout;
        }
      }

      class ContentTab : BaseTabControlItem
      {
        Control _content;
        public ContentTab(string text, string resourceId)
        {
          Text = text;
          ToolTip = text + " tool-tip";
          Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(resourceId, Rhino.UI.Internal.TabPanels.Drawing.TabIconSize);
        }

        public Control Content
        {
          get
          {
            // The centered label table is built on first access and cached, so returning to a tab
            // shows the same control instance. The null rows and cells around the label pad it on
            // every side.
            if (_content == null)
            {
              _content = new TableLayout
              {
                Rows =
                {
                  null,
                  new TableRow(null, new Label { Text = Text }, null),
                  null
                }
              };
            }
            return _content;
          }
        }
      }

      class ContentTabs : BaseTabControl
      {
        public ContentTabs(ControlBarDockLocation dockLocation)
          : base(true, false, false, false)
        {
          DockLocation = dockLocation;
          Add(new ContentTab("Properties", Rhino.Resources.ResourceIds.PropertiesSvg));
          Add(new ContentTab("Options", Rhino.Resources.ResourceIds.StandardStandardToolsOptionsSvg));
          Add(new ContentTab("Layers", Rhino.Resources.ResourceIds.LayerSvg));

          SelectedTabContent = new BasePanel(false) { Padding = 0 };
          SelectedTabContent.UseRhinoStyle();

          // The content panel gets a fixed extent across the strip's axis: 80 wide on the left, 60
          // wide on the right, and 40 high for top and bottom.
          switch (dockLocation)
          {
            case ControlBarDockLocation.Left:
              SelectedTabContent.Width = 80;
              break;
            case ControlBarDockLocation.Right:
              SelectedTabContent.Width = 60;
              break;
            default:
              SelectedTabContent.Height = 40;
              break;
          }

          // The handler is attached before the first tab is selected, so that selection goes
          // through the same path as later ones. An item that is not a ContentTab clears the panel
          // to null.
          SelectedItemChanged += (s, e) => SelectedTabContent.Content = (SelectedItem as ContentTab)?.Content;
          SelectedItemIndex = 0;
        }

        public Panel SelectedTabContent { get; }
      }
    }

    private static TestForm _testForm;    // This is just for example, there's only one command instance

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // A new form is created only when none is open; otherwise the existing one is shown again.
      if (_testForm == null)
      {
        _testForm = new TestForm
        {
          Owner = RhinoEtoApp.MainWindow,
        };
      }
      _testForm.Show();

      return Result.Success;
    }
  }
}
