/*
 * Takes no arguments and returns nothing, so handlers learn only that an event fired.
 */
namespace Rhino.Runtime.Code.Storage.Local
{
  public delegate void DirectoryWatcherEventHandler();
}
