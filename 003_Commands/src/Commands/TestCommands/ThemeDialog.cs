/*
 * Declares an empty internal class with only a parameterless constructor.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Forms;

namespace Commands.Commands.TestCommands
{
  class ThemeDialog
  {
    public ThemeDialog()
    {
    }
  }
}
