using System;
using Rhino.Runtime.Code.Logging;

namespace Rhino.Runtime.Code.Storage;

/// <summary>
/// Item with a stage copy and a durable storage; Try methods return false where the plain methods
/// might throw.
/// </summary>
public interface IStorable
{
    #region Stage

    /// <summary>
    /// Gets the <see cref="StageStorage"/> associated with the instance.
    /// </summary>
    StageStorage? StageStorage { get; }

    /// <summary>
    /// Gets the <see cref="StageStatus"/> associated with the instance.
    /// </summary>
    StageStatus StoredStageStatus { get; }

    /// <summary>
    /// Creates a <see cref="StageStorage"/> capturing the current status of the source file.
    /// </summary>
    void Stage();

    /// <summary>
    /// Loads the source to the specified <paramref name="stageStorage"/>.
    /// </summary>
    void UnStage(StageStorage stageStorage);

    /// <summary>
    /// Loads the source to the specified <paramref name="stageStorageUri"/>.
    /// </summary>
    void UnStage(Uri stageStorageUri);

    /// <summary>
    /// Un-stages the instance.
    /// </summary>
    void UnStage();

    #endregion
    #region Storage

    /// <summary>
    /// Gets the storage of the instance.
    /// </summary>
    IStorage? Storage { get; }

    /// <summary>
    /// Gets a <see cref="bool"/> indicating whether the item has
    /// an associated storage or not.
    /// </summary>
    bool HasStorage { get; }

    /// <summary>
    /// Gets the <see cref="StorageStatus"/> associated with the instance.
    /// </summary>
    StorageStatus StoredStatus { get; }

    /// <summary>
    /// Loads the source from the existing storage.
    /// </summary>
    void Load();

    /// <summary>
    /// Loads the source from the specified storage.
    /// </summary>
    void Load(IStorage? storage);

    /// <summary>
    /// Tries to load the source from the specified <paramref name="storage"/>.
    /// </summary>
    bool TryLoad(IStorage storage);

    /// <summary>
    /// Loads the source from the existing storage.
    /// </summary>
    bool TryLoad();

    /// <summary>
    /// Reverts to the specified <paramref name="storageState"/> and
    /// updates all embedded items.
    /// </summary>
    void Revert(StorageState storageState);

    /// <summary>
    /// Tries to revert to the specified <paramref name="storageState"/>.
    /// </summary>
    bool TryRevert(StorageState storageState);

    /// <summary>
    /// Stores the source to the existing storage.
    /// </summary>
    void Store();

    /// <summary>
    /// Stores the source to the specified storage.
    /// </summary>
    void Store(IStorage storage);

    /// <summary>
    /// Tries to store the source to the existing storage.
    /// </summary>
    bool TryStore();

    /// <summary>
    /// Tries to store the source to the specified storage.
    /// </summary>
    bool TryStore(IStorage storage);
        
    /// <summary>
    /// Unstores the instance from the associated <see cref="Storage"/>.
    /// </summary>
    void Unstore();

    /// <summary>
    /// Tries to unstore the instance from the associated <see cref="Storage"/>.
    /// </summary>
    bool TryUnstore();
    #endregion
}
