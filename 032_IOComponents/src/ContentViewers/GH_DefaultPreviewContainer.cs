using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;

namespace IOComponents.ContentViewers
{
  /// <summary>
  /// The container of any item without a preview of its own: its text, named by its type.
  /// </summary>
  public class GH_DefaultPreviewContainer : GH_TextPreviewContainer
  {
    private readonly string m_type;

    public GH_DefaultPreviewContainer(IGH_ActiveObject owner, IGH_Goo goo) :
      base(owner, goo.ToString())
    {
      m_type = goo.TypeName;
    }

    public override string Message { get { return m_type; } }
  }
}
