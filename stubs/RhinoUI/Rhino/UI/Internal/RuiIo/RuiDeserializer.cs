// Stand-in for the host's low-level toolbar file reader: a RUI stream read into a RuiFile.
using System;
using System.IO;
using System.Reflection;
using System.Xml;
using Rhino.UI.Internal.TabPanels.IO;

namespace Rhino.UI.Internal.RuiIo
{
  public static class RuiDeserializer
  {
    /// <summary>Reads the stream; false (and the reasons on the command line) when it is no toolbar file. The assembly is the
    /// one whose resources the file's images name: the stand-in reads images from the file only.</summary>
    public static bool TryGetFromStream(RuiFileSource source, Guid fileId, Stream stream, string path, Assembly assembly, out RuiFile file)
    {
      var result = new SerializationResult();
      try
      {
        file = AssembledSerialization.Read(stream, path, result);
      }
      catch (Exception e) when (e is XmlException || e is FormatException)
      {
        result.Messages.Add(e.Message);
        file = null;
      }
      foreach (var message in result.Messages)
        RhinoApp.WriteLine(message);
      if (!result.IsSuccess)
        file = null;
      return file != null;
    }
  }
}
