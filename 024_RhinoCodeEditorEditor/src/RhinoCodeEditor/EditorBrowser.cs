using Rhino.Runtime.Code.Text;
using RhinoCodeEditor.Editor.Panels;

namespace RhinoCodeEditor;

/// <summary>
/// The editor's browser side panel: its trays, the help search options and the text search of the
/// active code.
/// </summary>
public sealed class EditorBrowser
{
  public BrowsersTray ActiveTray { get; set; } = BrowsersTray.Explorer;

  public HelpSearch Help { get; } = new HelpSearch();

  public TextSearch Search { get; } = new TextSearch();

  /// <summary>
  /// What the help tray searches: names, matching case or not, methods and properties.
  /// </summary>
  public sealed class HelpSearch
  {
    public bool MatchCase { get; set; }
    public bool MatchMethod { get; set; } = true;
    public bool MatchProperty { get; set; } = true;
  }

  /// <summary>
  /// The search tray: the term searched in the active code and whether it matches case.
  /// </summary>
  public sealed class TextSearch
  {
    public string SearchTerm { get; set; } = string.Empty;
    public bool MatchCase { get; set; }
    public TextSearchCriteria Criteria => new TextSearchCriteria(SearchTerm ?? string.Empty, MatchCase);
  }
}
