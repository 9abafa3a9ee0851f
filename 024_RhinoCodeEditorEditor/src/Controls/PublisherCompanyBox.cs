/*
 * Binds the text box to the publisher's Company: setting a publisher loads it, and Validate writes
 * the text back.
 */
using Rhino.Runtime.Code.Platform;

namespace RhinoCodeEditor.Editor.Controls;

internal sealed class PublisherCompanyBox : PublisherTextBox
{
  public override void Validate() => m_publisher.Company = Text;
  protected override void OnPublisherSet() => Text = m_publisher.Company;
}
