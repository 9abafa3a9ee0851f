/*
 * Identifies storage by URI and title and lets templates compare for equality.
 */
using System;

namespace Rhino.Runtime.Code.Storage
{
    public interface IStorageTemplate : IEquatable<IStorageTemplate>
    {
        string Uri { get; }
        string Title { get; }
    }
}
