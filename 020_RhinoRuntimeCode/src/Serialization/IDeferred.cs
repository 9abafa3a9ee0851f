/*
 * A serializable whose content can be read later by ReadNow, which returns a success flag.
 */
namespace Rhino.Runtime.Code.Serialization;

public interface IDeferred :
    ISerializable
{
    bool ReadNow(IReader reader);
}
