/*
 * Abstract handle to stored serialized data that is reopened as a reader on demand.
 */
namespace Rhino.Runtime.Code.Serialization
{
  public abstract class Element
  {
    public abstract IReader ToReader();
  }
}
