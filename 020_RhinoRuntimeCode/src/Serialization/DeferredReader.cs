/*
 * Replays a stored element into a deferred object on demand, either synchronously or
 * asynchronously. Each call opens a fresh reader from the element, passes it to the object's
 * ReadNow, and disposes it afterwards.
 */
namespace Rhino.Runtime.Code.Serialization
{
  public class DeferredReader : DeferredBase<IDeferred>
  {
    public DeferredReader(IDeferred data, IReader reader)
      : base(data, reader.ToElement())
    { }
    public DeferredReader(IDeferred data, Element element)
      : base(data, element)
    { }
    public virtual bool ReadNow()
    {
      using (var reader = m_element.ToReader())
      {
        m_data.ReadNow(reader);
        return true;
      }
    }
  }

  public class DeferredReaderAsync : DeferredBase<IDeferredAsync>
  {
    public DeferredReaderAsync(IDeferredAsync data, IReader reader) : base(data, reader.ToElement()) { }
    public DeferredReaderAsync(IDeferredAsync data, Element element) : base(data, element) { }
    public virtual async System.Threading.Tasks.Task<bool> ReadNowAsync()
    {
      var reader = m_element.ToReader();
      try
      {
        await m_data.ReadNow(reader);
        return true;
      }
      finally
      {
        // The reader is disposed in finally, so it is released even when the awaited read throws.
        reader?.Dispose();
      }
    }
  }
}
