/*
 * Holds a fixed list of links, dropping null entries and treating a null input as empty.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Display
{
  /// <summary>
  /// Links (documentation pages, say) shown with an item.
  /// </summary>
  public sealed class UriSet : IEnumerable<Uri>
  {
    public static UriSet Empty { get; } = new UriSet(Array.Empty<Uri>());

    readonly Uri[] m_uris;

    /// <summary>
    /// Both constructors copy the non-null items into a private array, so later changes to the
    /// caller's collection do not affect the set.
    /// </summary>
    public UriSet(params Uri[] uris) => m_uris = uris?.Where(u => u is not null).ToArray() ?? Array.Empty<Uri>();
    public UriSet(IEnumerable<Uri> uris) => m_uris = uris?.Where(u => u is not null).ToArray() ?? Array.Empty<Uri>();

    public bool IsEmpty => m_uris.Length == 0;

    public IEnumerator<Uri> GetEnumerator() => ((IEnumerable<Uri>)m_uris).GetEnumerator();
    IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
  }
}
