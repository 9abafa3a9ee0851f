using System;

namespace RhinoCodeEditor.Controls;

/// <summary>
/// What a styled control takes its looks from: it is restyled when that changes.
/// </summary>
[Flags]
public enum StyleScope
{
  None = 0,
  Theme = 1
}
