/*
 * Lists the printer names reported by the host in a list box, or writes a message to the command
 * line when there are none; both paths return Success.
 */
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.UI;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.TestCommand)]
  public class TestPrintHardwareList : Command
  {
    public override string EnglishName => "TestPrintHardwareList";

    protected override Result RunCommand(RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      var printers = Rhino.Runtime.HostUtils.GetPrinterNames();
      if (!printers.Any())
      {
        RhinoApp.WriteLine("No printer hardware was found");
        return Result.Success;
      }

      Dialogs.ShowListBox("Printers", "Available Printers", printers);

      return Result.Success;
    }
  }
}
