/*
 * Exports documentation for the toolbar buttons of one loaded toolbar file, chosen from command
 * options, into a folder the user picks. The export runs twice, light then dark, each time into
 * its own tree: an icon folder, one HTML page per button and one map page per toolbar.
 * CollectButtons first merges equal buttons across toolbars by ButtonKey. File names for every
 * page are then assigned before any page is written, so button pages and toolbar maps can link to
 * each other through relative paths. Pages are produced with an XmlWriter, so the markup is XML.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using Eto.Drawing;
using Rhino;
using Rhino.Commands;
using Rhino.Input.Custom;
using Rhino.UI.Internal.RuiIo;
using Rhino.UI.Internal.TabPanels.IO;
using Rhino.UI.Internal.TabPanels.IO.Structures;
using Localization = Rhino.UI.Localization;

namespace Commands.Commands.TabPanels
{
  /// <summary>
  /// Produces HTML (and icon) documentation for the buttons on the toolbars of one
  /// loaded .rui file, one output folder per color mode (light and dark).
  /// </summary>
  [CommandStyle(Style.Hidden)]
  public class DocumentToolBarButtonsCommand : Command
  {
    /// <summary>
    /// Holds the last chosen output folder on the command instance, so the next run's folder dialog
    /// starts there; set to the Personal folder when blank.
    /// </summary>
    string m_sDefaultFolder;

    /// <summary>
    /// One merged button. Its texts come from its first occurrence, Toolbars lists each toolbar it
    /// appears on once, and both file names are filled in by ExportColorMode for each color mode.
    /// </summary>
    sealed class ButtonDoc
    {
      public ToolbarIcon Icon;
      public string DisplayText;
      public string LeftText;
      public string RightText;
      public readonly List<NewToolBar> Toolbars = new List<NewToolBar>();
      /// <summary>
      /// Stays null when the button has no icon for the current mode; WriteIconImage then writes no
      /// image.
      /// </summary>
      public string IconFileName;
      public string HtmlFileName;
      /// <summary>
      /// The toolbar this button opens, or null; shown in the Opens column.
      /// </summary>
      public NewToolBar LinkTarget;
    }

    /// <summary>
    /// Ordered keeps first-seen order for output, and ByKey maps a ButtonKey to the same ButtonDoc
    /// objects using ordinal comparison.
    /// </summary>
    sealed class ButtonIndex
    {
      public readonly List<ButtonDoc> Ordered = new List<ButtonDoc>();
      public readonly Dictionary<string, ButtonDoc> ByKey = new Dictionary<string, ButtonDoc>(StringComparer.Ordinal);
    }

    public override string EnglishName => "DocumentToolBarButtons";
    /// <summary>
    /// Replaces each character that is invalid in a file name with an underscore, and turns null or
    /// empty into a single underscore, so a name always results.
    /// </summary>
    static string MakeValidFileName(string s)
    {
      if (string.IsNullOrEmpty(s))
        s = "_";

      foreach (var c in Path.GetInvalidFileNameChars())
        s = s.Replace(c, '_');

      return s;
    }

    // Derive a unique option-prompt name from the loaded file's alias, keeping only its
    // letters and digits. Compared case-insensitively through the "taken" dictionary.
    static string MakeValidOptionName(string alias, Dictionary<string, RuiFile> taken)
    {
      if (string.IsNullOrWhiteSpace(alias))
        return null;

      var sb = new System.Text.StringBuilder();
      foreach (var c in alias)
      {
        if (char.IsLetterOrDigit(c))
          sb.Append(c);
      }
      if (sb.Length == 0)
        return null;

      var baseName = sb.ToString();
      var candidate = baseName;
      int suffix = 0;
      // Appends 1, 2 and so on until the name is free. Example: alias "My Tools-2" strips to
      // "MyTools2"; if that is taken, the next try is "MyTools21".
      while (taken.ContainsKey(candidate))
        candidate = baseName + (++suffix).ToString();
      return candidate;
    }

    /// <summary>
    /// Returns a filename based on <paramref name="text"/> (and <paramref name="extension"/>)
    /// that doesn't collide with anything already added to <paramref name="used"/>.
    /// </summary>
    static string UniqueName(string text, string extension, HashSet<string> used)
    {
      var prefix = MakeValidFileName(text);
      var name = prefix + extension;
      int suffix = 0;
      // HashSet.Add returns false for a name already present, compared with the set's own
      // comparer. Example: "Zoom" gives Zoom.html, then Zoom1.html and Zoom2.html for later
      // buttons with the same text.
      while (!used.Add(name))
        name = prefix + (++suffix).ToString() + extension;

      return name;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (string.IsNullOrWhiteSpace(m_sDefaultFolder))
        m_sDefaultFolder = Environment.GetFolderPath(Environment.SpecialFolder.Personal);

      var files = new Dictionary<string, RuiFile>(StringComparer.OrdinalIgnoreCase);

      GetOption go = new GetOption();
      go.SetCommandPrompt("File to process");

      foreach (var ruiFile in RuiCache.GlobalInstance.Files)
      {
        var optionName = MakeValidOptionName(ruiFile.Alias, files);
        // Records only aliases that yield a name and that AddOption accepts with a nonzero index.
        // The dictionary maps option names back to files and also serves as the clash check in
        // MakeValidOptionName.
        if (optionName is not null && go.AddOption(optionName) != 0)
          files[optionName] = ruiFile;
      }

      if (files.Count == 0)
      {
        RhinoApp.WriteLine("No toolbar files are loaded.");
        return Result.Nothing;
      }

      go.Get();
      if (go.CommandResult() != Result.Success)
        return go.CommandResult();

      var option = go.Option();
      // The option's English name is the key stored above; any result other than a listed option
      // ends the command as cancelled.
      if (option is not null && files.TryGetValue(option.EnglishName, out var file))
      {
        RhinoApp.WriteLine("Option: Name(" + option.EnglishName + ")");
      }
      else
      {
        return Result.Cancel;
      }

      using (FolderBrowserDialog fd = new FolderBrowserDialog())
      {
        fd.Description = "Output Folder";
        fd.SelectedPath = m_sDefaultFolder;

        if (fd.ShowDialog() != DialogResult.OK)
          return Result.Cancel;

        // The finally block restores the default cursor even if an export throws.
        Cursor.Current = Cursors.WaitCursor;
        m_sDefaultFolder = fd.SelectedPath;
        try
        {
          // m = 0 writes the light set into the chosen folder; m = 1 writes the dark set.
          for (int m = 0; m < 2; m++)
            ExportColorMode(file, fd.SelectedPath, dark: (m == 1));
        }
        finally { Cursor.Current = Cursors.Default; }
      }

      return Result.Success;
    }

    void ExportColorMode(RuiFile file, string selectedPath, bool dark)
    {
      // Built by string concatenation, so an output folder named Out gets a sibling folder
      // Out_dark, not a subfolder.
      var root = dark ? selectedPath + "_dark" : selectedPath;

      var imageDir = Path.Combine(root, "image", "Command_Icons");
      var htmlDir = Path.Combine(root, "HTML");
      var mapDir = Path.Combine(root, "ToolbarMap");
      // Old output is cleared first, so files for buttons removed since an earlier run don't
      // remain; "*.htm*" matches both .htm and .html.
      PrepareFolder(imageDir, "*.png");
      PrepareFolder(htmlDir, "*.htm*");
      PrepareFolder(mapDir, "*.htm*");

      var index = CollectButtons(file);

      var usedHtmlNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
      var usedIconNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
      var usedToolbarNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

      // Toolbar map names are fixed before any page is written, because button pages link to them;
      // they draw from their own name set.
      var toolbarFileNames = new Dictionary<Guid, string>();
      foreach (var toolbar in DocumentableToolbars(file))
        toolbarFileNames[toolbar.Id] = UniqueName(toolbar.Name.GetText() + "_Toolbar", ".htm", usedToolbarNames);

      // Every button gets a page name, in Ordered order, so buttons with the same text are
      // numbered in first-seen order.
      foreach (var button in index.Ordered)
        button.HtmlFileName = UniqueName(button.DisplayText, ".html", usedHtmlNames);

      foreach (var button in index.Ordered)
      {
        // Icons are requested at 96 for the current mode. A button without one gets no PNG and no
        // IconFileName, and its Icon cell stays empty.
        var icon = button.Icon?.GetIcon(96, dark);
        if (icon is null)
          continue;

        button.IconFileName = UniqueName(button.DisplayText, ".png", usedIconNames);

        // Takes the frame at scale 1 and saves its bitmap as a PNG under the unique name.
        var image = icon.GetFrame(1f).Bitmap;
        image.Save(Path.Combine(imageDir, button.IconFileName), ImageFormat.Png);
      }

      // Written only after all names are set, since each page links to toolbar maps and icons by
      // file name.
      foreach (var button in index.Ordered)
        WriteNew(Path.Combine(htmlDir, button.HtmlFileName), Encoding.UTF8, writer => WriteButtonHtml(writer, button, toolbarFileNames));

      foreach (var toolbar in DocumentableToolbars(file))
        WriteNew(Path.Combine(mapDir, toolbarFileNames[toolbar.Id]), Encoding.UTF8, writer => WriteToolbarHtml(writer, toolbar, index.ByKey, toolbarFileNames));
    }

    /// <summary>
    /// Creates the folder if needed, then deletes files matching the pattern; a file that can't be
    /// deleted is skipped silently and stays.
    /// </summary>
    static void PrepareFolder(string folder, string deletePattern)
    {
      if (!Directory.Exists(folder))
        Directory.CreateDirectory(folder);

      foreach (var old in Directory.GetFiles(folder, deletePattern))
        try { File.Delete(old); } catch { }
    }

    /// <summary>
    /// Lazily yields every toolbar except the one with the most-recently-used id. Each caller
    /// enumerates it anew, so naming, collecting and map writing all see the same toolbars.
    /// </summary>
    static IEnumerable<NewToolBar> DocumentableToolbars(RuiFile file)
    {
      foreach (var toolbar in file.Toolbars)
      {
        if (toolbar.Id != NewToolBar.MostRecentlyUsedId)
          yield return toolbar;
      }
    }

    /// <summary>
    /// Walks toolbars and their items in order, skipping separators. The first item with a given
    /// key creates the ButtonDoc; later matches only add their toolbar. A button placed twice on
    /// one toolbar lists that toolbar once.
    /// </summary>
    static ButtonIndex CollectButtons(RuiFile file)
    {
      var index = new ButtonIndex();
      foreach (var toolbar in DocumentableToolbars(file)) // Bail on the .../Most_recently_used set
      {
        foreach (var item in toolbar.Items)
        {
          if (item.IsSeparator())
            continue;

          var key = ButtonKey(item);
          if (string.IsNullOrEmpty(key))
            continue;

          if (!index.ByKey.TryGetValue(key, out var button))
          {
            NewToolBar linkedToolbar = default;
            // Texts and link target come from this first occurrence only; a later item with the
            // same key but different text leaves them unchanged.
            button = new ButtonDoc
            {
              Icon = item.Icon,
              DisplayText = item.GetButtonText(),
              LeftText = MacroText(item.Left),
              RightText = MacroText(item.Right),
              LinkTarget = item.Link.TryGetToolbar(out linkedToolbar) ? linkedToolbar : null,
            };
            index.ByKey[key] = button;
            index.Ordered.Add(button);
          }

          if (!button.Toolbars.Contains(toolbar))
            button.Toolbars.Add(toolbar);
        }
      }
      return index;
    }

    /// <summary>
    /// Buttons with any click script are keyed by both trimmed scripts joined with a NUL character.
    /// This keeps left "A" with an empty right side apart from an empty left side with right "A",
    /// and whitespace differences do not split a button.
    /// </summary>
    static string ButtonKey(ToolbarItem item)
    {
      var leftScript = item.Left?.Script?.Trim() ?? string.Empty;
      var rightScript = item.Right?.Script?.Trim() ?? string.Empty;
      if (leftScript.Length > 0 || rightScript.Length > 0)
        return leftScript + '\0' + rightScript;

      // No click action of its own: key it by its link target, else by its display
      // text, else by the item's Guid.
      if (!item.Link.IsEmpty())
        return "link:" + item.Link.Id.ToString();

      var text = item.GetButtonText();
      if (!string.IsNullOrEmpty(text))
        return "name:" + text;

      return item.Id.ToString();
    }

    /// <summary>
    /// Picks a label for a click action: its menu text, else its tooltip, else the raw script. A
    /// null or empty macro gives an empty string.
    /// </summary>
    static string MacroText(ToolbarMacro macro)
    {
      if (macro is null || macro.IsEmpty())
        return string.Empty;

      var text = macro.GetMenuText();
      if (string.IsNullOrWhiteSpace(text))
        text = macro.TooltipText.GetText();
      if (string.IsNullOrWhiteSpace(text))
        text = macro.Script;
      return text ?? string.Empty;
    }
    /// <summary>
    /// Creates or overwrites the file and wraps the callback's content in one XML document. Returns
    /// true on success. An empty name or a null callback throws. Access denial is only logged;
    /// other errors are logged and also sent to the exception report; both return false. Callers
    /// here ignore the result, so the export goes on past a page that failed.
    /// </summary>
    public static bool WriteNew(string sFileName, Encoding encoding, Action<XmlWriter> write)
    {
      if (string.IsNullOrEmpty(sFileName)) throw new ArgumentNullException("sFileName");
      if (write is null) throw new ArgumentNullException("write");

      try
      {
        // Writer settings come from XmlWriterExtension with the given encoding, which is UTF-8 for
        // every page here.
        var writerSettings = XmlWriterExtension.WriterSettings(encoding);
        using (var stream = new FileStream(sFileName, FileMode.Create, FileAccess.Write))
        using (var xml = XmlWriter.Create(stream, writerSettings))
        {
          xml.WriteStartDocument();
          write(xml);
          xml.WriteEndDocument();
          xml.Flush();
          xml.Close();
          stream.Flush();
          stream.Close();
          return true;
        }
      }
      catch (UnauthorizedAccessException e)
      {
        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Unable to open file \"{0}\" for writing, access was denied.\nException message: {1}", 284), sFileName, e.Message));
      }
      catch (Exception e)
      {
        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Error writing file \"{0}\".\nException message: {1}", 286), sFileName, e.Message));
        Rhino.Runtime.HostUtils.ExceptionReport(e);
      }

      return false;
    }


    /// <summary>
    /// Button page: a one-row table with the same columns as the toolbar maps, with the name
    /// unlinked since this is its own page. It is followed by an "Appears in" table with one linked
    /// row per toolbar that holds the button.
    /// </summary>
    void WriteButtonHtml(XmlWriter writer, ButtonDoc button, Dictionary<Guid, string> toolbarFileNames)
    {
      writer.WriteStartElement("html");
      writer.WriteStartElement("body");

      WriteHeading(writer, button.DisplayText);
      WriteTableStart(writer);
      WriteButtonTableHeader(writer);
      WriteButtonRow(writer, button, toolbarFileNames, linkName: false);
      writer.WriteEndElement(); // </table>

      WriteHeading(writer, "Appears in");
      WriteTableStart(writer);
      foreach (var toolbar in button.Toolbars)
      {
        writer.WriteStartElement("tr");
        writer.WriteStartElement("td");
        WriteToolbarRef(writer, toolbar, toolbarFileNames);
        writer.WriteEndElement();
        writer.WriteEndElement();
      }
      writer.WriteEndElement(); // </table>

      writer.WriteEndElement(); // </body>
      writer.WriteEndElement(); // </html>
    }

    /// <summary>
    /// Toolbar map: one row per non-separator item in toolbar order, found by ButtonKey in the
    /// index. Because equal keys share one entry, two such items both show the same merged button.
    /// </summary>
    void WriteToolbarHtml(XmlWriter writer, NewToolBar toolbar, Dictionary<string, ButtonDoc> byKey, Dictionary<Guid, string> toolbarFileNames)
    {
      writer.WriteStartElement("html");
      writer.WriteStartElement("body");

      WriteHeading(writer, toolbar.Name.GetText());
      WriteTableStart(writer);
      WriteButtonTableHeader(writer);

      foreach (var item in toolbar.Items)
      {
        if (item.IsSeparator())
          continue;

        var key = ButtonKey(item);
        if (string.IsNullOrEmpty(key) || !byKey.TryGetValue(key, out var button))
          continue;

        WriteButtonRow(writer, button, toolbarFileNames, linkName: true);
      }

      writer.WriteEndElement(); // </table>
      writer.WriteEndElement(); // </body>
      writer.WriteEndElement(); // </html>
    }

    /// <summary>
    /// Writes a paragraph with class Option-Head to serve as a heading; null text becomes empty.
    /// </summary>
    static void WriteHeading(XmlWriter writer, string text)
    {
      writer.WriteStartElement("p");
      writer.WriteAttributeString("class", "Option-Head");
      writer.WriteString(text ?? string.Empty);
      writer.WriteEndElement();
    }

    static void WriteTableStart(XmlWriter writer)
    {
      writer.WriteStartElement("table");
      writer.WriteAttributeString("border", "1");
      writer.WriteAttributeString("cellspacing", "0");
      writer.WriteAttributeString("cellpadding", "4");
      writer.WriteAttributeString("style", "border-collapse: collapse;");
    }

    /// <summary>
    /// These header cells must stay in the same order as the cells written by WriteButtonRow.
    /// </summary>
    static void WriteButtonTableHeader(XmlWriter writer)
    {
      writer.WriteStartElement("tr");
      foreach (var header in new[] { "Icon", "Button", "Left click", "Right click", "Opens" })
        writer.WriteElementString("th", header);
      writer.WriteEndElement();
    }

    /// <summary>
    /// Writes five cells matching WriteButtonTableHeader. With linkName true, the button name links
    /// to its page through ../HTML/, a path relative to the sibling ToolbarMap folder.
    /// </summary>
    void WriteButtonRow(XmlWriter writer, ButtonDoc button, Dictionary<Guid, string> toolbarFileNames, bool linkName)
    {
      writer.WriteStartElement("tr");

      writer.WriteStartElement("td");
      WriteIconImage(writer, button.IconFileName, 24);
      writer.WriteEndElement();

      writer.WriteStartElement("td");
      if (linkName && !string.IsNullOrEmpty(button.HtmlFileName))
      {
        writer.WriteStartElement("a");
        writer.WriteAttributeString("href", "../HTML/" + button.HtmlFileName);
        writer.WriteString(button.DisplayText);
        writer.WriteEndElement();
      }
      else
      {
        writer.WriteString(button.DisplayText ?? string.Empty);
      }
      writer.WriteEndElement();

      writer.WriteElementString("td", button.LeftText ?? string.Empty);
      writer.WriteElementString("td", button.RightText ?? string.Empty);

      writer.WriteStartElement("td");
      if (button.LinkTarget is not null)
        WriteToolbarRef(writer, button.LinkTarget, toolbarFileNames);
      writer.WriteEndElement();

      writer.WriteEndElement();
    }

    /// <summary>
    /// Links to the toolbar's map page when it has a file name. A toolbar without one, such as the
    /// most-recently-used toolbar left out of the export, is written as plain text.
    /// </summary>
    static void WriteToolbarRef(XmlWriter writer, NewToolBar toolbar, Dictionary<Guid, string> toolbarFileNames)
    {
      var name = toolbar.Name.GetText();
      if (toolbarFileNames is not null && toolbarFileNames.TryGetValue(toolbar.Id, out var file))
      {
        writer.WriteStartElement("a");
        writer.WriteAttributeString("href", "../ToolbarMap/" + file);
        writer.WriteString(name);
        writer.WriteEndElement();
      }
      else
      {
        writer.WriteString(name ?? string.Empty);
      }
    }

    // Writes an <img> referencing the button's exported PNG.
    static void WriteIconImage(XmlWriter writer, string iconFileName, int size)
    {
      if (string.IsNullOrEmpty(iconFileName))
        return;

      writer.WriteStartElement("img");
      writer.WriteAttributeString("src", "../image/Command_Icons/" + iconFileName);
      writer.WriteAttributeString("alt", "");
      writer.WriteAttributeString("style", "border: none;");
      writer.WriteAttributeString("width", size.ToString());
      writer.WriteAttributeString("height", size.ToString());
      writer.WriteAttributeString("border", "0");
      writer.WriteEndElement();
    }
  }
}
