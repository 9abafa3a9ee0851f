// Stand-in for the host's property layout: a table of label and control rows.
namespace Rhino.UI.Controls
{
  public class PropertyLayout : Eto.Forms.TableLayout
  {
  }
}
