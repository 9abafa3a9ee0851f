/*
 * Opens a floating window that holds a Rhino view control beside a tool panel of display-mode and
 * zoom buttons. The form is kept per document in RuntimeData, keyed by its own type. Running the
 * command again therefore returns the existing window instead of creating a second one. Unloading
 * the form removes that entry if it still points to this form and disposes the view control. The
 * tool panel reaches the viewport through the form's Viewport property, which is null after
 * unload, so the button handlers check it first.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestCustomCRhinoViewCommand : Rhino.Commands.Command
  {
    public override string EnglishName => "TestCustomCRhinoView";

    protected override Rhino.Commands.Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      TestCustomCRhinoViewForm.Show(doc);
      return Rhino.Commands.Result.Success;
    }
  }

  class TestCustomCRhinoViewForm : Eto.Forms.FloatingForm
  {
    public static TestCustomCRhinoViewForm Show(RhinoDoc doc)
    {
      // If the key is missing, value stays null, fails the type test and falls through to creating
      // a new form.
      doc.RuntimeData.TryGetValue(Key, out var value);
      if (value is TestCustomCRhinoViewForm result)
        return result;

      // The form is registered under the key before it is shown.
      doc.RuntimeData[Key] = result = new TestCustomCRhinoViewForm(doc);
      result.Show(doc);
      return result;
    }
    /// <summary>
    /// Using the type object as the key gives this form one slot per document.
    /// </summary>
    private static object Key => typeof(TestCustomCRhinoViewForm);

    private TestCustomCRhinoViewForm(RhinoDoc doc)
    {
      this.UseRhinoStyle();
      this.Doc = doc;

      this.Title = "TestCustomCRhinoView";
      this.Resizable = true;
      this.MinimumSize = new Eto.Drawing.Size(300, 200);
      this.Minimizable = false;
      this.Maximizable = false;
      this.ShowInTaskbar = false;
      this.ShowActivated = false;
      this.Size = new Eto.Drawing.Size(640, 480);
      this.Content = new Eto.Forms.Splitter()
      {
        Orientation = Eto.Forms.Orientation.Horizontal,
        Panel1 = (this.Viewport = new ViewControl(doc)),
        Panel2 = new TestCustomCRhinoViewToolPanel(this),
        Panel2MinimumSize = 50,
        FixedPanel = SplitterFixedPanel.Panel2,
        RelativePosition = 0.75,
      };
      // The zoom is repeated in OnShown, once the form has its displayed size, and followed there
      // by a refresh.
      this.Viewport.Viewport?.ZoomExtents();
    }

    protected override void OnShown(System.EventArgs e)
    {
      base.OnShown(e);
      this.Viewport.Viewport?.ZoomExtents();
      this.Viewport.Refresh();
    }

    public Rhino.RhinoDoc Doc { get; }

    public ViewControl Viewport { get; private set; }

    protected override void OnUnLoad(System.EventArgs e)
    {
      base.OnUnLoad(e);
      // The key is removed only if it still maps to this instance, so any other form stored under
      // the same key is left in place.
      if (this.Doc.RuntimeData.TryGetValue(Key, out var value) && value == this)
        this.Doc.RuntimeData.Remove(Key);

      // Viewport is set to null after disposal, so later button clicks find null and do nothing.
      this.Viewport?.Dispose();
      this.Viewport = null;
    }
  }

  class TestCustomCRhinoViewToolPanel : Eto.Forms.Panel
  {
    public TestCustomCRhinoViewToolPanel(TestCustomCRhinoViewForm form)
    {
      this.Form = form;

      this.Padding = 0;
      this.Content = new RhinoTableLayout()
      {
        Rows =
        {
          CreateButton("Wireframe"),
          CreateButton("Shaded"),
          CreateButton("Rendered"),
          new TableRow(new TableCell(new Eto.Forms.Button()
          {
            Text = "Zoom Extents",
            Command = new Eto.Forms.Command((s, e) =>
            {
              // The zoom button re-checks the view control each click because the form may have
              // unloaded and cleared it.
              if (this.Form.Viewport?.Viewport is not null)
              {
                this.Form.Viewport?.Viewport.ZoomExtents();
                this.Form.Viewport.Refresh();
              }
            })
          }, true)),
          null,
        }
      };
    }

    /// <summary>
    /// The button text is used both as the label and as the display-mode name to look up. If no
    /// mode has that name, the click does nothing.
    /// </summary>
    private Eto.Forms.TableRow CreateButton(string text)
    {
      return new Eto.Forms.TableRow(new TableCell(new Eto.Forms.Button()
      {
        Text = text,
        Command = new Eto.Forms.Command((s, e) =>
        {
          if (this.Form.Viewport?.Viewport is not null)
          {
            var desc = DisplayModeDescription.FindByName(text);
            if (desc is not null)
            {
              this.Form.Viewport.Viewport.DisplayMode = desc;
              this.Form.Viewport.Refresh();
              this.Form.Viewport.Viewport.ZoomExtents();
            }
          }
        })
      }, true));
    }

    private TestCustomCRhinoViewForm Form { get; }
  }
}
