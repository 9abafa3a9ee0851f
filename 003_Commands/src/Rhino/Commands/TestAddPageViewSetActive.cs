using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Runtime;

namespace Rhino.Commands
{
  /// <summary>
  /// Test for which view is active after RhinoViewTable.AddPageView.
  ///
  /// Runs on whatever platform it is launched on and asserts the behaviour of THAT
  /// platform:
  ///
  ///   case                        Windows     Mac
  ///   AddPageView(title, false)   unchanged   unchanged
  ///   AddPageView(title)          active      unchanged
  ///   AddPageView(title, true)    active      active
  ///   AddPageView(w, h, false)    unchanged   unchanged
  ///   AddPageView(w, h)           active      unchanged
  ///   AddPageView(w, h, true)     active      active
  ///
  /// The pages it adds are closed again and the original active view is restored.
  /// </summary>
  [CommandStyle(Style.Scriptable)]
  public class TestAddPageViewSetActive : Command
  {
    /// <summary>
    /// Page sizes are in millimetres; the size checks compare against these values within 0.01.
    /// </summary>
    const double PageWidthMM = 210.0, PageHeightMM = 297.0;   // A4

    public override string EnglishName { get { return "TestAddPageViewSetActive"; } }

    enum Activation
    {
      /// <summary>The new page becomes the active view.</summary>
      Active,
      /// <summary>The active view is untouched.</summary>
      Unchanged,
      /// <summary>Depends on the platform: on Windows the new page becomes active, on Mac the active view is untouched.</summary>
      PlatformDefault
    }

    /// <summary>
    /// One AddPageView overload under test, with the effect expected on the active view.
    /// </summary>
    class PageViewCase
    {
      public string Label;
      /// <summary>
      /// Receives the document and a unique page name and returns the new page, or null on failure.
      /// </summary>
      public Func<RhinoDoc, string, RhinoPageView> Add;
      public Activation Expected;        // what happens to the ACTIVE view
      public bool SetsPageSize;          // also asserts PageWidth/PageHeight
    }

    static readonly PageViewCase[] Cases = new[]
    {
      new PageViewCase { Label = "AddPageView(title, false)", Add = (d,n) => d.Views.AddPageView(n, false), Expected = Activation.Unchanged },
      new PageViewCase { Label = "AddPageView(title)",        Add = (d,n) => d.Views.AddPageView(n),        Expected = Activation.PlatformDefault },
      new PageViewCase { Label = "AddPageView(title, true)",  Add = (d,n) => d.Views.AddPageView(n, true),  Expected = Activation.Active },
      new PageViewCase { Label = "AddPageView(title, w, h, false)", Add = (d,n) => d.Views.AddPageView(n, PageWidthMM, PageHeightMM, false), Expected = Activation.Unchanged, SetsPageSize=true },
      new PageViewCase { Label = "AddPageView(title, w, h)",        Add = (d,n) => d.Views.AddPageView(n, PageWidthMM, PageHeightMM),        Expected = Activation.PlatformDefault, SetsPageSize=true },
      new PageViewCase { Label = "AddPageView(title, w, h, true)",  Add = (d,n) => d.Views.AddPageView(n, PageWidthMM, PageHeightMM, true),  Expected = Activation.Active, SetsPageSize=true },
    };

    /// <summary>
    /// Prints one PASS/FAIL line and returns the result so callers can combine them with &amp;=.
    /// </summary>
    static bool Check(string name, bool pass) { RhinoApp.WriteLine("  {0} -> {1}", name, pass ? "PASS" : "FAIL"); return pass; }

