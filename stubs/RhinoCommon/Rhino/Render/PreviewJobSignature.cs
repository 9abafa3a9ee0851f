// Stand-in for the host's render preview job signature: the size, content hash and owner a preview was asked for.
using System;

namespace Rhino.Render
{
  public sealed class PreviewJobSignature : IDisposable
  {
    readonly int m_width, m_height;
    readonly uint m_hash;
    readonly Guid m_owner;

    /// <summary>A signature of its own: it matches only itself.</summary>
    public PreviewJobSignature() : this(0, 0, 0, Guid.NewGuid()) { }

    public PreviewJobSignature(int width, int height, uint renderHash, Guid ownerId)
    {
      m_width = width; m_height = height; m_hash = renderHash; m_owner = ownerId;
    }

    /// <summary>True when the other signature asks for the same preview.</summary>
    public bool Compare(PreviewJobSignature other)
    {
      return other != null && other.m_width == m_width && other.m_height == m_height && other.m_hash == m_hash && other.m_owner == m_owner;
    }

    public void Dispose() { }
  }
}
