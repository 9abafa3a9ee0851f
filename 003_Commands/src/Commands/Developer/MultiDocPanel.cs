using Eto.Forms;
using Rhino;

namespace Commands.Commands.Developer
{
  /// <summary>
  /// Test panel made once per document: it names the document it belongs to.
  /// </summary>
  [System.Runtime.InteropServices.Guid("6B0E2F4C-91D3-4A57-8C2E-3F5A7D9B1E04")]
  public class MultiDocPanel : Panel
  {
    public MultiDocPanel(uint documentSerialNumber)
    {
      var doc = RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
      Content = new Label { Text = $"Document {documentSerialNumber}: {doc?.Name}" };
    }
  }
}
