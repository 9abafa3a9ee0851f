/*
 * Holds an SVG document as text, serialized under the "svg" key.
 */
using System;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Display
{
  /// <summary>
  /// An SVG document held as its text.
  /// </summary>
  public sealed class Svg : Image
  {
    [DataConstructor]
    Svg() { }

    /// <summary>
    /// Null text is refused, so Text is never null after construction.
    /// </summary>
    public Svg(string text) => Text = text ?? throw new ArgumentNullException(nameof(text));

    public string Text { get; private set; } = string.Empty;

    public override void Read(IReader reader) => Text = reader.ReadString("svg");
    public override void Write(IWriter writer) => writer.WriteString("svg", Text);
  }
}
