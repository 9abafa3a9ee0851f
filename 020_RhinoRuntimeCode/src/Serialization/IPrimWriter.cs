/*
 * Disposable writer for a single primitive value of type T.
 */
using System;

namespace Rhino.Runtime.Code.Serialization;

public interface IPrimWriter<T> :
    IDisposable
{
    void Write(T value);
}
