/*
 * Asynchronous counterpart of IDeferred, whose ReadNow returns a Task of the success flag.
 */
using System.Threading.Tasks;

namespace Rhino.Runtime.Code.Serialization;

public interface IDeferredAsync :
    ISerializable
{
    Task<bool> ReadNow(IReader reader);
}
