/*
 * Moves the Shaded display mode's backface style to the next enum value, saves the mode, loads it
 * again and prints whether the stored style differs from the original.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Display;

namespace Commands.Commands.Developer
{
  static class EnumExtensions
  {
    /// <exception cref="ArgumentException"><paramref name="src" /> is not an <see cref="Enum" /></exception>
    public static T Next<T>(this T src) where T : struct
    {
      if (!typeof(T).IsEnum) throw new ArgumentException($"Argument {typeof(T).FullName} is not an Enum");

      T[] Arr = (T[])Enum.GetValues(src.GetType());

      int j = Array.IndexOf<T>(Arr, src) + 1;
      return (Arr.Length == j) ? Arr[0] : Arr[j];
    }
  }

  [CommandStyle(Style.ScriptRunner)]
  public class TestJalveTia7 : Command
  {
    public override string EnglishName
    {
      get { return "TestJalveTia7"; }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      DisplayModeDescription d = DisplayModeDescription.FindByName("Shaded");
      DisplayPipelineAttributes att = d.DisplayAttributes;

      bool bChanged = true;

      DisplayPipelineAttributes.BackfaceStyle bds = att.BackfaceDisplayStyle;
      // Because Next wraps, the new style differs from the old one whenever the enum has at least
      // two values.
      DisplayPipelineAttributes.BackfaceStyle bds2 = bds.Next();
      att.BackfaceDisplayStyle = bds2;

      //Update
      DisplayModeDescription.UpdateDisplayMode(d);

      //Reload
      d = DisplayModeDescription.FindByName("Shaded");
      att = d.DisplayAttributes;

      if (att.BackfaceDisplayStyle == bds) bChanged = false;

      if (bChanged)
        RhinoApp.WriteLine("General Display Property Success");
      else
        RhinoApp.WriteLine("General Display Property FAILED");

      return Result.Success;
    }
  }
}
