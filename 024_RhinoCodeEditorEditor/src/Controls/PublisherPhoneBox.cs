/*
 * Binds the text box to the publisher's Phone: setting a publisher loads it, and Validate writes
 * the text back.
 */
using Rhino.Runtime.Code.Platform;

namespace RhinoCodeEditor.Editor.Controls;

internal sealed class PublisherPhoneBox : PublisherTextBox
{
  public override void Validate() => m_publisher.Phone = Text;
  protected override void OnPublisherSet() => Text = m_publisher.Phone;
}
