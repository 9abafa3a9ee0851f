/*
 * Creates a text dot. The text, font and height come from a dialog in interactive runs or from
 * command-line prompts in scripted runs, and go into a TextDotViewModel. The user then places the
 * dot with a live preview, the dot is added, and its pixel height is stored as the next default.
 * DotEditCommand reuses the same two input methods to edit an existing dot, found by runtime
 * serial number, and replaces it in the document.
 */
using System;

using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.UI.ViewModels;

#pragma warning disable 1591

namespace Commands.Commands
{
  public class TextDotCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("Dot");

    /// <summary>
    /// Persisted under "dot_height" in command settings, with 14 when unset.
    /// </summary>
    int DefaultTextHeight
    {
      get => Settings.GetInteger("dot_height", 14);
      set => Settings.SetInteger("dot_height", value);
    }

    /// <summary>
    /// Built lazily and cached for the life of the command instance; the stored height is applied
    /// only when this dot is first built.
    /// </summary>
    TextDot m_default_dot;
    private TextDot DefaultDot
    {
      get
      {
        if (m_default_dot == null)
        {
          m_default_dot = new TextDot("", Point3d.Origin);
          var height = DefaultTextHeight;
          // A zero or negative stored height leaves the TextDot's own font height.
          if (height > 0) { m_default_dot.FontHeight = height; }

          m_default_dot.FontFace = "Arial";
        }
        return m_default_dot;
      }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var viewmodel = new TextDotViewModel(DefaultDot);
      var rc = mode == RunMode.Interactive ? RunInteractive(viewmodel) : RunScript(viewmodel);
      if (rc != Result.Success)
        return rc;

      // DotEditCommand passes the existing dot here instead of null.
      var dot = viewmodel.CreateDotFromCurrentState(null);
      using (var gp = new GetPoint())
      {
        // The preview dot follows the cursor; its text is white on dark object colors and black on
        // light ones, with 0.65 brightness as the cutoff.
        gp.DynamicDraw += (sender, e) =>
        {
          // The same dot instance is moved on every frame, so after the pick only its final point
          // still needs to be set.
          dot.Point = e.CurrentPoint;
          var dotcolor = e.Display.DisplayPipelineAttributes.ObjectColor;
          var textcolor = dotcolor.GetBrightness() < 0.65 ? System.Drawing.Color.White : System.Drawing.Color.Black;
          e.Display.DrawDot(dot, dotcolor, textcolor, textcolor);
        };
        gp.Get();
        if (gp.CommandResult() != Result.Success)
          return gp.CommandResult();

        dot.Point = gp.Point();
      }

      doc.Objects.Add(dot);
      doc.Views.Redraw();

      // The chosen height becomes the default for the next run.
      DefaultTextHeight = viewmodel.PixelHeight;
      return Result.Success;
    }

    /// <summary>
    /// Shows the dot dialog with the model as its data context, so the panel edits the model in
    /// place; the dialog's result is returned.
    /// </summary>
    internal Result RunInteractive(TextDotViewModel model)
    {
      var dlg = new CommandDialog
      {
        Title = Localization.LocalizeString("Dot", 15),
        DataContext = model,
        Content = new TextDotPanel(true),
        ClientSize = new Eto.Drawing.Size(300, 340),
        MinimumSize = new Eto.Drawing.Size(300, 340),
        Resizable = true,
        FocusDefaultButtonOnLoad = false
      };
      return dlg.ShowModal(RhinoEtoApp.MainWindow);
    }

