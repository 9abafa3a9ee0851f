// Stand-in for the CAD host program: it loads every plug-in assembly in its folder, creates the
// plug-in classes, registers their commands, and runs each command name typed on standard input
// or given as arguments ('-Name' runs the scripted form), with a Windows Forms message loop for
// the windows the commands open. 'Exit' ends it: the host closes and each loaded plug-in shuts down
// (its settings are then written, to be read at the next start).
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace Host
{
  public static class Program
  {
    static readonly BlockingCollection<string> s_lines = new BlockingCollection<string>();
    static bool s_running;

    [STAThread]
    public static int Main(string[] args)
    {
      Eto.Headless.HeadlessPlatform.Start();
      var folder = Path.GetDirectoryName(typeof(Program).Assembly.Location);
      var registry = new CommandRegistry();
      registry.LoadFolder(folder, Console.Out);
      registry.LoadAssembly(typeof(Program).Assembly, TextWriter.Null);

      foreach (var arg in args) s_lines.Add(arg);
      var reader = new System.Threading.Thread(() =>
      {
        string line;
        while ((line = Console.ReadLine()) != null) s_lines.Add(line);
        s_lines.CompleteAdding();
      });
      reader.IsBackground = true;
      reader.Start();
      Rhino.RhinoApp.LineSource = TakeLine;

      bool windows = !string.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY"));
      if (!windows)
      {
        string line;
        Idle();
        while ((line = TakeLine()) != null)
        {
          if (!registry.RunLine(line)) break;
          Idle();
        }
        Exit();
        return 0;
      }

      var timer = new Timer { Interval = 20 };
      timer.Tick += (s, e) =>
      {
        if (s_running) return;
        s_running = true;
        try
        {
          string line;
          if (s_lines.TryTake(out line))
          {
            if (!registry.RunLine(line)) { timer.Stop(); Application.Exit(); }
          }
          else if (s_lines.IsCompleted) { timer.Stop(); Application.Exit(); }
          else Idle();
        }
        finally { s_running = false; }
      };
      timer.Start();
      Application.Run();
      Exit();
      return 0;
    }

    /// <summary>What the host does when it exits: it tells that it closes, then shuts each loaded plug-in down.</summary>
    public static void Exit()
    {
      Rhino.RhinoApp.RaiseClosing();
      foreach (var plugin in Rhino.PlugIns.PlugIn.Loaded.ToList())
      {
        try { plugin.Shutdown(); }
        catch (Exception ex) { Console.WriteLine("Plug-in {0} failed to shut down: {1}", plugin.Name, ex.Message); }
      }
    }

    /// <summary>Tells the plug-ins that the host has nothing to do.</summary>
    static void Idle()
    {
      try { Rhino.RhinoApp.RaiseIdle(); }
      catch (Exception ex) { Console.WriteLine("Idle handler failed: {0}", ex.Message); }
    }

    static string TakeLine()
    {
      string line;
      try { line = s_lines.Take(); }
      catch (InvalidOperationException) { return null; }
      return line;
    }
  }
}
