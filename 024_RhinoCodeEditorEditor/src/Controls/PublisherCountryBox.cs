/*
 * Binds the text box to the publisher's Country: setting a publisher loads it, and Validate writes
 * the text back.
 */
using Rhino.Runtime.Code.Platform;

namespace RhinoCodeEditor.Editor.Controls;

internal sealed class PublisherCountryBox : PublisherTextBox
{
  public override void Validate() => m_publisher.Country = Text;
  protected override void OnPublisherSet() => Text = m_publisher.Country;
}
