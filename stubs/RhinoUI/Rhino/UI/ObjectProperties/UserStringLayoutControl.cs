// Stand-in for the host's Properties page that lists the user text of the active layout's viewport.
using Eto.Forms;

namespace Rhino.UI.ObjectProperties
{
  public class UserStringLayoutControl : ObjectPropertiesPage
  {
    readonly GridView m_grid = new GridView
    {
      Columns =
      {
        new GridColumn { HeaderText = "Key", DataCell = new TextBoxCell(0) },
        new GridColumn { HeaderText = "Value", DataCell = new TextBoxCell(1) }
      }
    };

    public override string EnglishPageTitle => "Layout User Text";
    public override object PageControl => m_grid;
    public override PropertyPageType PageType => PropertyPageType.Custom;

    /// <summary>Shown for a layout (page view) only.</summary>
    public override bool ShouldDisplay(ObjectPropertiesPageEventArgs e) => e.View is Display.RhinoPageView;

    public override void UpdatePage(ObjectPropertiesPageEventArgs e)
    {
      var rows = new System.Collections.Generic.List<GridItem>();
      var strings = (e.View as Display.RhinoPageView)?.MainViewport.GetUserStrings();
      if (strings != null)
        foreach (string key in strings.AllKeys)
          rows.Add(new GridItem(key, strings[key]));
      m_grid.DataStore = rows;
    }
  }
}
