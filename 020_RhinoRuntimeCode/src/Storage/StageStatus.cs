using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage;

/// <summary>
/// The enum for status of the <see cref="StageStorage"/>.
/// </summary>
public enum StageStatus
{
    /// <summary>
    /// Serialized names are lowercase; changing them breaks stored data.
    /// </summary>
    [EnumValueName("expired")] Expired,
    [EnumValueName("current")] Current,
}
