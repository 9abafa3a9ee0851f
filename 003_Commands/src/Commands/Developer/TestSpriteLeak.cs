/*
 * Counts GDI objects around 100 cycles that each create an 800 by 800 32-bit ARGB bitmap, wrap it
 * in a DisplayBitmap, and dispose both. PrintCount calls the Win32 GetGuiResources for the current
 * process with flag 0, which asks for the GDI object count. Equal counts before and after show
 * that the loop left no GDI objects behind.
 */
using System.Diagnostics;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using Rhino;
using Rhino.Commands;
using Rhino.Display;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestSpriteLeak : Command
  {
    public override string EnglishName => "TestSpriteLeak";

    const int Size = 800;

    [DllImport("User32")]
    private static extern int GetGuiResources(nint hProcess, int uiFlags);

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      PrintCount("Before:");
      for (var i = 0; i < 100; i++)
      {
        var bitmap = new System.Drawing.Bitmap(Size, Size, 2400, PixelFormat.Format32bppArgb, System.IntPtr.Zero);
        new DisplayBitmap(bitmap).Dispose();
        bitmap.Dispose();
      }
      PrintCount("After:");

      return Result.Success;
    }

    private void PrintCount(string message)
    {
      var count = GetGuiResources(Process.GetCurrentProcess().Handle, 0);
      RhinoApp.WriteLine(message);
      RhinoApp.WriteLine($"  GDI Objects: {count}");
    }
  }
}