    /// <summary>
    /// Views are compared by runtime serial number, not by reference; a null view never counts as
    /// active.
    /// </summary>
    static bool IsActiveView(RhinoDoc doc, RhinoView view)
    {
      return view != null
          && (doc.Views.ActiveView?.RuntimeSerialNumber) == view.RuntimeSerialNumber;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var original_active = doc.Views.ActiveView;
      // Without an active view the "unchanged" cases have nothing to compare against, so the test
      // cannot run.
      if (original_active == null)
      {
        RhinoApp.WriteLine("{0}: no active view, run in a normal document.", EnglishName);
        return Result.Failure;
      }

      // The 2-arg overloads behave differently on Mac, where they
      // keep the active view untouched.
      var running_on_mac = HostUtils.RunningOnOSX;
      RhinoApp.WriteLine("{0} (running on {1}):", EnglishName, running_on_mac ? "Mac" : "Windows");

      // A time suffix keeps page names unique between runs, for example "Test3 142530".
      var suffix = DateTime.Now.ToString("HHmmss");
      var added = new List<RhinoPageView>();
      bool pass = true;

      try
      {
        for (int i = 0; i < Cases.Length; i++)
        {
          var test = Cases[i];
          // Whatever the active view is right now: the first page frame gets
          // created when the document has no frame, after that it is a frame,
          // possibly with an existing page view active. Either way the
          // observable behaviour must not depend on it.
          var active = doc.Views.ActiveView;
          // The scenario label only goes into the report; the expected outcome is the same in
          // every scenario.
          var scenario = doc.Views.GetPageViews().Length == 0
            ? "first page frame"
            : (active is RhinoPageView ? "existing frame, page view active" : "existing frame, model view active");
          var page = test.Add(doc, string.Format("Test{0} {1}", i + 1, suffix));

          // A case whose page is null is failed and skipped; the later checks need the page.
          if (!Check(test.Label + " returns page", page != null))
          {
            pass = false;
            continue;
          }
          // Pages are recorded as soon as they exist so the finally block closes them even after a
          // failed check.
          added.Add(page);

          // The two 2-arg overloads are the ones that vary by platform:
          // Windows keeps the new page active, every other platform leaves
          // the active view untouched. The 3-arg-with-bool overloads behave
          // the same everywhere.
          var activates_new = test.Expected == Activation.Active
            || (test.Expected == Activation.PlatformDefault && !running_on_mac);
          // The baseline is the view that was active just before this case, not the one the
          // command started with.
          pass &= Check(
            test.Label + " [" + scenario + "] "
              + (activates_new ? "activates the new page" : "leaves the active view alone"),
            activates_new
              ? IsActiveView(doc, page)
              : IsActiveView(doc, active));
          pass &= Check(test.Label + " page is in table", System.Linq.Enumerable.Any(doc.Views.GetPageViews(), v => v.RuntimeSerialNumber == page.RuntimeSerialNumber));
          if (test.SetsPageSize)
            pass &= Check(test.Label + " sets paper size", Math.Abs(page.PageWidth - PageWidthMM) < 0.01 && Math.Abs(page.PageHeight - PageHeightMM) < 0.01);
        }
      }
      catch (Exception ex)
      {
        // An exception ends all remaining cases and fails the run; the cleanup below still runs.
        pass = Check("threw " + ex.GetType().Name + ": " + ex.Message, false);
      }
      finally
      {
        // Clean up: restore the original active view and remove the pages this
        // command created, leaving the document as it was found.
        doc.Views.ActiveView = original_active;
        // Pages are closed after the original view has been restored as active.
        foreach (var page in added)
          page.Close();
        doc.Views.Redraw();
      }

      RhinoApp.WriteLine("{0}: {1}", EnglishName, pass ? "ALL PASS" : "FAILED");
      return pass ? Result.Success : Result.Failure;
    }
  }

  /// <summary>
  /// Adds an A4 page view, asking for it to be activated, and checks that it is
  /// the active view afterwards.
  /// </summary>
  [CommandStyle(Style.Scriptable)]
  public class TestAddPageViewLeaveActive : Command
  {
    public override string EnglishName { get { return "TestAddPageViewLeaveActive"; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // A4 portrait in millimetres, explicitly asked to become active.
      var page = doc.Views.AddPageView(
        string.Format("LeaveActive {0:HHmmss}", DateTime.Now), 210.0, 297.0, true);
      if (page == null)
      {
        RhinoApp.WriteLine("{0}: AddPageView returned null.", EnglishName);
        return Result.Failure;
      }
      // Redraw happens before the active view is read, so the check sees the state after the page
      // is shown.
      doc.Views.Redraw();

      var active = doc.Views.ActiveView;
      var leave_active = active != null
        && active.RuntimeSerialNumber == page.RuntimeSerialNumber;
      RhinoApp.WriteLine(
        EnglishName + ": created page \"" + page.PageName + "\"; active view is now \"" +
        (active?.MainViewport.Name ?? "(none)") + "\" -> " +
        (leave_active ? "new page is ACTIVE" : "new page is NOT active"));
      return leave_active ? Result.Success : Result.Failure;
    }
  }
}
