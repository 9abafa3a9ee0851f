/*
 * Builds a text dump of Rhino's main menu tree, shows it in a read-only, resizable dialog and
 * copies it to the clipboard. The Content panel does all of this in its constructor. DumpMenu
 * walks the MenuCreation tree recursively and indents each level by two spaces more than its
 * parent. WriteMenuString and WriteLine append the lines to the shared StringBuilder, which is
 * cleared once the text has been placed in the text area and on the clipboard.
 */
using System.Text;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.UI.Internal.TabPanels;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestGetRhinoMenuStructureCommand : Rhino.Commands.Command
  {
    public override string EnglishName => "TestGetRhinoMenuStructure";

    class Content : RhinoDialogPanel
    {
      public Content()
      {
        Builder = new StringBuilder();

        RhinoMenus.GetRhinoMainMenus(out var menu);
        DumpMenu("", menu);

        var textArea = new RichTextArea
        {
          ReadOnly = true,
          TabIndex = 2,
          Text = Builder.ToString()
        };
        Content = textArea;

        Clipboard.Instance.Text = Builder.ToString();
        Builder.Clear();
      }
      private StringBuilder Builder { get; }

      private string Tab => "  ";

      private void DumpMenu(string indent, MenuCreation menu)
      {
        WriteMenuString(indent, menu);
        indent += Tab;
        foreach (var item in menu.MenuItems)
        {
          // A separator becomes a dashed line. An item with child items recurses on itself, an
          // item with a SubMenu recurses on that submenu, and only leaf items are printed
          // directly.
          if (item.IsSeporator)
          {
            WriteLine(indent + "------------------------------");
            continue;
          }

          if (item.MenuItems.Count > 0)
          {
            DumpMenu(indent, item);
            continue;
          }

          if (item.SubMenu is not null)
          {
            DumpMenu(indent, item.SubMenu);
            continue;
          }

          WriteMenuString(indent, item);
        }
      }

      private void WriteMenuString(string indent, MenuCreation menu)
      {
        var menuString = menu.MenuString;
        // Menus without text still get a placeholder line, so the indentation of the tree stays
        // readable.
        if (string.IsNullOrEmpty(menuString))
        {
          WriteLine(indent + "<empty menu string>");
          return;
        }

        // Backspace characters are shown as tabs, so "Open\bCtrl+O" prints as "Open", a tab, then
        // "Ctrl+O".
        WriteLine(indent + menuString.Replace('\b', '\t'));
      }

      private void WriteLine(string text)
      {
        Builder.AppendLine(text);
      }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      using var dialog = new CommandDialog
      {
        Title = "Rhino Menu Structure",
        Resizable = true,
        Size = new Eto.Drawing.Size(400, 600),
        Content = new Content(),
        Buttons = CommandDialog.ShowButtons.Close
      };

      // The result of ShowModal becomes the command's result, and the using declaration disposes
      // the dialog afterwards.
      return dialog.ShowModal(RhinoEtoApp.MainWindow);
    }
  }
}