    /// <summary>
    /// Command-line form of the input. It loops on a string prompt with Font, Height and a toggle
    /// between primary and secondary text, and writes the values into the model only once primary
    /// text is given.
    /// </summary>
    internal Result RunScript(TextDotViewModel model)
    {
      int height = model.PixelHeight;
      string font_name = model.FontFace;
      string str1 = null;
      string str2 = model.Text2;

      var gs = new GetString();
      GetResult gr = GetResult.Cancel;
      int state = 0;
      // gr starts as Cancel so the loop runs at least once; it ends on Enter or once primary text
      // is set. Example: choosing SecondaryText switches the state to 1, and typing "B" stores "B"
      // as str2; the loop goes on until DisplayText is chosen and "A" is typed as str1.
      while (gr != GetResult.Nothing && str1 == null)
      {
        // Options are rebuilt on every pass because the prompt and the toggle option's name depend
        // on the state.
        gs.ClearCommandOptions();
        gs.AcceptNothing(true);
        gs.SetCommandPrompt(state == 0 ? Localization.LocalizeString("Text string", 696) : Localization.LocalizeString("Secondary text string", 697));
        var fontIndex = gs.AddOption(Localization.LocalizeCommandOptionName("Font", 700));
        var heightIndex = gs.AddOption(Localization.LocalizeCommandOptionName("Height", 701));
        var altTextIndex = gs.AddOption(state == 0 ? Localization.LocalizeCommandOptionName("SecondaryText", 702) : Localization.LocalizeCommandOptionName("DisplayText", 703));

        gr = gs.Get();
        if (gr == GetResult.Cancel) { return Result.Cancel; }
        if (gr == GetResult.String)
        {
          if (state == 0) { str1 = gs.StringResult(); }
          else { str2 = gs.StringResult(); }
        }
        else if (gr == GetResult.Option)
        {
          if (gs.OptionIndex() == fontIndex)
          {
            var current = font_name;
            var rc = RhinoGet.GetString(Localization.LocalizeString("Font name", 699), true, ref font_name);
            if (rc != Result.Success)
              return rc;
            // An empty or whitespace font name falls back to the previous font.
            if (string.IsNullOrWhiteSpace(font_name))
              font_name = current;
          }
          else if (gs.OptionIndex() == altTextIndex) { state = 1 - state; }
          else if (gs.OptionIndex() == heightIndex)
          {
            // Heights are limited to 1 through 100000.
            RhinoGet.GetInteger(Localization.LocalizeString("Height", 89), false, ref height, 1, 100000);
          }
        }
      }
      // Enter before any primary text returns Nothing and leaves the model untouched.
      if (str1 == null) { return Result.Nothing; }

      model.Text = str1;
      model.Text2 = str2;
      model.FontFace = font_name;
      model.PixelHeight = height;

      return Result.Success;
    }
  }

  [CommandStyle(Style.ScriptRunner)]
  public class DotEditCommand : TextDotCommand
  {
    public override string EnglishName => LOC.COMMANDNAME("DotDCEdit");

    /// <summary>
    /// Edits an existing dot, found by the runtime serial number typed at the prompt, using the
    /// same dialog or prompts as the Dot command.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      int sn = 0;
      Result rc = RhinoGet.GetInteger("serial number", false, ref sn);
      if (rc != Result.Success) { return rc; }

      // Anything other than a text dot object with that serial number gives Failure.
      var textDotObject = RhinoObject.FromRuntimeSerialNumber((uint)sn) as TextDotObject;
      if (textDotObject == null) { return Result.Failure; }

      var objref = new ObjRef(textDotObject);
      var geometry = objref.TextDot();
      if (geometry == null) { return Result.Failure; }

      // Seeded from the existing dot, not from DefaultDot, so the inputs start at its current
      // values.
      var viewmodel = new TextDotViewModel(geometry);
      rc = mode == RunMode.Interactive ? RunInteractive(viewmodel) : RunScript(viewmodel);
      if (rc != Result.Success)
        return rc;

      var dot = viewmodel.CreateDotFromCurrentState(geometry);
      // If the replace fails, no redraw happens and Failure is returned.
      if(doc.Objects.Replace(objref, dot))
      {
        doc.Views.Redraw();
        return Result.Success;
      }
      return Result.Failure;
    }
  }
}
