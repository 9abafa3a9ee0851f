// Stand-in for the host's low-level toolbar file writer: a RuiFile written to a stream as RUI XML.
using System.IO;
using Rhino.UI.Internal.TabPanels.IO;

namespace Rhino.UI.Internal.RuiIo
{
  public class RuiSerializer
  {
    readonly RuiFile m_file;
    public RuiSerializer(RuiFile file) { m_file = file; }
    public void Write(Stream stream) { new RuiFileSerializer(m_file).Write(stream); }
  }
}
