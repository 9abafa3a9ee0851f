/*
 * Turns a storable into StorageData for a given state and context, and reads a storable back from
 * a storage state.
 */
using Rhino.Runtime.Code.Execution.Diagnostics;
using Rhino.Runtime.Code.Logging;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Storage;

public interface IStorableSerializer<TStorable>
    where TStorable : IStorable
{
    StorageData Write(TStorable storable, StorageState currentState, StorableSerializerContext context);

    void Read(TStorable storable, StorageState currentState);
}
