/*
 * Binds the text box to the publisher's Address: setting a publisher loads it, and Validate writes
 * the text back.
 */
using Rhino.Runtime.Code.Platform;

namespace RhinoCodeEditor.Editor.Controls;

internal sealed class PublisherAddressBox : PublisherTextBox
{
  public override void Validate() => m_publisher.Address = Text;
  protected override void OnPublisherSet() => Text = m_publisher.Address;
}
