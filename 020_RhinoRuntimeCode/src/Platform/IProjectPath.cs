/*
 * Library path for a project, with a Guid id and a read-only flag.
 */
using System;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Platform
{

    public interface IProjectPath : ILibraryPath, ISerializable, IEquatable<ILibraryPath>
    {
        Guid Id { get; }
        bool IsReadOnly { get; }
    }
}
