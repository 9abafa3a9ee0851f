/*
 * Two commands open the same font preview dialog and differ only in the type argument they pass:
 * Eto.Drawing.Font or System.Drawing.Font. TestRhinoFontsCommand<TFont> titles the dialog with
 * that type's full name and shows the UI font family name above four columns, one per size. Each
 * column lists six style samples. The type argument only chooses the sample font source:
 * Rhino.Resources.EtoFonts for Eto, otherwise Fonts.GetUiFont converted with ToEto.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestRhinoEtoFonts : Command
  {
    public override string EnglishName => nameof(TestRhinoEtoFonts);

#pragma warning disable 618
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var holder = new TestRhinoFontsCommand<Eto.Drawing.Font>();
      return holder.RunCommand(EnglishName, doc, mode);
    }
  }

  [CommandStyle(Style.ScriptRunner)]
  public class TestRhinoFonts : Command
  {
    public override string EnglishName => nameof(TestRhinoFonts);

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var holder = new TestRhinoFontsCommand<System.Drawing.Font>();
      return holder.RunCommand(EnglishName, doc, mode);
    }
  }

  class TestRhinoFontsCommand<TFont>
  {
    public Result RunCommand(string title, RhinoDoc doc, RunMode mode)
    {
      var rhUiFont = Fonts.GetUiFont(Fonts.Style.Bold);
      var uiFont = rhUiFont.ToEto();

      var dialog = new CommandDialog
      {
        Resizable = false,
        Title = title + " - " + typeof(TFont).FullName,
        Content = new RhinoDialogTableLayout(false)
        {
          Rows =
          {
            Rhino.Resources.EtoFonts.GetUiFont(Fonts.Style.None).FamilyName,
            new Eto.Forms.TableRow(
              GetFontControls(Fonts.Size.Small),
              GetFontControls(Fonts.Size.Normal),
              GetFontControls(Fonts.Size.Large),
              GetFontControls(Fonts.Size.Huge)
            )
          }
        }
      };

      return dialog.ShowModal(RhinoEtoApp.MainWindow);
    }

    /// <summary>
    /// Builds one column with a label per style, for example "Large : Italic", drawn in that style
    /// and size. A trailing null row takes up the leftover height.
    /// </summary>
    Eto.Forms.Control GetFontControls(Fonts.Size size)
    {
      string sizeLabel = $"{size} : ";
      var layout = new Eto.Forms.TableLayout() { Padding = 0, Spacing = RhinoLayout.Spacing() };

      var fontStyles = new[] {
        Fonts.Style.None,
        Fonts.Style.Italic,
        Fonts.Style.Bold,
        Fonts.Style.Strikeout,
        Fonts.Style.Underline, 
        Fonts.Style.Everything
      };

      foreach (var style in fontStyles)
      {
        // TFont is only compared by type at run time; no TFont value is ever created.
        layout.Rows.Add(NewLabel($"{sizeLabel}{style}", typeof(TFont) == typeof(Eto.Drawing.Font) ? Rhino.Resources.EtoFonts.GetUiFont(style, size) : Fonts.GetUiFont(style, size).ToEto()));
      }

      layout.Rows.Add(null);

      return layout;
    }

    Eto.Forms.Label NewLabel(string text, Eto.Drawing.Font font)
    {
      return new Eto.Forms.Label {
        Text = text,
        Font = font,
        TextAlignment = Eto.Forms.TextAlignment.Left
      };
    }
    #pragma warning restore 618
  }
}
