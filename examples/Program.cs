// Short examples of the library parts that nothing in the program starts: each does its caller's
// part on a small input and prints what the library computed. `mono Examples.exe <name>` runs one.
using System;
using System.Collections.Generic;

namespace Examples
{
  static class Program
  {
    static readonly Dictionary<string, Action> s_examples = new Dictionary<string, Action>
    {
      ["lease"] = LeaseExample.Run,
      ["wizard"] = WizardExample.Run,
      ["realtime"] = RealTimeExample.Run,
      ["opengl"] = OpenGLExample.Run,
      ["naturalsort"] = NaturalSortExample.Run,
      ["sparsearray"] = SparseArrayExample.Run,
      ["cursors"] = CursorsExample.Run,
      ["project"] = ProjectExample.Run,
    };

    [STAThread]
    static int Main(string[] args)
    {
      if (args.Length != 1 || !s_examples.TryGetValue(args[0], out var example))
      {
        Console.WriteLine("Usage: Examples.exe <name>; names: " + string.Join(", ", s_examples.Keys));
        return 2;
      }
      example();
      return 0;
    }
  }
}
