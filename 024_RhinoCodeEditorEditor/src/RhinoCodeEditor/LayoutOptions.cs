using System;
using Rhino.Runtime.Code.Serialization;

namespace RhinoCodeEditor;

/// <summary>
/// The layout of the editor's panels: the width of the browser side panel and the height of the
/// console. An unset value (null) leaves the editor's own; the set operators combine layouts as
/// the editor options do (| takes the right side's set values, &amp; keeps the equal ones).
/// </summary>
public struct LayoutOptions : IEquatable<LayoutOptions>, ISerializable
{
  public static LayoutOptions Empty { get; } = new();

  public int? BrowserWidth { get; set; }

  public int? ConsoleHeight { get; set; }

  public static bool operator ==(LayoutOptions l, LayoutOptions r) => l.Equals(r);
  public static bool operator !=(LayoutOptions l, LayoutOptions r) => !l.Equals(r);

  public static LayoutOptions operator &(LayoutOptions l, LayoutOptions r)
    => new()
    {
      BrowserWidth = r.BrowserWidth == l.BrowserWidth ? l.BrowserWidth : default,
      ConsoleHeight = r.ConsoleHeight == l.ConsoleHeight ? l.ConsoleHeight : default
    };

  public static LayoutOptions operator |(LayoutOptions l, LayoutOptions r)
    => new()
    {
      BrowserWidth = r.BrowserWidth ?? l.BrowserWidth,
      ConsoleHeight = r.ConsoleHeight ?? l.ConsoleHeight
    };

  public static LayoutOptions operator ^(LayoutOptions l, LayoutOptions r)
    => new()
    {
      BrowserWidth = r.BrowserWidth == l.BrowserWidth ? default : r.BrowserWidth ?? l.BrowserWidth,
      ConsoleHeight = r.ConsoleHeight == l.ConsoleHeight ? default : r.ConsoleHeight ?? l.ConsoleHeight
    };

  public bool Equals(LayoutOptions other) =>
    BrowserWidth == other.BrowserWidth
    && ConsoleHeight == other.ConsoleHeight;

  public override bool Equals(object obj) => obj is LayoutOptions o && Equals(o);

  public override int GetHashCode()
  {
    unchecked
    {
      var hash = 17;
      hash = hash * 23 + BrowserWidth.GetHashCode();
      hash = hash * 23 + ConsoleHeight.GetHashCode();
      return hash;
    }
  }

  public void Read(IReader reader)
  {
    if (reader.TryReadInt32("browserWidth", out var browserWidth))
      BrowserWidth = browserWidth;
    if (reader.TryReadInt32("consoleHeight", out var consoleHeight))
      ConsoleHeight = consoleHeight;
  }

  public void Write(IWriter writer)
  {
    if (BrowserWidth.HasValue)
      writer.WriteInt32("browserWidth", BrowserWidth.Value);
    if (ConsoleHeight.HasValue)
      writer.WriteInt32("consoleHeight", ConsoleHeight.Value);
  }
}
