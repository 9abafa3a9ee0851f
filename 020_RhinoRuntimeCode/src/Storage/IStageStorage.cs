/*
 * Describes storage tied to a file path that loads and stores data and is disposable.
 */
using System;

namespace Rhino.Runtime.Code.Storage
{
    public interface IStageStorage : IStorageTemplate, IDisposable
    {
        string FilePath { get; }
        StorageData Data { get; }

        StorageData Load();
        void Store(StorageData Data);
    }
}
