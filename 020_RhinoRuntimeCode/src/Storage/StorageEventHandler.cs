/*
 * A callback handed a single storage and no other event details.
 */
namespace Rhino.Runtime.Code.Storage
{
  public delegate void StorageEventHandler(IStorage storage);
}
