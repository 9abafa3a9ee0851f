using System;
using System.Diagnostics.CodeAnalysis;

namespace Rhino.Runtime.Code.Serialization;

/// <summary>
/// Writes one element; dispose it when done.
/// </summary>
public interface
    IElementWriter
    : IDisposable
{
    /// <summary>
    /// Writes an element.
    /// </summary>
    void Write(Element element);
}
