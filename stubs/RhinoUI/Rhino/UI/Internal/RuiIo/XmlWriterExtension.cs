// Stand-in for the host's XML writer settings of the files it writes: indented, in the given encoding.
using System.Text;
using System.Xml;

namespace Rhino.UI.Internal.RuiIo
{
  public static class XmlWriterExtension
  {
    public static XmlWriterSettings WriterSettings(Encoding encoding)
    {
      return new XmlWriterSettings { Encoding = encoding, Indent = true, IndentChars = "  " };
    }
  }
}
