namespace Rhino.Runtime.Code.Storage;

/// <summary>
/// Signature checks only verify integrity; Stage and Store actually write.
/// </summary>
public enum StorableSerializerContext
{
    /// <summary>
    /// The stage signature is being checked for integrity.
    /// </summary>
    StageSignatureCheck,
    /// <summary>
    /// The stored signature is being checked for integrity.
    /// </summary>
    StorageSignatureCheck,
    /// <summary>
    /// Performing a stage operation.
    /// </summary>
    Stage,
    /// <summary>
    /// Performing a store operation.
    /// </summary>
    Store,
}
