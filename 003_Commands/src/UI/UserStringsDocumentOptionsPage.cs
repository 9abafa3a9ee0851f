/*
 * Adds a "Document User Text" page to the options dialog for one document. Its panel control is
 * built only when the dialog first asks for it, and applying changes is passed on to that control.
 */
using System.Drawing;
using System.Reflection;
using Rhino;
using Rhino.UI;

namespace Commands.UI
{
  public class UserStringsDocumentOptionsPage: OptionsDialogPage
  {
    private readonly System.Reflection.Assembly m_asm = typeof(UserStringsDocumentOptionsPage).Assembly;
    private UserStringsPanelControl m_page_control;

    private RhinoDoc Document { get; }

    public UserStringsDocumentOptionsPage(RhinoDoc doc) : base("Document User Text")
    {
      Document = doc;
    }

    public override string LocalPageTitle => Rhino.UI.Localization.LocalizeString("Document User Text", m_asm, 1267);

    /// <summary>
    /// Built on first access with the document given to the constructor, then the same instance is
    /// reused.
    /// </summary>
    public override object PageControl => m_page_control ?? (m_page_control = new UserStringsPanelControl(Document));

    public override Image PageImage => CommandsPlugIn.GetImage("usertext-object@16x.png");

    public override void OnHelp()
    {
      RhinoHelp.Show("documentproperties/usertext.htm");
    }

    public override Rhino.Commands.Result RunScript(RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      return base.RunScript(doc, mode);
    }

    /// <summary>
    /// If the page was never shown, no control exists and nothing needs applying, so the page
    /// reports success.
    /// </summary>
    public override bool OnApply() => m_page_control is null || m_page_control.OnApply();
  }

}
