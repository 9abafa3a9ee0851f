/*
 * Opens a non-modal window with a text box above a viewport control. It points the shared viewport
 * text-editor conduit at the text box and enables the conduit. The command returns at once while
 * the window stays open.
 */
using System;

using Eto.Drawing;
using Eto.Forms;

using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.UI.Annotations;
using Rhino.UI.Controls;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestViewportTextEditorCommand : Rhino.Commands.Command
  {
    public override string EnglishName => "TestViewportTextEditor";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      ViewportTextEditorConduit conduit = null;
      var tb = new TextBox { Text = "Filty Rich Text" };

      conduit = ViewportTextEditorConduit.Instance;
      // The lambda reads tb.Text on every call, so the conduit sees edits as they are typed rather
      // than the initial text.
      conduit.GetText = new Func<string>(() => { return tb.Text; });

      var form = new Form();
      var vc = new ViewportControl("Viewport Text Editor");
      vc.Size = new Size(300, 300);

      // The viewport item is set to expand, so it takes the space left below the text box.
      form.Content = new StackLayout { Items = { tb, new StackLayoutItem(vc, true) } };

      conduit.Enabled = true;
      // Show is non-modal, so RunCommand returns Success right away.
      form.Show();


      return Result.Success;
    }
  }
}
