using System;
using System.Collections.Generic;
using Rhino.Runtime.Code.Editing;
using Rhino.Runtime.Code.Languages;

namespace RhinoCodeEditor;

/// <summary>
/// The editor's options in effect: the layout (browser and console shown) and the editing options
/// per language. Each change tells the editor the scope that changed.
/// </summary>
public sealed class ActiveOptions
{
  bool _showBrowser;
  bool _showConsole = true;
  EditorOptions _editorOptions = new EditorOptions
  {
    LineNumbers = true,
    Diagnostics = true,
    Completion = true,
    Hover = true,
  };
  readonly Dictionary<LanguageIdentity, EditorOptions> _languageOptions = new Dictionary<LanguageIdentity, EditorOptions>();

  public event Action<OptionsScope> Changed;

  public bool ShowBrowser
  {
    get => _showBrowser;
    set { if (_showBrowser != value) { _showBrowser = value; Changed?.Invoke(OptionsScope.LayoutOptions); } }
  }

  public bool ShowConsole
  {
    get => _showConsole;
    set { if (_showConsole != value) { _showConsole = value; Changed?.Invoke(OptionsScope.LayoutOptions); } }
  }

  /// <summary>
  /// The editing options for a language: the editor's own, with what was set for that language
  /// over them.
  /// </summary>
  public EditorOptions GetEditorOptions(LanguageIdentity languageId)
  {
    if (languageId is not null && _languageOptions.TryGetValue(languageId, out var options))
      return _editorOptions | options;
    return _editorOptions;
  }

  public void SetEditorOptions(EditorOptions options)
  {
    _editorOptions |= options;
    Changed?.Invoke(OptionsScope.EditingOptions);
  }

  public void SetEditorOptions(LanguageIdentity languageId, EditorOptions options)
  {
    _languageOptions[languageId] = _languageOptions.TryGetValue(languageId, out var current) ? current | options : options;
    Changed?.Invoke(OptionsScope.EditingOptions);
  }

  /// <summary>
  /// Indents with spaces (true) or tabs (false), for every language.
  /// </summary>
  public void ToggleWhiteSpaceIndent(bool whiteSpaces)
  {
    _editorOptions.WhiteSpaceIndent = whiteSpaces;
    foreach (var id in new List<LanguageIdentity>(_languageOptions.Keys))
    {
      var options = _languageOptions[id];
      options.WhiteSpaceIndent = whiteSpaces;
      _languageOptions[id] = options;
    }
    Changed?.Invoke(OptionsScope.EditingOptions);
  }
}
