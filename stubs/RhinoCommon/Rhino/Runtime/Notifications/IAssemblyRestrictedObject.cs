// Stand-in for the host's marker of objects that only their own assembly may hand to the host.
namespace Rhino.Runtime.Notifications
{
  public interface IAssemblyRestrictedObject
  {
  }
}
