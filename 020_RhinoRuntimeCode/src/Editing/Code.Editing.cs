/*
 * Declares the contract a code editor widget fulfils, plus the enums used for editor kinds, text
 * casings, and the kinds and attributes of library members. The editor exposes its Code and a host
 * widget, and raises context-menu, open-code and error events. Each editing command returns a
 * Task, so callers await it.
 */
using System;
using System.Threading.Tasks;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Display;
using Rhino.Runtime.Code.Editing;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Text;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Serialization;


#pragma warning disable CS1591, CS1572, CS1573

namespace Rhino.Runtime.Code.Editing
{
  public enum EditorKind
  {
    [EnumValueName("text")] Text,
    [EnumValueName("external")] External
  }

  /// <summary>
  /// Values combine bitwise, e.g. Static | ReadOnly is 3; Empty is 0 and holds no bits, so (x &amp;
  /// Empty) is always 0.
  /// </summary>
  [Flags]
  public enum EditorLibraryAttribute
  {
    [EnumValueName("empty")] Empty = 0,
    [EnumValueName("static")] Static = 1,
    [EnumValueName("readOnly")] ReadOnly = 2,
    [EnumValueName("writeOnly")] WriteOnly = 4
  }

  /// <summary>
  /// Not marked [Flags], yet each member but Module is a distinct power of two. Types is 2|4|8|16 =
  /// 30, Members is 32|64|128|256|512|1024 = 2016, and Any is 0xFFFF, covering every bit used.
  /// Module is 0, so a bit test cannot detect it.
  /// </summary>
  public enum EditorLibraryKind
  {
    Module = 0,
    Namespace = 1,
    Class = 2,
    Struct = 4,
    Union = 8,
    Enum = 16,
    Field = 32,
    Property = 64,
    Constructor = 128,
    Method = 256,
    Event = 512,
    Constant = 1024,
    Types = Class | Struct | Union | Enum,
    Members = Field | Property | Constructor | Method | Event | Constant,
    Any = 0xFFFF
  }

  public interface ITextEditor : IDisposable
  {
    event TextEditorHandler<TextEditorMenuArgs> ContextMenu;
    event TextEditorHandler<TextEditorOpenCodeArgs> OpenCode;
    event TextEditorHandler ErrorClicked;
    event TextEditorHandler ErrorCleared;

    TWidget GetWidget<TWidget>() where TWidget : class;
    Code Code { get; }

    Task SetOptions(EditorOptions options);
    Task SetTheme(EditorTheme theme);
    Task SetReadOnly(bool readOnly);
    Task Goto(TextPosition position);
    Task<TextPosition> GetPosition();
    Task<string> GetSelected();
    Task<string> CutSelected();
    Task ReplaceSelected(string text);
    Task SelectAll();
    Task TransformSelectedToCase(TextCasing casing);
    Task Find(TextSearchCriteria criteria);
    Task ClearFind();
    Task Break(TextPosition position, bool active);
    Task ClearBreak();
    Task Error(TextPosition position, string message, bool active);
    Task ClearError();
    Task ToggleBreakpoint();
    Task ZoomIn();
    Task ZoomOut();
    Task ZoomReset();
    Task FoldAll();
    Task UnfoldAll();
    Task FoldLevel(int level);
    Task UnfoldLevel(int level);
    Task FoldRegions();
    Task UnfoldRegions();
    Task Diagnose();
    Task Diagnose(DiagnoseOptions options);
    Task Format();
    Task Format(FormatOptions options);
  }

  public enum TextCasing
  {
    UpperCase,
    LowerCase,
    TitleCase,
    SnakeCase,
    CamelCase,
    KebabCase
  }
}
#pragma warning restore CS1591, CS1572, CS1573
