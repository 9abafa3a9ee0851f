/*
 * Binds the text box to the publisher's Name: setting a publisher loads it, and Validate writes it
 * back.
 */
using Rhino.Runtime.Code.Platform;

namespace RhinoCodeEditor.Editor.Controls;

internal sealed class PublisherNameBox : PublisherTextBox
{
  public override void Validate() => m_publisher.Name = Text;
  protected override void OnPublisherSet() => Text = m_publisher.Name;
}
