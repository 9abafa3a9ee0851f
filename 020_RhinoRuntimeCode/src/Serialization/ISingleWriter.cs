/*
 * Disposable writer for one ISerializable value of type T.
 */
using System;

namespace Rhino.Runtime.Code.Serialization;

public interface
    ISingleWriter<T>
    : IDisposable
    where T : ISerializable
{
    void Write(T value);
}
