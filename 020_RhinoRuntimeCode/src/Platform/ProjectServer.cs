/*
 * Abstract base for servers that try to handle invocations of named endpoints.
 */
namespace Rhino.Runtime.Code.Platform;

public abstract class ProjectServer : IProjectServer
{
  public abstract bool TryInvoke(string endpoint, InvokeContext context);
}
