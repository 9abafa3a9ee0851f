/*
 * Contract for objects that read themselves from an IReader and write themselves to an IWriter.
 */
namespace Rhino.Runtime.Code.Serialization;

public interface ISerializable
{
    void Read(IReader reader);

    void Write(IWriter writer);
}
