// Stand-in for the host's test Properties page that shows the text of the selected text objects.
using System.Linq;
using Eto.Forms;

namespace Rhino.UI.ObjectProperties
{
  public class TestTextEditPropertiesPage : ObjectPropertiesPage
  {
    readonly TextArea m_text = new TextArea();

    public override string EnglishPageTitle => "TestTextEdit";
    public override object PageControl => m_text;
    public override DocObjects.ObjectType SupportedTypes => DocObjects.ObjectType.Annotation;

    public override bool ShouldDisplay(ObjectPropertiesPageEventArgs e) => e.IncludesObjectsType<DocObjects.TextObject>();

    public override void UpdatePage(ObjectPropertiesPageEventArgs e)
    {
      var text = e.GetObjects<DocObjects.TextObject>().FirstOrDefault();
      m_text.Text = (text?.Geometry as Geometry.TextEntity)?.PlainText ?? string.Empty;
    }
  }
}
