/*
 * Tree grid row that carries a named selection and its bitmap.
 */
using Eto.Drawing;
using Eto.Forms;

namespace Commands.ViewModels
{
  public class NsGridItem : TreeGridItem
  {
    public NamedSelection NamedSelection { get; set; }
    public Bitmap Bitmap { get; set; }
  }
}
