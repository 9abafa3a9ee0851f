// Stand-in for the host's notification centre: the notifications of the session.
namespace Rhino.Runtime.Notifications
{
  public static class NotificationCenter
  {
    public static TrulyObservableOrderedSet<Notification> Notifications { get; } = new TrulyObservableOrderedSet<Notification>();
  }
}
