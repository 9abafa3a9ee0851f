using System;

namespace RhinoCodeEditor;

/// <summary>
/// The options a command follows: it is updated when options of its scope change.
/// </summary>
[Flags]
public enum OptionsScope
{
  None = 0,
  LayoutOptions = 1,
  EditingOptions = 2,
  StyleOptions = 4,
  Any = LayoutOptions | EditingOptions | StyleOptions
}
