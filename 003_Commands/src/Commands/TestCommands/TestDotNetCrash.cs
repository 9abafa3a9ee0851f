/*
 * Opens a non-modal window of buttons, each of which deliberately triggers a different failure to
 * exercise how the host reports or survives crashes. The failures cover unhandled exceptions on
 * the UI thread and on worker threads, a native access violation, stack and arithmetic overflow,
 * modal UI from a thread or from a paint handler, a throwing binding setter, and a logged
 * exception that does not crash. The command returns Success as soon as the window is shown; every
 * failure happens later, in click or paint handlers.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.InteropServices;
using System.Threading;
using Eto;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Runtime;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Rhino.Commands.Style.Hidden)]
  public class TestDotNetCrash : Rhino.Commands.Command
  {
    public override string EnglishName => "TestDotNetCrash";

    /// <summary>
    /// Recurses with no stopping case, so each call adds a frame until the stack overflows; the
    /// Console write after the call is never reached.
    /// </summary>
    void SomeStackOverflowMethod(int i, Guid someOtherGuid)
    {
      var guid = Guid.NewGuid();
      SomeStackOverflowMethod(i + 1, guid);
      Console.WriteLine(guid.ToString());
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var crashWithClick = new Button { Text = "Crash with click" };
      crashWithClick.Click += (sender, e) =>
      {
        throw new Exception("RhinoDotNetCrash in click");
      };

      // Shared by both NRE buttons: calling ToString on this null local throws
      // NullReferenceException inside the handler.
      object nullObject = null;

      var crashWithNRE = new Button { Text = "Crash with NRE" };
      crashWithNRE.Click += (sender, e) =>
      {
        #pragma warning disable 219, 168
        nullObject.ToString();
        #pragma warning restore 219, 168
      };

      var nonCrash = new Button { Text = "Throw then catch NRE (no crash)" };
      nonCrash.Click += (sender, e) =>
      {
        // The same null call as the crash button, but caught and logged here, to contrast a
        // handled exception with an unhandled one.
        try
        {
          #pragma warning disable 219, 168
          nullObject.ToString();
          #pragma warning restore 219, 168
        }
        catch (NullReferenceException nre)
        {
          RhinoApp.WriteLine($"Caught NRE: {nre}");
        }
      };

      var crashWithAccessDenied = new Button { Text = "Crash with access denied/sigsegv" };
      crashWithAccessDenied.Click += (sender, e) =>
      {
        NativeCrash();
      };

      var crashWithStackOverflow = new Button { Text = "Crash with Stack Overflow" };
      crashWithStackOverflow.Click += (sender, e) =>
      {
        SomeStackOverflowMethod(0, Guid.NewGuid());
      };

      var threadCrashWithStackOverflow = new Button { Text = "Crash with Stack Overflow in Thread" };
      threadCrashWithStackOverflow.Click += (sender, e) =>
      {
        // Runs the same recursion on a new thread, so the overflow happens off the UI thread.
        new Thread(() =>
        {
          SomeStackOverflowMethod(0, Guid.NewGuid());
        }).Start();
      };

      var crashWithArithmeticOverflow = new Button { Text = "Crash with Arithmetic Overflow" };
      crashWithArithmeticOverflow.Click += (sender, e) =>
      {
        int someInt = int.MaxValue;
        // checked makes adding 1 to int.MaxValue (2147483647) throw OverflowException instead of
        // wrapping to int.MinValue.
        checked
        {
          #pragma warning disable 219, 168
          someInt += 1;
          #pragma warning restore 219, 168
        }
      };

      var crashInThread = new Button { Text = "Crash inside thread" };
      crashInThread.Click += (sender, e) =>
      {
        new Thread(RunThread).Start();
      };

      var crashInThreadWithAccessDenied = new Button { Text = "Crash with access denied/sigsegv in thread" };
      crashInThreadWithAccessDenied.Click += (sender, e) =>
      {
        new Thread(NativeCrash).Start();
      };

      var showUIInThread = new Button { Text = "Show modal UI inside thread" };
      showUIInThread.Click += (sender, e) =>
      {
        new Thread(ThreadShowUI).Start();
      };

      var dialog = new Dialog{ Size = new Size(200, 200) };
      // These flags are captured by the Paint handler. The buttons set them and call Invalidate,
      // so the failure happens during the next paint rather than in the click itself.
      bool shouldCrashDrawable = false;
      bool shouldCrashDrawableWithUI = false;
      var drawable = new Drawable { Size = new Size(2, 2) };
      drawable.Paint += (sender, e) =>
      {
        if (shouldCrashDrawable)
          throw new InvalidOperationException("RhinoDotNetCrash in paint");
        if (shouldCrashDrawableWithUI)
          dialog.ShowModal();
      };

      var crashInDraw = new Button { Text = "Crash inside Paint" };
      crashInDraw.Click += (sender, e) =>
      {
        shouldCrashDrawable = true;
        drawable.Invalidate();
      };

      var showUIInPaint = new Button { Text = "Show modal UI inside Paint" };
      showUIInPaint.Click += (sender, e) =>
      {
        shouldCrashDrawableWithUI = true;
        drawable.Invalidate();
      };

      var exceptionReport = new Button { Text = "Log exception (no crash)" };
      exceptionReport.Click += (sender, e) =>
      {
        HostUtils.ExceptionReport(new Exception("This exception was intentionally thrown from TestDotNetCrash to test exceptions."));
      };

      var exceptionWithInner = new Button { Text = "Inner exception with view model binding" };
      exceptionWithInner.Click += (sender, e) =>
      {
        var textBox = new TextBox();
        // Two-way binding pushes the assigned Text into SomeText, whose setter throws, so the
        // exception is raised from inside the binding update.
        textBox.TextBinding.BindDataContext<ExceptionViewModel>(m => m.SomeText, DualBindingMode.TwoWay);
        textBox.DataContext = new ExceptionViewModel();
        textBox.Text = "This will crash in the view model";
      };

      var form = new Form();
      form.Content = new StackLayout
      {
        HorizontalContentAlignment = HorizontalAlignment.Center,
        Padding = new Padding(20),
        Spacing = 4,
        Items =
        {
          crashWithClick,
          crashWithNRE,
          nonCrash,
          crashWithAccessDenied,
          crashWithStackOverflow,
          threadCrashWithStackOverflow,
          crashWithArithmeticOverflow,
          crashInThread,
          crashInThreadWithAccessDenied,
          showUIInThread,
          crashInDraw,
          showUIInPaint,
          exceptionWithInner,
          exceptionReport,
          drawable,
        }
      };
      form.Show();


      return Result.Success;
    }
    
    /// <summary>
    /// Used both directly on the UI thread and as a thread start.
    /// </summary>
    void NativeCrash()
    {
      // Access an illegal address to cause a crash
      UnsafeNativeMethods.ForObviousReasonsBeVeryCareful_Crash(0, IntPtr.Zero);
    }

    /// <summary>
    /// Matches the ParameterizedThreadStart signature so it can be passed to new Thread; the
    /// exception is left unhandled on that worker thread.
    /// </summary>
    void RunThread(object obj)
    {
      throw new InvalidOperationException("RhinoDotNetCrash in thread");
    }

    /// <summary>
    /// Creates and shows a modal dialog on whichever worker thread calls it, rather than on the UI
    /// thread.
    /// </summary>
    void ThreadShowUI(object obj)
    {
      var dialog = new Dialog { Size = new Size(200, 200) };
      dialog.ShowModal();
    }

    /// <summary>
    /// The getter returns a constant and any write throws, which is what the binding button relies
    /// on.
    /// </summary>
    private class ExceptionViewModel
    {
      public string SomeText
      {
        get { return "woo"; }
        set { throw new InvalidOperationException("This is the most relevant exception, it happened in the view model."); }
      }
    }
  }
}
