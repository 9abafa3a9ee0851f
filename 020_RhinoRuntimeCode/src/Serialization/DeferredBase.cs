/*
 * Pairs a target object with a stored element, and writes that element back out through a scoped
 * element obtained from the writer.
 */
namespace Rhino.Runtime.Code.Serialization
{
  public abstract class DeferredBase<T>
  {
    protected readonly T m_data;
    protected readonly Element m_element;
    protected DeferredBase(T data, Element element)
    {
      m_data = data;
      m_element = element;
    }
    public void Write(IWriter writer)
    {
      using (var element = writer.ToElement())
      {
        element.Write(m_element);
      }
    }
  }
}
