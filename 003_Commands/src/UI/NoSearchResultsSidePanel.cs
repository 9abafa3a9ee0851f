/*
 * Panel that shows only the given caption, centred: the text is centred in the label, and the
 * stack item expands to fill the panel.
 */
using Eto.Forms;

namespace Commands.UI
{
  class NoSearchResultsSidePanel : Panel
  {
    public NoSearchResultsSidePanel(string lblcaption)
    {
      var InfoText = new Label
      {
        Text = lblcaption,
        TextAlignment = TextAlignment.Center,
        VerticalAlignment = VerticalAlignment.Center
      };
      var layout = new StackLayout()
      {
        Orientation = Orientation.Vertical,
        Items = { new StackLayoutItem(InfoText, HorizontalAlignment.Center, true) }
      };

      Content = layout;
    }
  }
}
