/*
 * Abstract base for telemetry senders: an action and source, optionally with payload.
 */
namespace Rhino.Runtime.Code.Platform {
  public abstract class Telemetry : ITelemetry {
    public abstract void Send(string action, string source);
    public abstract void Send<TValue>(string action, string source, TValue payload);
  }
}
