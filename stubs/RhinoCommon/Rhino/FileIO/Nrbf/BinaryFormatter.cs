// Stand-in for the host's binary formatter of its objects (the options travel in the streaming context).
using System.IO;
using System.Runtime.Serialization;

namespace Rhino.FileIO.Nrbf
{
  public sealed class BinaryFormatter
  {
    readonly System.Runtime.Serialization.Formatters.Binary.BinaryFormatter m_formatter;

    public BinaryFormatter(SerializationOptions options)
    {
      m_formatter = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter(null, new StreamingContext(StreamingContextStates.All, options));
    }

    public void Serialize(Stream serializationStream, object graph) { m_formatter.Serialize(serializationStream, graph); }
    public object Deserialize(Stream serializationStream) { return m_formatter.Deserialize(serializationStream); }
  }
}
